' Reports whether the process with the given id is still running by opening it for query access
' and reading its exit code from kernel32.
Option Strict Off
Option Explicit On
Module modIsRunning
#If Not STANDINS Then
    Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Integer, ByRef lpExitCode As Integer) As Integer
    Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
#End If

Public Function IsRunning(ByRef idProg As Integer) As Boolean
Dim lphProcess As Integer
Dim lExitCode As Integer
Dim lStillActive As Boolean

    lphProcess = OpenProcess(&H400, 0, idProg)
    If lphProcess Then
        GetExitCodeProcess(lphProcess, lExitCode)
    End If

    ' Windows gives a live process the exit code STILL_ACTIVE (&H103); if OpenProcess failed,
    ' lExitCode stays 0, so the result is False.
    lStillActive = (lExitCode = &H103)
    
    CloseHandle (lphProcess)

    IsRunning = lStillActive
End Function

End Module
