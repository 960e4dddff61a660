Imports System.IO

Public Class GAMSModelTests
    Private Shared ReadOnly LibDir As String = Path.GetDirectoryName(GetType(GAMSModel).Assembly.Location)

    <Fact>
    Public Sub NewComponentWorksInItsOwnFolder()
        ChDir("/")
        Dim m As New GAMSModel
        Assert.Equal(LibDir, CurDir())
    End Sub

    <Fact>
    Public Sub SetDefaultWorkDirAnswersForExistingRootAndNewFolders()
        Dim m As New GAMSModel
        Assert.Equal(0S, m.SetDefaultWorkDir(LibDir))
        Assert.Equal(1S, m.SetDefaultWorkDir("Q:\"))
        Assert.Equal(-1S, m.SetDefaultWorkDir(Path.Combine(LibDir, "not-made-yet")))
    End Sub

    <Fact>
    Public Sub DataCallOutOfRangeRaisesTheAccessorError()
        Dim m As New GAMSModel
        Try
            Dim name = m.VarbName(0)
            Assert.Fail("no error for variable 0 of an empty model")
        Catch ex As Exception
            Assert.Equal(-2147220973, Err.Number)
        End Try
    End Sub

    <Fact>
    Public Sub ReadGAMSFileWithoutGAMSKEEPPathAsksAndGivesUp()
        File.Delete(Path.Combine(LibDir, "GAMSKEEPPath.txt"))
        Dim m As New GAMSModel
        Using answers As New DialogAnswers("OK", "Cancel", "OK")
            m.ReadGAMSFile(False, True, False, False)
            Assert.Equal({"Please indicate the location of GAMSKEEP.EXE", "Where is GAMSKEEP.EXE?", "GAMSKEEP.EXE not found." & vbCrLf & "Model reading aborted."}, answers.Messages)
        End Using
    End Sub
End Class
