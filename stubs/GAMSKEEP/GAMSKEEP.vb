' Stand-in for GAMSKEEP.EXE, GAMS run so that it keeps its scratch files. GAMS is not rebuilt: this
' writes, in the current (work) folder, <model>.lst (the numbered source), <model>.log and
' 225a\GAMSCNTR.SCR, the mark of a complete set of work files. Only when the options send the
' model type of the model's Solve statement to MPECDUMP (nlp=MPECDUMP for "using nlp") does it
' also keep the model in 225a, as MODEL.GMS, for the GAMSlink stand-in to read.
' Called as: GAMSKEEP "model.gms" lo=2 nlp=MPECDUMP lp=MPECDUMP ...
Imports System.IO
Imports System.Text.RegularExpressions

Module GAMSKEEP
    Function Main(ByVal args() As String) As Integer
        Dim source = args(0)
        Dim name = Path.GetFileNameWithoutExtension(source)
        Dim log As New List(Of String) From {"--- GAMSKEEP stand-in: " & String.Join(" ", args)}
        Dim lines() As String = {}
        If File.Exists(source) Then
            lines = File.ReadAllLines(source)
        Else
            log.Add("*** Could not open " & source)
        End If
        File.WriteAllLines(name & ".lst", lines.Select(Function(l, i) (i + 1).ToString().PadLeft(5) & "  " & l))

        Dim solvers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each arg In args.Skip(1)
            Dim pair = arg.Split("="c)
            If pair.Length = 2 Then solvers(pair(0)) = pair(1)
        Next
        Dim text = String.Join(vbLf, lines.Where(Function(l) Not l.StartsWith("*")))
        Dim solve = Regex.Match(text, "\bsolve\s+\w+\s+using\s+(\w+)", RegexOptions.IgnoreCase)
        Dim kept = ""
        If Not solve.Success Then
            log.Add("*** No Solve statement")
        ElseIf solvers.ContainsKey(solve.Groups(1).Value) AndAlso solvers(solve.Groups(1).Value).ToUpper() = "MPECDUMP" Then
            kept = "MODEL.GMS"
            log.Add("--- " & solve.Value & ": MPECDUMP keeps the model in 225a")
        Else
            log.Add("--- " & solve.Value & ": not sent to MPECDUMP, no model kept")
        End If

        Directory.CreateDirectory("225a")
        If kept <> "" Then File.Copy(source, Path.Combine("225a", kept), True)
        File.WriteAllLines(Path.Combine("225a", "GAMSCNTR.SCR"), {source, kept})
        File.WriteAllLines(name & ".log", log)
        Return 0
    End Function
End Module
