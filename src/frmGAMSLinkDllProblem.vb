Public Class frmGAMSLinkDllProblem

    '*********************************************************
    'This procedure willl be called whenever there is a problem
    'loading the GAMSlink.dll file.
    '*********************************************************

    Dim MYPATH As String
#If Not STANDINS Then
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpszOp As String, ByVal lpszFile As String, ByVal lpszParams As String, ByVal lpszDir As String, ByVal FsShowCmd As Integer) As Integer
    Private Declare Function GGAMSCompatibility Lib "GAMSlink.dll" () As Double
#End If

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub cmdUpdateMPECDUMP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdateMPECDUMP.Click
        OpenLocation("http://www.gams.com/update")
        Me.Close()
    End Sub

    Private Sub cmdUpdateGAMSLink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdateGAMSLink.Click
        OpenLocation("http://www.mprobe-tools.example/mprobe.html#gamslink")
        Me.Close()
    End Sub

    Private Sub cmdViewHelpFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdViewHelpFile.Click
        ChDrive(MYPATH)
        ChDir(MYPATH)
        OpenLocation(MYPATH + "\GAMSReaderNETHelp.chm")
    End Sub

    Private Function OpenLocation(ByRef ThingToOpen As String) As Boolean
        Dim lRtn As Integer
        lRtn = ShellExecute(0, "open", ThingToOpen, vbNullString, vbNullString, 1)
        ' ShellExecute returns a value above 32 on success; 32 or less is an error code.
        OpenLocation = (lRtn > 32)
    End Function

    Private Sub frmGAMSLinkDllProblem_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        MYPATH = GetLongPathName(Application.StartupPath)
        ' A doubled ampersand shows as one "&", since a single one would be taken as a mnemonic
        ' prefix.
        lblCompatibility.Text = "Current GAMSlink.dll is compatible with GAMS " & CStr(GGAMSCompatibility()) & " && earlier"
    End Sub


    Private Function GetLongPathName(ByVal sShortName As String) As String
        Dim iLen As Short
        Dim sLongName As String

        'Handle the root directory as a special case:
        If Len(sShortName) <= 3 Then
            GetLongPathName = sShortName
            Exit Function
        End If

        'A path with no drive letter, such as /home/u/lib, comes back unchanged too:
        If Mid(sShortName, 2, 1) <> ":" Then
            GetLongPathName = sShortName
            Exit Function
        End If

        'Add a trailing \ if necessary:
        sShortName = sShortName & "\"

        'Loop through the string, building up each sub-directory
        'component and calling Dir with each bit:
        iLen = InStr(4, sShortName, "\")
        Do While iLen
            Dim sTemp As String
            ' Dir returns only the long name of the last component, or "" when it does not exist,
            ' which makes the whole result "".
            sTemp = Dir(Mid$(sShortName, 1, iLen - 1), vbNormal Or vbHidden Or vbSystem Or vbDirectory)
            If sTemp = "" Then
                GetLongPathName = ""
                Exit Function
            End If
            sLongName = sLongName & "\" & sTemp
            iLen = InStr(iLen + 1, sShortName, "\")
        Loop

        'Append the filename if there is one:
        GetLongPathName = Mid$(sShortName, 1, 2) & sLongName
    End Function

End Class
