' Stand-in for GAMSlink.dll, which reads the model that GAMSKEEP keeps in a work folder's 225a
' scratch folder. GAMS is not rebuilt: the GAMSKEEP stand-in keeps the model's source as
' 225a\MODEL.GMS, and this reads it (GAMSLanguage.vb) and computes every answer from it. The
' signatures are those of the library's Declare lines. Return codes: 0 success, 100 no model read,
' 101 no model kept in the scratch folder, 106 the objective variable stands in another
' equation, 110 a syntax error (the message names the line), 120 a function or variable number
' out of range, 121 a point of the wrong length.
Imports System.IO
Imports System.Runtime.InteropServices

Public Module GAMSlink
    Private Model As KeptModel
    Private LastError As Integer
    Private LastMessage As String
    Private DebugFile As String

    ''' <summary>Reads the model and fills the 18 Integers of the statistics by their layout.</summary>
    Public Function GStats(ByVal c_stub As String, ByRef GAMSStats As ValueType) As Integer
        Dim Control = c_stub & "\GAMSCNTR.SCR"
        Dim Lines() As String = If(File.Exists(Control), File.ReadAllLines(Control), {})
        Model = Nothing
        If Lines.Length < 2 OrElse Lines(1) = "" OrElse Not File.Exists(c_stub & "\" & Lines(1)) Then
            Return Logged("GStats", Fail(101, "No model was kept in " & c_stub), c_stub)
        End If
        Try
            Model = New KeptModel(File.ReadAllLines(c_stub & "\" & Lines(1)))
        Catch ex As ModelError
            Return Logged("GStats", Fail(ex.Code, ex.Message), c_stub)
        End Try
        Dim Counts(17) As Integer
        Counts(0) = Model.Vars.Count
        Counts(1) = Model.Vars.Where(Function(v) v.Type = 8).Count()
        Counts(2) = Model.Vars.Where(Function(v) v.Type = 7).Count()
        Counts(3) = Model.Cons.Count
        Counts(4) = 1
        Counts(5) = Model.Obj.AlgShape
        Counts(7) = Model.Cons.Where(Function(c) c.AlgShape = 1).Count()
        Counts(16) = Model.Cons.Sum(Function(c) c.VarNums.Length)
        Counts(17) = Model.Obj.VarNums.Length
        Dim Buffer = Marshal.AllocHGlobal(18 * 4)
        Marshal.Copy(Counts, 0, Buffer, 18)
        GAMSStats = CType(Marshal.PtrToStructure(Buffer, GAMSStats.GetType()), ValueType)
        Marshal.FreeHGlobal(Buffer)
        Return Logged("GStats", 0, c_stub, Counts)
    End Function

    ''' <summary>NumFuncs counts the constraints, not the objective, that hold the variable.</summary>
    Public Function GVarData(ByVal VarNum As Integer, ByRef VarbName As String, ByRef VarbType As Short, ByRef LowBound As Double, ByRef UpBound As Double, ByRef NumFuncs As Integer) As Integer
        Dim rc = If(Model Is Nothing, NoModel(), If(VarNum < 0 OrElse VarNum >= Model.Vars.Count, Fail(120, VarNum & " is not a variable number"), 0))
        If rc = 0 Then
            Dim v = Model.Vars(VarNum)
            VarbName = v.Name : VarbType = v.Type : LowBound = v.Lower : UpBound = v.Upper
            NumFuncs = Model.Cons.Where(Function(c) c.VarNums.Contains(VarNum)).Count()
        End If
        Return Logged("GVarData", rc, VarNum, VarbName, VarbType, LowBound, UpBound, NumFuncs)
    End Function

    Public Function GNVars(ByVal FuncType As Integer, ByVal FuncNum As Integer, ByRef NumVars As Integer) As Integer
        Dim r As Row = Nothing
        Dim rc = Find(FuncType, FuncNum, r)
        If rc = 0 Then NumVars = r.VarNums.Length
        Return Logged("GNVars", rc, FuncType, FuncNum, NumVars)
    End Function

    ''' <summary>Fills VarNums, which the caller has sized by GNVars.</summary>
    Public Function GRowData(ByVal FuncType As Integer, ByVal FuncNum As Integer, ByRef FuncName As String, ByRef BoundType As Short, ByRef LowBound As Double, ByRef UpBound As Double, ByRef VarNums() As Integer, ByRef AlgShape As Short) As Integer
        Dim r As Row = Nothing
        Dim rc = Find(FuncType, FuncNum, r)
        If rc = 0 Then
            FuncName = r.Name : BoundType = r.BoundType : LowBound = r.Lower : UpBound = r.Upper : AlgShape = r.AlgShape
            r.VarNums.CopyTo(VarNums, 0)
        End If
        Return Logged("GRowData", rc, FuncType, FuncNum, FuncName, BoundType, LowBound, UpBound, VarNums, AlgShape)
    End Function

    ''' <summary>The .l levels, 0 where none is set, moved into the bounds.</summary>
    Public Function GVarLevels(ByRef InitPt() As Double) As Integer
        If Model Is Nothing Then Return Logged("GVarLevels", NoModel())
        InitPt = Model.Vars.Select(Function(v) Math.Min(Math.Max(v.Level, v.Lower), v.Upper)).ToArray()
        Return Logged("GVarLevels", 0, InitPt)
    End Function

    Public Function GFuncEval(ByVal FuncType As Integer, ByVal FuncNum As Integer, ByRef X() As Double, ByRef LHSVal As Double, ByRef evalErrs As Integer) As Integer
        Dim r As Row = Nothing
        Dim rc = Find(FuncType, FuncNum, r, If(X, New Double() {}))
        If rc = 0 Then
            evalErrs = 0
            LHSVal = r.Func.Eval(X, evalErrs)
        End If
        Return Logged("GFuncEval", rc, FuncType, FuncNum, X, LHSVal, evalErrs)
    End Function

    ''' <summary>The value and, in G, the exact partial derivatives by every variable.</summary>
    Public Function GGradEval(ByRef G() As Double, ByVal FuncType As Integer, ByVal FuncNum As Integer, ByRef X() As Double, ByRef LHSVal As Double, ByRef evalErrs As Integer) As Integer
        Dim r As Row = Nothing
        Dim rc = Find(FuncType, FuncNum, r, If(X, New Double() {}))
        If rc = 0 Then
            evalErrs = 0
            LHSVal = r.Func.Eval(X, evalErrs)
            ReDim G(Model.Vars.Count - 1)
            r.Func.AddGradient(X, 1, G)
        End If
        Return Logged("GGradEval", rc, G, FuncType, FuncNum, X, LHSVal, evalErrs)
    End Function

    Public Function GGetLastError(ByVal ErrNum As Integer, ByRef ErrMsg As String) As Integer
        ErrMsg = If(ErrNum = LastError, LastMessage, "GAMSlink error " & ErrNum)
        Return Logged("GGetLastError", 0, ErrNum, ErrMsg)
    End Function

    ''' <summary>While on, each call is written as one line to DebugFileName.</summary>
    Public Function GSetDebug(ByVal DebugOn As Boolean, ByVal DebugFileName As String, ByVal Append As Boolean) As Integer
        If DebugOn Then
            ' Windows file names ignore case: the library makes Debug.log and names Debug.Log here.
            DebugFile = DebugFileName.Replace("\"c, Path.DirectorySeparatorChar)
            DebugFile = If(Directory.GetFiles(Path.GetDirectoryName(DebugFile)).FirstOrDefault(Function(f) String.Equals(f, DebugFile, StringComparison.OrdinalIgnoreCase)), DebugFile)
            If Not Append Then File.WriteAllText(DebugFile, "")
        End If
        Logged("GSetDebug", 0, DebugOn, DebugFileName, Append)
        If Not DebugOn Then DebugFile = Nothing
        Return 0
    End Function

    Public Function GCleanUp() As Integer
        Model = Nothing
        Return Logged("GCleanUp", 0)
    End Function

    ''' <summary>The GAMS version whose language the stand-in reads.</summary>
    Public Function GGAMSCompatibility() As Double
        Logged("GGAMSCompatibility", 0)
        Return 21.3
    End Function

    Private Function Find(ByVal FuncType As Integer, ByVal FuncNum As Integer, ByRef r As Row, Optional ByVal X() As Double = Nothing) As Integer
        If Model Is Nothing Then Return NoModel()
        Dim Rows = If(FuncType = 0, New List(Of Row) From {Model.Obj}, If(FuncType = 1, Model.Cons, New List(Of Row)))
        If FuncNum < 0 OrElse FuncNum >= Rows.Count Then Return Fail(120, "There is no function " & FuncNum & " of type " & FuncType)
        If X IsNot Nothing AndAlso X.Length <> Model.Vars.Count Then Return Fail(121, "The point has " & X.Length & " entries for " & Model.Vars.Count & " variables")
        r = Rows(FuncNum)
        Return 0
    End Function

    Private Function NoModel() As Integer
        Return Fail(100, "No model has been read by GStats")
    End Function

    Private Function Fail(ByVal Code As Integer, ByVal Message As String) As Integer
        LastError = Code
        LastMessage = Message
        Return Code
    End Function

    Private Function Logged(ByVal Name As String, ByVal Result As Integer, ByVal ParamArray Args() As Object) As Integer
        If DebugFile IsNot Nothing Then File.AppendAllText(DebugFile, Name & "(" & String.Join(", ", Args.Select(AddressOf Shown)) & ") = " & Result & vbLf)
        Return Result
    End Function

    Private Function Shown(ByVal Arg As Object) As String
        If TypeOf Arg Is Array Then Return "{" & String.Join(", ", CType(Arg, Array).Cast(Of Object)) & "}"
        Return CStr(Arg)
    End Function
End Module
