' Part of the GAMSlink.dll stand-in: reads the small scalar part of the GAMS language that a kept
' model is written in, and evaluates its functions and their exact derivatives. Keywords in any
' case; statements end with ";"; a line starting with * is a comment.
'   [Free|Positive|Negative|Integer|Binary] Variable[s] a, b;    Equation[s] e1, e2;
'   x.lo = 1;  x.up = 2;  x.l = 1.5;  x.fx = 3;
'   e1.. expr =e= expr;  (also =l= and =g=; numbers, variables, unary minus, + - * / **,
'        parentheses, sqr, sqrt, exp, log, sin, cos, power(x, n))
'   Model m /all/;  or  Model m /e1, e2/;    Solve m using nlp minimizing|maximizing z;
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>A model that can't be read: its GAMSlink return code and message.</summary>
Friend Class ModelError
    Inherits Exception
    Friend ReadOnly Code As Integer

    Friend Sub New(ByVal Code As Integer, ByVal Message As String)
        MyBase.New(Message)
        Me.Code = Code
    End Sub
End Class

Friend Class Variable
    Friend Name As String
    Friend Type As Short
    Friend Lower, Upper, Level As Double
End Class

''' <summary>An objective or constraint as GAMSlink gives it.</summary>
Friend Class Row
    Friend Name As String
    Friend Func As Expr
    Friend BoundType As Short
    Friend Lower As Double = -1.0E+20
    Friend Upper As Double = 1.0E+20
    Friend VarNums() As Integer
    Friend AlgShape As Short
End Class

''' <summary>An expression: Op is "#" (a number), "v" (a variable), "neg", + - * / ** or a function.</summary>
Friend Class Expr
    Friend Op, Name As String
    Friend Value As Double
    Friend VarNum As Integer
    Friend A, B As Expr

    Friend Sub New(ByVal Op As String, Optional ByVal A As Expr = Nothing, Optional ByVal B As Expr = Nothing)
        Me.Op = Op : Me.A = A : Me.B = B
    End Sub

    Friend Function HasVars() As Boolean
        Return Op = "v" OrElse (A IsNot Nothing AndAlso A.HasVars()) OrElse (B IsNot Nothing AndAlso B.HasVars())
    End Function

    Friend Sub Collect(ByVal Found As SortedSet(Of Integer))
        If Op = "v" Then Found.Add(VarNum)
        If A IsNot Nothing Then A.Collect(Found)
        If B IsNot Nothing Then B.Collect(Found)
    End Sub

    Friend Function IsLinear() As Boolean
        Select Case Op
            Case "#", "v" : Return True
            Case "neg" : Return A.IsLinear()
            Case "+", "-" : Return A.IsLinear() AndAlso B.IsLinear()
            Case "*" : Return A.IsLinear() AndAlso B.IsLinear() AndAlso Not (A.HasVars() AndAlso B.HasVars())
            Case "/" : Return A.IsLinear() AndAlso Not B.HasVars()
            Case Else : Return Not HasVars()
        End Select
    End Function

    ''' <summary>The value at X; each log, sqrt, / or ** undefined there is counted in Errs.</summary>
    Friend Function Eval(ByVal X() As Double, ByRef Errs As Integer) As Double
        Dim av = If(Me.A Is Nothing, 0, Me.A.Eval(X, Errs))
        Dim bv = If(Me.B Is Nothing, 0, Me.B.Eval(X, Errs))
        Dim r As Double
        Select Case Op
            Case "#" : Return Value
            Case "v" : Return X(VarNum)
            Case "neg" : Return -av
            Case "+" : Return av + bv
            Case "-" : Return av - bv
            Case "*" : Return av * bv
            Case "sqr" : Return av * av
            Case "exp" : Return Math.Exp(av)
            Case "sin" : Return Math.Sin(av)
            Case "cos" : Return Math.Cos(av)
            Case "/" : r = av / bv
            Case "sqrt" : r = Math.Sqrt(av)
            Case "log" : r = Math.Log(av)
            Case Else : r = Math.Pow(av, bv)
        End Select
        If Double.IsNaN(r) OrElse Double.IsInfinity(r) Then Errs += 1
        Return r
    End Function

    ''' <summary>Adds W times the exact partial derivatives at X to G.</summary>
    Friend Sub AddGradient(ByVal X() As Double, ByVal W As Double, ByVal G() As Double)
        Dim Errs As Integer
        Dim av = If(Me.A Is Nothing, 0, Me.A.Eval(X, Errs))
        Dim bv = If(Me.B Is Nothing, 0, Me.B.Eval(X, Errs))
        Select Case Op
            Case "v" : G(VarNum) += W
            Case "neg" : A.AddGradient(X, -W, G)
            Case "+" : A.AddGradient(X, W, G) : B.AddGradient(X, W, G)
            Case "-" : A.AddGradient(X, W, G) : B.AddGradient(X, -W, G)
            Case "*" : A.AddGradient(X, W * bv, G) : B.AddGradient(X, W * av, G)
            Case "/" : A.AddGradient(X, W / bv, G) : B.AddGradient(X, -W * av / (bv * bv), G)
            Case "sqr" : A.AddGradient(X, W * 2 * av, G)
            Case "sqrt" : A.AddGradient(X, W / (2 * Math.Sqrt(av)), G)
            Case "exp" : A.AddGradient(X, W * Math.Exp(av), G)
            Case "log" : A.AddGradient(X, W / av, G)
            Case "sin" : A.AddGradient(X, W * Math.Cos(av), G)
            Case "cos" : A.AddGradient(X, -W * Math.Sin(av), G)
            Case "**", "power"
                A.AddGradient(X, W * bv * Math.Pow(av, bv - 1), G)
                If B.HasVars() Then B.AddGradient(X, W * Math.Pow(av, bv) * Math.Log(av), G)
        End Select
    End Sub
