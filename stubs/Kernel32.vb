' Stand-in for the three kernel32 calls of modIsRunning, over System.Diagnostics.Process.
' A handle is the process id; GetExitCodeProcess gives &H103 (STILL_ACTIVE) while it runs.
Public Module Kernel32
    Private ReadOnly Opened As New Collections.Generic.Dictionary(Of Integer, Process)

    Public Function OpenProcess(ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
        Try
            Opened(dwProcessId) = Process.GetProcessById(dwProcessId)
            Return dwProcessId
        Catch ex As ArgumentException
            Return 0
        End Try
    End Function

    Public Function GetExitCodeProcess(ByVal hProcess As Integer, ByRef lpExitCode As Integer) As Integer
        If Not Opened.ContainsKey(hProcess) Then Return 0
        lpExitCode = If(Opened(hProcess).HasExited, Opened(hProcess).ExitCode, &H103)
        Return 1
    End Function

    Public Function CloseHandle(ByVal hObject As Integer) As Integer
        If Not Opened.ContainsKey(hObject) Then Return 0
        Opened(hObject).Dispose()
        Opened.Remove(hObject)
        Return 1
    End Function
End Module
