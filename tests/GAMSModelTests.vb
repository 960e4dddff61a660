Imports System.IO

Public Class GAMSModelTests
    ''' <summary>
    ''' Reuses the folder of the GAMSModel assembly, which ReadModelTests also uses to find
    ''' GAMSKEEPPath.txt and GAMSKEEP.exe.
    ''' </summary>
    Private Shared ReadOnly LibDir As String = ReadModelTests.LibDir

    <Fact>
    Public Sub NewComponentWorksInItsOwnFolder()
        ' Starting from the root means the assertion can only pass if constructing GAMSModel moves
        ' the current folder to the library's folder.
        ChDir("/")
        Dim m As New GAMSModel
        Assert.Equal(LibDir, CurDir())
    End Sub

    <Fact>
    Public Sub SetDefaultWorkDirAnswersForExistingRootAndNewFolders()
        Dim m As New GAMSModel
        ' The three return codes are 0 for an existing folder, 1 for the root "Q:\" and -1 for a
        ' folder that does not exist yet, which NewModel relies on.
        Assert.Equal(0S, m.SetDefaultWorkDir(LibDir))
        Assert.Equal(1S, m.SetDefaultWorkDir("Q:\"))
        Assert.Equal(-1S, m.SetDefaultWorkDir(Path.Combine(LibDir, "not-made-yet")))
    End Sub

    <Fact>
    Public Sub ShowHelpOpensTheHelpFileAndDisplayAuthorNamesTheAuthor()
        Dim m As New GAMSModel
        ' The root is made current after construction, so the File.Exists check below only passes
        ' if ShowHelp leaves the help file's folder current.
        ChDir("/")
        Assert.Equal("ShellExecute: open GAMSReaderNETHelp.chm", ReadModelTests.Printed(AddressOf m.ShowHelp).Trim())
        Assert.True(File.Exists(Path.Combine(CurDir(), "GAMSReaderNETHelp.chm")))
        ' A single OK answers the author box, so its text is the only message recorded.
        Using answers As New DialogAnswers("OK")
            m.DisplayAuthor()
            Assert.StartsWith("Version 0.1, May 2003" & vbCrLf & vbCrLf & "Alex Example", answers.Messages.Single())
        End Using
    End Sub

    <Fact>
    Public Sub ReadGAMSFileReturnsTheCodeOfTheStepThatEndedIt()
        ' With no path file, the read asks for GAMSKEEP.EXE: OK to the prompt, Cancel in the file
        ' dialog and OK to the abort message give code 1.
        File.Delete(Path.Combine(LibDir, "GAMSKEEPPath.txt"))
        Dim m As New GAMSModel
        Using answers As New DialogAnswers("OK", "Cancel", "OK")
            Assert.Equal(1S, m.ReadGAMSFile(False, True, False, False))
            Assert.Equal({"Please indicate the location of GAMSKEEP.EXE", "Where is GAMSKEEP.EXE?", "GAMSKEEP.EXE not found." & vbCrLf & "Model reading aborted."}, answers.Messages)
        End Using

        Dim gms As String = Nothing, work As String = Nothing
        ' NewModel writes the path file, so this read goes straight to the file dialog, where
        ' Cancel gives code 2.
        m = ReadModelTests.NewModel(ReadModelTests.Plant, gms, work)
        Using answers As New DialogAnswers("Cancel", "OK")
            Assert.Equal(2S, m.ReadGAMSFile(False, True, False, False))
            Assert.Equal("No file chosen." & vbCrLf & "Model reading aborted.", answers.Messages.Last())
        End Using

        ' A file that is named GAMSKEEP.exe but can't be started.
        Dim notAProgram = Path.Combine(Path.GetDirectoryName(gms), "GAMSKEEP.exe")
        File.WriteAllText(notAProgram, "")
        ' The path file holds one line ending in vbLf and points at the empty file, so GAMSKEEP is
        ' found but can't be started, giving code 3.
        File.WriteAllText(Path.Combine(LibDir, "GAMSKEEPPath.txt"), notAProgram & vbLf)
        Using answers As New DialogAnswers(gms, "OK", "OK")
            Assert.Equal(3S, m.ReadGAMSFile(False, True, False, False))
            Assert.Equal("GAMSKEEP.exe launch failed." & vbCrLf & "Model reading aborted.", answers.Messages.Last())
        End Using
    End Sub
End Class
