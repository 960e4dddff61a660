' Reads a GAMS model with GAMSModel, created by its ProgId as its COM callers do, and prints what
' the library answers for it. Arguments: UseCustomWorkDir AllowModelRecoveryAndSaving
' AllowCustomGAMSKEEPParameters DebugMode (True or False; False True False False when none).
Module Example
    Function Main(ByVal args() As String) As Integer
        ' Arguments past the fourth are ignored, and CBool throws on any text that is neither
        ' True, False nor a number.
        Dim Options() As Boolean = {False, True, False, False}
        For i = 0 To Math.Min(args.Length, 4) - 1
            Options(i) = CBool(args(i))
        Next
        ' Model is declared As Object, so every member used below is resolved late, through COM,
        ' at run time; this only compiles with Option Strict Off.
        Dim Model As Object = CreateObject("GAMSModel_NET.GAMSModel")
        Console.WriteLine("GAMSModel version " & Model.Version)
        Dim Result As Short = Model.ReadGAMSFile(Options(0), Options(1), Options(2), Options(3))
        Console.WriteLine("ReadGAMSFile: " & Result)
        ' Only -1 counts as a successful read here; any other code ends the program and becomes
        ' its exit status.
        If Result <> -1 Then Return Result

        Console.WriteLine("Variables " & Model.NumVars & ", constraints " & Model.NumCons & ", objectives " & Model.NumObjs)
        ' These variables are passed ByRef to every Get call below and reused from one row to the
        ' next.
        Dim Name As String = "", Type As Short, Lower, Upper As Double, Count As Integer, Shape As Short
        Dim VarNums() As Integer = Nothing
        For i = 0 To Model.NumVars - 1
            Model.GetVarData(i, Name, Type, Lower, Upper, Count)
            Console.WriteLine("variable " & i & ": " & Name & " type " & Type & " bounds " & Lower & " to " & Upper & " in " & Count & " constraints")
        Next
        For i = 0 To Model.NumCons - 1
            Model.GetConData(i, Name, Type, Lower, Upper, VarNums, Shape)
            Console.WriteLine("constraint " & i & ": " & Name & " type " & Type & " bounds " & Lower & " to " & Upper & " shape " & Shape & " variables " & String.Join(", ", VarNums))
        Next
        For i = 0 To Model.NumObjs - 1
            Model.GetObjData(i, Name, Type, VarNums, Shape)
            Console.WriteLine("objective " & i & ": " & Name & " type " & Type & " shape " & Shape & " variables " & String.Join(", ", VarNums))
        Next

        Dim Point() As Double = Nothing, Gradient() As Double = Nothing, Value As Double
        ' The same initial point is passed unchanged to every GetGradient call below.
        Model.GetInitPoint(Point)
        Console.WriteLine("initial point: " & String.Join(", ", Point))
        For Each FunctionType In {0, 1}
            ' The loop bound follows FunctionType, NumObjs objectives for 0 and NumCons
            ' constraints for 1, and the same value goes to GetGradient as its second argument.
            For i = 0 To If(FunctionType = 0, Model.NumObjs, Model.NumCons) - 1
                Model.GetGradient(i, FunctionType, Point, Gradient, Value)
                Console.WriteLine(If(FunctionType = 0, "objective ", "constraint ") & i & ": value " & Value & " gradient " & String.Join(", ", Gradient))
            Next
        Next
        Model.CleanUp(True)
        Return 0
    End Function
End Module
