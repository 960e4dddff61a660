Partial Class frmGAMSLinkDllProblem
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblCompatibility As System.Windows.Forms.Label
    Friend WithEvents cmdUpdateMPECDUMP As System.Windows.Forms.Button
    Friend WithEvents cmdUpdateGAMSLink As System.Windows.Forms.Button
    Friend WithEvents cmdViewHelpFile As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.lblCompatibility = New System.Windows.Forms.Label
        Me.cmdUpdateMPECDUMP = New System.Windows.Forms.Button
        Me.cmdUpdateGAMSLink = New System.Windows.Forms.Button
        Me.cmdViewHelpFile = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(312, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Three possible causes and solutions for this error are:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 72)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(312, 40)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "2) having the faulty version of MPECDUMP that came with GAMS 21.0 and 21.1.  If y" & _
            "ou are using GAMS 21.0 or 21.1, please click the button below to update MPECDUMP" & _
            ""
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 116)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(312, 68)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "3) having an outdated version of GAMSlink.dll.  As new versions of GAMS are relea" & _
            "sed, part of the GAMSReader software can become incompatible and needs to be upd" & _
            "ated.  Click the Update GAMSlink.dll button to get the latest version of the DLL" & _
            "."
        '
        'lblCompatibility
        '
        Me.lblCompatibility.Location = New System.Drawing.Point(8, 244)
        Me.lblCompatibility.Name = "lblCompatibility"
        Me.lblCompatibility.Size = New System.Drawing.Size(312, 16)
        Me.lblCompatibility.TabIndex = 3
        Me.lblCompatibility.Text = "lblCompatibility"
        '
        'cmdUpdateMPECDUMP
        '
        Me.cmdUpdateMPECDUMP.Location = New System.Drawing.Point(8, 192)
        Me.cmdUpdateMPECDUMP.Name = "cmdUpdateMPECDUMP"
        Me.cmdUpdateMPECDUMP.Size = New System.Drawing.Size(104, 48)
        Me.cmdUpdateMPECDUMP.TabIndex = 4
        Me.cmdUpdateMPECDUMP.Text = "Update MPECDUMP"
        '
        'cmdUpdateGAMSLink
        '
        Me.cmdUpdateGAMSLink.Location = New System.Drawing.Point(112, 192)
        Me.cmdUpdateGAMSLink.Name = "cmdUpdateGAMSLink"
        Me.cmdUpdateGAMSLink.Size = New System.Drawing.Size(104, 48)
        Me.cmdUpdateGAMSLink.TabIndex = 5
        Me.cmdUpdateGAMSLink.Text = "Update GAMSlink.dll"
        '
        'cmdViewHelpFile
        '
        Me.cmdViewHelpFile.Location = New System.Drawing.Point(216, 192)
        Me.cmdViewHelpFile.Name = "cmdViewHelpFile"
        Me.cmdViewHelpFile.Size = New System.Drawing.Size(104, 48)
        Me.cmdViewHelpFile.TabIndex = 6
        Me.cmdViewHelpFile.Text = "View Help File"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 28)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(312, 40)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "1) Model errors, such as division by zero.  Close this window to view the log fil" & _
            "es produced when the model was processed."
        '
        'frmGAMSLinkDllProblem
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(328, 263)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cmdViewHelpFile)
        Me.Controls.Add(Me.cmdUpdateGAMSLink)
        Me.Controls.Add(Me.cmdUpdateMPECDUMP)
        Me.Controls.Add(Me.lblCompatibility)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmGAMSLinkDllProblem"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmGAMSLinkDllProblem"
        Me.ResumeLayout(False)

    End Sub

End Class
