' Stand-in for the Visual Basic runtime's ChDrive, which Mono rejects for a path without a drive
' letter. This machine has no drives, so the current folder stays as it is.
Public Module Drives
    Public Sub ChDrive(ByVal Drive As String)
    End Sub
End Module
