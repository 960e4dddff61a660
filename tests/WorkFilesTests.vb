Imports System.IO

''' <summary>Work files kept, recovered and deleted, and loads that end early.</summary>
Public Class WorkFilesTests
    ''' <summary>
    ''' This is the question shown when the last model loaded can be read back from its work files.
    ''' </summary>
    Private Const Recover As String = "It is possible to recover the most recently loaded model." & vbCrLf & "Would you like to recover it?"

    <Fact>
    Public Sub RecoversTheModelLoadedLastFromTheDefaultWorkFolder()
        Dim work As String = Nothing
        Dim m = ReadModelTests.Loaded(ReadModelTests.Plant, False, work)
        ' Reading again first cleans up the loaded model, asking, since saving is allowed.
        Using answers As New DialogAnswers("No", "Yes")
            Assert.Equal(-1S, m.ReadGAMSFile(False, True, False, False))
            Assert.Equal({"Delete the model's work files in " & work & "?", Recover}, answers.Messages)
        End Using
        Assert.Equal(4, m.NumVars)
        Assert.Equal("curve", m.ConName(2))
    End Sub

    <Fact>
    Public Sub KeepsWorkFilesInAChosenFolderAndRecoversThem()
        Dim gms As String = Nothing, work As String = Nothing
        Dim m = ReadModelTests.NewModel(ReadModelTests.Plant, gms, work)
        Dim chosen = Directory.CreateDirectory(work & "-chosen").FullName
        Dim other = Directory.CreateDirectory(work & "-other").FullName
        ' The replies are: No to the first question, the model file, Yes, and then the folder
        ' chosen for the work files.
        Using answers As New DialogAnswers("No", gms, "Yes", chosen)
            Assert.Equal(-1S, New GAMSModel().ReadGAMSFile(True, True, False, False))
        End Using
        ' The work files go into a folder named after the model file, inside the chosen folder.
        Assert.True(File.Exists(Path.Combine(chosen, "model", "225a", "GAMSCNTR.SCR")))

        ' Yes asks to recover, and the model's folder inside the chosen folder is the one picked.
        Using answers As New DialogAnswers("Yes", Path.Combine(chosen, "model"))
            Assert.Equal(-1S, m.ReadGAMSFile(True, True, False, False))
            Assert.Equal("Would you like to recover a previously loaded model?", answers.Messages(0))
        End Using
        Assert.Equal(4, m.NumVars)

        ' Work files in the folder chosen: No chooses again, Cancel gives up.
        Using answers As New DialogAnswers("No", gms, "Yes", chosen, "No", other)
            Assert.Equal(-1S, New GAMSModel().ReadGAMSFile(True, True, False, False))
            Assert.StartsWith("Work files already exist in this location.", answers.Messages(4))
        End Using
        Assert.True(File.Exists(Path.Combine(other, "model", "225a", "GAMSCNTR.SCR")))
        ' Cancel at the existing-files question ends the read with code 6.
        Using answers As New DialogAnswers("No", gms, "Yes", chosen, "Cancel")
            Assert.Equal(6S, New GAMSModel().ReadGAMSFile(True, True, False, False))
        End Using
        ' No folder chosen for the work files.
        Using answers As New DialogAnswers("No", gms, "Yes", "Cancel", "OK")
            Assert.Equal(2S, New GAMSModel().ReadGAMSFile(True, True, False, False))
            Assert.Equal("No/Invalid storage location specified." & vbCrLf & "Model reading aborted.", answers.Messages.Last())
        End Using
    End Sub

    <Fact>
    Public Sub EditedParametersThatKeepNoModelEndInCode4AndTheProblemForm()
        Dim gms As String = Nothing, work As String = Nothing
        Dim m = ReadModelTests.NewModel(ReadModelTests.Plant, gms, work)
        Dim result As Short
        Dim output = ReadModelTests.Printed(
            Sub()
                ' The typed parameters quote the model path and add options. The later replies
                ' answer the failure messages, and the last two press the problem form's help and
                ' update buttons.
                Using answers As New DialogAnswers(gms, "=""" & gms & """ lo=2 nlp=CONOPT", "OK", "No", "OK", "View Help File", "Update GAMSlink.dll")
                    result = m.ReadGAMSFile(False, True, True, False)
                    Assert.Equal("Custom Parameters", answers.Messages(1))
                    Assert.EndsWith("(101)." & vbCrLf & "Model reading aborted.", answers.Messages(2))
                    Assert.Equal("Current GAMSlink.dll is compatible with GAMS 21.3 && earlier", answers.Messages(5))
                End Using
            End Sub)
        Assert.Equal(4S, result)
        ' Each printed line is cut to the text after its last backslash or space: the help file,
        ' the page the update button opens, and the work folder.
        Assert.Equal({"GAMSReaderNETHelp.chm", "http://www.mprobe-tools.example/mprobe.html#gamslink", work},
                     output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Substring(l.LastIndexOfAny({"\"c, " "c}) + 1)))
        ' The typed option appears in model.log, so the custom parameters reached the run.
        Assert.Contains("nlp=CONOPT", File.ReadAllText(Path.Combine(work, "model.log")))
    End Sub

    <Fact>
    Public Sub StopButtonEndsTheLoadAndDeletesTheWorkFilesWithoutAsking()
        Dim gms As String = Nothing, work As String = Nothing
        Dim m = ReadModelTests.NewModel("Variables x, z; Equations obj; obj.. z =e= sqr(x - 1); Model m /all/; Solve m using nlp minimizing z;", gms, work)
        ' Stop presses the progress form's Stop button while the load runs, and OK answers the
        ' message that follows.
        Using answers As New DialogAnswers(gms, "Stop", "OK")
            Assert.Equal(6S, m.ReadGAMSFile(False, True, False, False))
            Assert.DoesNotContain(answers.Messages, Function(text) text.StartsWith("Delete"))
        End Using
        Assert.False(Directory.Exists(Path.Combine(work, "225a")))
        ' The work folder itself is kept, but it is left with no files and no model subfolder.
        Assert.Empty(Directory.GetFiles(work))
    End Sub

    <Fact>
    Public Sub CleanUpAsksThenDeletesTheWorkFiles()
        Dim work As String = Nothing
        Dim m = ReadModelTests.Loaded(ReadModelTests.Plant, False, work)
        m.ClearUnnecessaryMemory()
        Dim value As Double
        ' Function values can still be computed after ClearUnnecessaryMemory; -1 is the success
        ' code.
        Assert.Equal(-1S, m.GetFuncVal(1, 1, {2.0, 3, 2, 1}, value))
        Using answers As New DialogAnswers("Yes")
            ' CleanUp(True) asks first, and Yes deletes the model's subfolder but keeps the work
            ' folder.
            Assert.Equal(-1S, m.CleanUp(True))
            Assert.Equal({"Delete the model's work files in " & work & "?"}, answers.Messages)
        End Using
        Assert.False(Directory.Exists(Path.Combine(work, "225a")))
        Assert.True(Directory.Exists(work))
    End Sub
End Class
