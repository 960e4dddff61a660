' Stand-in for shell32's ShellExecute: there is no shell here to open a file, folder or page,
' so "open" writes one line naming its target to standard output instead.
Public Module Shell32
    ''' <summary>33 (success) for an existing file or folder or a URL, else 2 (file not found).</summary>
    Public Function ShellExecute(ByVal hwnd As Integer, ByVal lpszOp As String, ByVal lpszFile As String, ByVal lpszParams As String, ByVal lpszDir As String, ByVal FsShowCmd As Integer) As Integer
        If lpszOp <> "open" Then Return 2
        Console.WriteLine("ShellExecute: open " & lpszFile)
        If IO.File.Exists(lpszFile) OrElse IO.Directory.Exists(lpszFile) OrElse lpszFile Like "*://*" Then Return 33
        Return 2
    End Function
End Module
