Imports System.IO

''' <summary>Models read through GAMSModel, GAMSKEEP and GAMSlink as the library joins them.</summary>
Public Class ReadModelTests
    ''' <summary>
    ''' The path file and GAMSKEEP.exe are looked for in the folder of the GAMSModel assembly.
    ''' </summary>
    Friend Shared ReadOnly LibDir As String = Path.GetDirectoryName(GetType(GAMSModel).Assembly.Location)

    ''' <summary>
    ''' The expected figures in the tests below are traced from this text: for example cap uses x, n
    ''' and b, floor and curve use x and y, so the Jacobian has 3 + 2 + 2 = 7 entries.
    ''' </summary>
    Friend Const Plant As String =
"* x, y, n and b are variables 0 to 3; z is the objective variable
Variables x, z;
Positive Variable y;
Integer Variable n;
Binary Variable b;
Equations obj, cap, floor, curve;
x.lo = 1; x.up = 10; x.l = 2;
y.l = 3;
n.fx = 2;
b.l = 5;
obj.. z =e= 3*x + sqr(y) - 2*n + b;
cap.. x + 2*n =l= 8 + b;
floor.. x - y =g= -4;
curve.. x*y + log(x) =e= 6;
Model plant /all/;
Solve plant using nlp maximizing z;
"

    ''' <summary>
    ''' A new GAMSModel pointed at the GAMSKEEP stand-in, with a new default work folder beside
    ''' the model file model.gms written from Source.
    ''' </summary>
    Friend Shared Function NewModel(ByVal Source As String, ByRef Gms As String, ByRef Work As String) As GAMSModel
        ' Writing the path file first lets ReadGAMSFile find GAMSKEEP.exe without asking for it.
        File.WriteAllText(Path.Combine(LibDir, "GAMSKEEPPath.txt"), Path.Combine(LibDir, "GAMSKEEP.exe") & vbLf)
        ' Each call gets its own random temp folder, so tests never share a model file or work
        ' files.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Gms = Path.Combine(folder, "model.gms")
        File.WriteAllText(Gms, Source)
        Work = Path.Combine(folder, "work")
        Dim m As New GAMSModel
        ' -1 is the code for a folder that doesn't exist yet, so this also checks that nothing was
        ' created beforehand.
        Assert.Equal(-1S, m.SetDefaultWorkDir(Work))
        Return m
    End Function

    ''' <summary>A GAMSModel that has read Source, choosing the file in the dialog.</summary>
    Friend Shared Function Loaded(ByVal Source As String, Optional ByVal DebugMode As Boolean = False, Optional ByRef Work As String = Nothing) As GAMSModel
        Dim gms As String = Nothing
        Dim m = NewModel(Source, gms, Work)
        ' The only reply is the model path for the open dialog.
        Using answers As New DialogAnswers(gms)
            Assert.Equal(-1S, m.ReadGAMSFile(False, True, False, DebugMode))
            ' Only the open dialog may appear, so a fresh model asks nothing about recovering or
            ' deleting work files.
            Assert.Equal({"Select a GAMS File to Open"}, answers.Messages)
        End Using
        Return m
    End Function

    ''' <summary>What Action writes to standard output, where the ShellExecute stand-in writes.</summary>
    Friend Shared Function Printed(ByVal Action As Action) As String
        Dim original = Console.Out
        Dim output As New StringWriter
        Console.SetOut(output)
        Try
            Action()
        Finally
            ' Restored in Finally so that a failing Action still leaves later output going to the
            ' real console.
            Console.SetOut(original)
        End Try
        Return output.ToString()
    End Function

    <Fact>
    Public Sub ReadsTheModelFromTheFile()
        Dim m = Loaded(Plant)
        Dim stats As GAMSModel.GAMSStatsType
        m.GetStats(stats)
        ' z is not counted among the 4 variables, and the objective uses all four of x, y, n and
        ' b, giving 4 nonzeros.
        Assert.Equal({4, 1, 1, 3, 1, 1, 1, 7, 4}, {stats.n_Var, stats.nBinVar, stats.nIntVar, stats.n_Con, stats.n_Obj, stats.nNLObj, stats.nNLGenCon, stats.nNZJacobian, stats.nNZObj})
        ' The last figure matches the number of constraints each variable appears in: x in cap,
        ' floor and curve gives 3, and n and b in cap alone give 1.
        Dim expectVars = {"x 6 1 10 3", "y 6 0 1E+20 2", "n 7 2 2 1", "b 8 0 1 1"}
        For i = 0 To 3
            Assert.Equal(expectVars(i), String.Join(" ", m.VarbName(i), m.VarbType(i), m.VarbLowerBound(i), m.VarbUpperBound(i), m(i)))
        Next
        Dim cons As New List(Of String)
        For i = 0 To m.NumCons - 1
            Dim varNums() As Integer = Nothing
            m.ConVarNum(i, varNums)
            cons.Add(String.Join(" ", m.ConName(i), m.ConType(i), m.ConLowerBound(i), m.ConUpperBound(i), m.ConAlgShape(i), m.ConNumRealVars(i), m.ConNumIntVars(i), m.ConNumBinVars(i), String.Join(",", varNums)))
        Next
        ' cap has b moved to the left with only an upper bound of 8, and curve is shape 1 with
        ' equal bounds of 6. The variable numbers follow the order x, y, n, b.
        Assert.Equal({"cap 1 -1E+20 8 0 1 1 1 0,2,3", "floor 2 -4 1E+20 0 2 0 0 0,1", "curve 3 6 6 1 2 0 0 0,1"}, cons)
        Dim objVars() As Integer = Nothing
        m.ObjVarNum(0, objVars)
        Assert.Equal("obj 22 1 4 2 1 1 0,1,2,3", String.Join(" ", m.ObjName(0), m.ObjType(0), m.ObjAlgShape(0), m.ObjNumVars(0), m.ObjNumRealVars(0), m.ObjNumIntVars(0), m.ObjNumBinVars(0), String.Join(",", objVars)))
        Dim conNums() As Integer = Nothing
        ' Constraint numbers leave out the objective, so x's three constraints are 0, 1, 2 and y's
        ' are floor and curve, 1 and 2.
        m.VarConNum(0, conNums)
        Assert.Equal({0, 1, 2}, conNums)
        m.VarConNum(1, conNums)
        Assert.Equal({1, 2}, conNums)
        ' No DialogAnswers runs here, so CleanUp(False) must finish without showing a dialog.
        m.CleanUp(False)
    End Sub

    <Fact>
    Public Sub InitialPointFunctionValuesAndGradients()
        Dim m = Loaded(Plant)
        Dim x() As Double = Nothing, g() As Double = Nothing, value As Double
        Assert.Equal(0, m.GetInitPoint(x))
        ' b's level of 5 comes back as 1, its upper bound, while n gives its fixed value of 2.
        Assert.Equal({2.0, 3, 2, 1}, x)
        Assert.Equal(-1S, m.GetGradient(0, 0, x, g, value))
        ' The objective at (2, 3, 2, 1) is 3*2 + 9 - 2*2 + 1 = 12, with gradient 3, 2y = 6, -2 and
        ' 1.
        Assert.Equal({12.0, 3, 6, -2, 1}, {value}.Concat(g))
        Assert.Equal(-1S, m.GetGradient(0, 1, x, g, value))
        ' The value of cap is x + 2n - b = 2 + 4 - 1 = 5, so b sits on the left with sign -1.
        Assert.Equal({5.0, 1, 0, 2, -1}, {value}.Concat(g))
        Assert.Equal(-1S, m.GetGradient(1, 1, x, g, value))
        Assert.Equal({-1.0, 1, -1, 0, 0}, {value}.Concat(g))
        Assert.Equal(-1S, m.GetGradient(2, 1, x, g, value))
        ' For curve, y + 1/x = 3.5 and x = 2 are its partial derivatives in x and y.
        Assert.Equal({6 + Math.Log(2), 3.5, 2, 0, 0}, {value}.Concat(g))
        Assert.Equal(-1S, m.GetFuncVal(2, 1, x, value))
        Assert.Equal(6 + Math.Log(2), value)
        x(0) = -1
        ' With x at -1, log(x) can't be evaluated, so the call returns 0 instead of -1.
        Assert.Equal(0S, m.GetFuncVal(2, 1, x, value))
        m.CleanUp(False)
        ' With no model left, GVarLevels fails and the failure is reported.
        Using answers As New DialogAnswers("OK")
            Assert.Equal(1, m.GetInitPoint(x))
            Assert.StartsWith("Problem with GVarLevels call", answers.Messages.Single())
        End Using
    End Sub

    <Fact>
    Public Sub NumbersOutOfRangeRaiseTheAccessorError()
        Dim m = Loaded(Plant)
        Dim name As String = Nothing, type As Short, lower, upper As Double, varNums() As Integer = Nothing, shape As Short, count As Integer
        ' Each call gets a number beyond the model: a fifth variable, constraint -1, a fourth
        ' constraint or a second objective.
        For Each dataCall As Action In {
                Sub() name = m.VarbName(4),
                Sub() count = m.ConNumVars(-1),
                Sub() m.GetNVars(3, 1, count),
                Sub() m.GetNVars(1, 0, count),
                Sub() m.GetConData(3, name, type, lower, upper, varNums, shape),
                Sub() m.GetObjData(1, name, type, varNums, shape)}
            Try
                dataCall()
                Assert.Fail("no error")
            Catch ex As Exception When Not TypeOf ex Is Xunit.Sdk.XunitException
                ' Every out-of-range call must leave the same error number in Err.
                Assert.Equal(-2147220973, Err.Number)
            End Try
        Next
        m.CleanUp(False)
    End Sub

    <Fact>
    Public Sub ObjectiveVariableInAnotherEquationEndsInCode4()
        Dim gms As String = Nothing, work As String = Nothing
        ' z also appears in c, so reading stops with code 4 after the file is chosen.
        Dim m = NewModel("Variables x, z; Equations obj, c; obj.. z =e= x; c.. x + z =l= 3; Model m /all/; Solve m using nlp minimizing z;", gms, work)
        Using answers As New DialogAnswers(gms, "OK", "OK")
            Assert.Equal(4S, m.ReadGAMSFile(False, True, False, False))
            Assert.Equal("Objective variable can only appear in objective equation.", answers.Messages.Last())
            Assert.Contains("(106)", answers.Messages(1))
        End Using
        File.WriteAllText(gms, Plant)
        ' The first question is answered No, then the corrected file, now holding Plant, is chosen
        ' again.
        Using answers As New DialogAnswers("No", gms)
            Assert.Equal(-1S, m.ReadGAMSFile(False, True, False, False))
        End Using
        ' Only Plant's variables remain, so nothing of the failed read is kept.
        Assert.Equal({"x", "y", "n", "b"}, Enumerable.Range(0, m.NumVars).Select(Function(i) m.VarbName(i)))
        m.CleanUp(False)
    End Sub

    <Fact>
    Public Sub DebugModeLeavesTheCallsInDebugLog()
        Dim work As String = Nothing
        Loaded(Plant, True, work)
        ' With DebugMode on, the calls are logged to Debug.log in the work folder, with one
        ' GVarData line for each of the four variables.
        Dim log = File.ReadAllLines(Path.Combine(work, "Debug.log"))
        Assert.StartsWith("GSetDebug(True, ", log(0))
        Assert.StartsWith("GStats(", log(1))
        Assert.EndsWith(") = 0", log(1))
        Assert.Equal(4, log.Where(Function(l) l.StartsWith("GVarData(")).Count())
    End Sub
End Class