End Class

''' <summary>
''' A model read from its source: the variables in the order of declaration without the objective
''' variable, the constraints (the model's other equations) in the order of declaration, and the
''' objective, defined by the one =e= that holds the Solve's variable alone on one side.
''' </summary>
Friend Class KeptModel
    Friend ReadOnly Vars As New List(Of Variable)
    Friend ReadOnly Cons As New List(Of Row)
    Friend Obj As Row

    Private ReadOnly Toks As New List(Of String)
    Private ReadOnly TokLines As New List(Of Integer)
    Private Pos As Integer
    Private ReadOnly Declared As New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Equations As New List(Of String)
    Private ReadOnly Definitions As New Dictionary(Of String, Expr())(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Relations As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Models As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Functions As New HashSet(Of String) From {"sqr", "sqrt", "exp", "log", "sin", "cos", "power"}

    Friend Sub New(ByVal Source() As String)
        For i = 0 To Source.Length - 1
            If Source(i).StartsWith("*") Then Continue For
            For Each m As Match In Regex.Matches(Source(i), "\d+\.?\d*(?:[eE][+-]?\d+)?|\.\d+(?:[eE][+-]?\d+)?|\w+|\.\.|=[a-zA-Z]=|\*\*|\S")
                Toks.Add(m.Value)
                TokLines.Add(i + 1)
            Next
        Next
        Do While Pos < Toks.Count
            Statement()
        Loop
        If Obj Is Nothing Then Throw Syntax("there is no Solve statement")
    End Sub

    Private Function Peek() As String
        Return If(Pos < Toks.Count, Toks(Pos).ToLowerInvariant(), "")
    End Function

    Private Function Take() As String
        If Pos >= Toks.Count Then Throw Syntax("the file ends within a statement")
        Pos += 1
        Return Toks(Pos - 1)
    End Function

    Private Function Accept(ByVal Text As String) As Boolean
        If Peek() <> Text Then Return False
        Pos += 1
        Return True
    End Function

    Private Sub Expect(ByVal Text As String)
        If Not Accept(Text) Then Throw Syntax("""" & Text & """ expected")
    End Sub

    Private Function TakeName() As String
        Dim Name = Take()
        If Not Regex.IsMatch(Name, "^[A-Za-z_]\w*$") Then Pos -= 1 : Throw Syntax("a name expected")
        Return Name
    End Function

    Private Function Syntax(ByVal Message As String) As ModelError
        Return New ModelError(110, "Line " & If(Toks.Count = 0, 0, TokLines(Math.Min(Pos, Toks.Count - 1))) & ": " & Message)
    End Function

    Private Sub Statement()
        Dim First = TakeName().ToLowerInvariant()
        Dim Kind = First
        If First = "free" OrElse First = "positive" OrElse First = "negative" OrElse First = "integer" OrElse First = "binary" Then
            If Not Accept("variable") AndAlso Not Accept("variables") Then Throw Syntax("""Variables"" expected")
        ElseIf First = "variable" OrElse First = "variables" Then
            Kind = "free"
        End If
        Select Case Kind
            Case "free", "positive", "negative", "integer", "binary"
                Do
                    ' Each declared name must be followed directly by "," or ";". GAMS accepts
                    ' explanatory text after a name in a declaration, but here the loop stops at
                    ' that text and Expect(";") fails with code 110.
                    Dim v As New Variable With {.Name = TakeName(), .Type = 6, .Lower = -1.0E+20, .Upper = 1.0E+20}
                    If Kind = "integer" Then v.Type = 7
                    If Kind = "binary" Then v.Type = 8 : v.Upper = 1
                    If Kind = "negative" Then v.Upper = 0 Else If Kind <> "free" Then v.Lower = 0
                    Declared(v.Name) = v
                Loop While Accept(",")
            Case "equation", "equations"
                Do
                    ' As with variables, explanatory text after an equation name, which GAMS
                    ' allows, ends the loop and gives code 110 at Expect(";").
                    Equations.Add(TakeName())
                Loop While Accept(",")
            Case "model"
                Dim Name = TakeName()
                Expect("/")
                Models(Name) = New List(Of String)
                Do
                    Models(Name).Add(TakeName())
                Loop While Accept(",")
                Expect("/")
            Case "solve"
                Solve()
                Return
            Case Else
                Pos -= 1
                Dim Name = TakeName()
                If Accept(".") Then
                    Attribute(Name)
                ElseIf Accept("..") Then
                    If Not Equations.Contains(Name, StringComparer.OrdinalIgnoreCase) Then Pos -= 2 : Throw Syntax(Name & " is not a declared equation")
                    Dim Lhs = Sum()
                    Relations(Name) = Take().ToLowerInvariant()
                    If Relations(Name) <> "=e=" AndAlso Relations(Name) <> "=l=" AndAlso Relations(Name) <> "=g=" Then Pos -= 1 : Throw Syntax("=e=, =l= or =g= expected")
                    Definitions(Name) = {Lhs, Sum()}
                Else
                    Throw Syntax("a statement expected")
                End If
        End Select
        Expect(";")
    End Sub

    Private Sub Attribute(ByVal Name As String)
        If Not Declared.ContainsKey(Name) Then Pos -= 2 : Throw Syntax(Name & " is not a declared variable")
        Dim Attr = Take().ToLowerInvariant()
        Expect("=")
        Dim Sign = If(Accept("-"), -1, 1)
        Dim Value As Double
        If Not Double.TryParse(Take(), NumberStyles.Float, CultureInfo.InvariantCulture, Value) Then Pos -= 1 : Throw Syntax("a number expected")
        Value *= Sign
        Dim v = Declared(Name)
        Select Case Attr
            Case "lo" : v.Lower = Value
            Case "up" : v.Upper = Value
            Case "l" : v.Level = Value
            Case "fx" : v.Lower = Value : v.Upper = Value : v.Level = Value
            Case Else : Throw Syntax("." & Attr & " is not an attribute")
        End Select
    End Sub

    Private Function Sum() As Expr
        Dim e = Product()
        Do While Peek() = "+" OrElse Peek() = "-"
            e = New Expr(Take(), e, Product())
        Loop
        Return e
    End Function

    Private Function Product() As Expr
        Dim e = Unary()
        Do While Peek() = "*" OrElse Peek() = "/"
            e = New Expr(Take(), e, Unary())
        Loop
        Return e
    End Function

    Private Function Unary() As Expr
        If Accept("-") Then Return New Expr("neg", Unary())
        If Accept("+") Then Return Unary()
        Dim e = Primary()
        If Accept("**") Then Return New Expr("**", e, Unary())
        Return e
    End Function

    Private Function Primary() As Expr
        Dim Text = Take()
        Dim e As New Expr("#")
        If Text = "(" Then
            e = Sum()
            Expect(")")
        ElseIf Double.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, e.Value) Then
        ElseIf Functions.Contains(Text.ToLowerInvariant()) Then
            e.Op = Text.ToLowerInvariant()
            Expect("(")
            e.A = Sum()
            If e.Op = "power" Then Expect(",") : e.B = Sum()
            Expect(")")
        ElseIf Declared.ContainsKey(Text) Then
            e.Op = "v"
            e.Name = Declared(Text).Name
        Else
            Pos -= 1
            Throw Syntax("""" & Text & """ is not a declared variable, a number or a function")
        End If
        Return e
    End Function

    ''' <summary>Solve m using type minimizing|maximizing z; builds the model's rows, and ends the reading.</summary>
    Private Sub Solve()
        Dim Name = TakeName()
        ' Only the order "using type minimizing|maximizing z" is read here. GAMS also accepts the
        ' sense and variable before "using", which fails at this Expect with code 110.
        Expect("using")
        TakeName()
        Dim Sense = Take().ToLowerInvariant()
        If Sense <> "minimizing" AndAlso Sense <> "maximizing" Then Pos -= 1 : Throw Syntax("""minimizing"" or ""maximizing"" expected")
        Dim z = TakeName()
        If Not Models.ContainsKey(Name) Then Throw Syntax(Name & " is not a model")
        If Not Declared.ContainsKey(z) Then Throw Syntax(z & " is not a declared variable")
        Expect(";")
        Dim Index As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each v In Declared.Values
            If Not String.Equals(v.Name, z, StringComparison.OrdinalIgnoreCase) Then Index(v.Name) = Vars.Count : Vars.Add(v)
        Next
        Dim All = Models(Name).Count = 1 AndAlso Models(Name)(0).ToLowerInvariant() = "all"
        For Each Eq In Equations
            If Not All AndAlso Not Models(Name).Contains(Eq, StringComparer.OrdinalIgnoreCase) Then Continue For
            If Not Definitions.ContainsKey(Eq) Then Throw Syntax("equation " & Eq & " has no definition")
            Dim Sides = Definitions(Eq)
            Dim ZSide = Array.FindIndex(Sides, Function(s) s.Op = "v" AndAlso String.Equals(s.Name, z, StringComparison.OrdinalIgnoreCase))
            If Obj Is Nothing AndAlso Relations(Eq) = "=e=" AndAlso ZSide >= 0 AndAlso Not Holds(Sides(1 - ZSide), z) Then
                Obj = New Row With {.Name = Eq, .Func = Sides(1 - ZSide), .BoundType = If(Sense = "minimizing", 21S, 22S)}
                Finish(Obj, Index)
            ElseIf Holds(Sides(0), z) OrElse Holds(Sides(1), z) Then
                Throw New ModelError(106, "Objective variable " & z & " appears in equation " & Eq)
            Else
                Cons.Add(Constraint(Eq, Sides(0), Sides(1), Relations(Eq)))
                Finish(Cons.Last(), Index)
            End If
        Next
        If Obj Is Nothing Then Throw Syntax("no =e= equation defines " & z)
        Pos = Toks.Count
    End Sub

    Private Shared Function Holds(ByVal e As Expr, ByVal Name As String) As Boolean
        If e Is Nothing Then Return False
        Return (e.Op = "v" AndAlso String.Equals(e.Name, Name, StringComparison.OrdinalIgnoreCase)) OrElse Holds(e.A, Name) OrElse Holds(e.B, Name)
    End Function

    ''' <summary>lhs rel rhs as the function lhs - rhs, its constant terms moved to the bound.</summary>
    Private Shared Function Constraint(ByVal Name As String, ByVal Lhs As Expr, ByVal Rhs As Expr, ByVal Relation As String) As Row
        Dim Terms As New List(Of Expr)
        Dim Constant As Double
        Split(Lhs, 1, Terms, Constant)
        Split(Rhs, -1, Terms, Constant)
        Dim r As New Row With {.Name = Name, .Func = If(Terms.Count = 0, New Expr("#"), Terms(0))}
        For Each t In Terms.Skip(1)
            r.Func = New Expr("+", r.Func, t)
        Next
        If Relation <> "=g=" Then r.Upper = -Constant
        If Relation <> "=l=" Then r.Lower = -Constant
        r.BoundType = If(Relation = "=l=", 1S, If(Relation = "=g=", 2S, 3S))
        Return r
    End Function

    Private Shared Sub Split(ByVal e As Expr, ByVal Sign As Integer, ByVal Terms As List(Of Expr), ByRef Constant As Double)
        If e.Op = "+" OrElse e.Op = "-" Then
            Split(e.A, Sign, Terms, Constant)
            Split(e.B, If(e.Op = "-", -Sign, Sign), Terms, Constant)
        ElseIf e.Op = "neg" Then
            Split(e.A, -Sign, Terms, Constant)
        ElseIf e.HasVars() Then
            Terms.Add(If(Sign > 0, e, New Expr("neg", e)))
        Else
            Constant += Sign * e.Eval(Nothing, 0)
        End If
    End Sub

    Private Shared Sub Finish(ByVal r As Row, ByVal Index As Dictionary(Of String, Integer))
        Number(r.Func, Index)
        Dim Found As New SortedSet(Of Integer)
        r.Func.Collect(Found)
        r.VarNums = Found.ToArray()
        r.AlgShape = If(r.Func.IsLinear(), 0S, 1S)
    End Sub

    Private Shared Sub Number(ByVal e As Expr, ByVal Index As Dictionary(Of String, Integer))
        If e Is Nothing Then Return
        If e.Op = "v" Then e.VarNum = Index(e.Name)
        Number(e.A, Index)
        Number(e.B, Index)
    End Sub
End Class
