Option Strict Off
Option Explicit On
Partial Friend Class frmProgress
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Set True by the Stop button and CloseWindow; while it is False the Closing handler cancels
	''' every close, including the title-bar button.
	''' </summary>
	Public StopNow As Boolean
	
	Private mParent As GAMSModel


    ' WORKAROUND: There is an odd bug that seems to occur with ProcessModel where the form for the *second*
    ' BETA model to be processed goes into an *infinite* loop of activate-deactivate.
    ' The bug seems to arise from the frmProgress.Activated event occurring more than once.
    ' To workaround this issue, we simply set a flag - AlreadyBeenActivatedOnce - and don't allow code in the Activated event
    ' to fire again.  If the frmProgress window becomes deactivated, we no longer hide the window, but rather leave it
    ' visible, to work around a problem of the window unexpectedly disappearing during processing, 
    ' when the window gets deactivated (even once).
    Dim AlreadyBeenActivatedOnce As Boolean

#Region "Upgrade Support "
    Private Shared m_vb6FormDefInstance As frmProgress
    Private Shared m_InitializingDefInstance As Boolean
    ''' <summary>
    ''' Created on first use and again after disposal; m_InitializingDefInstance tells the
    ''' constructor it is being built as the default.
    ''' </summary>
    Public Shared Property DefInstance() As frmProgress
        Get
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New frmProgress()
                m_InitializingDefInstance = False
            End If
            DefInstance = m_vb6FormDefInstance
        End Get
        Set(ByVal Value As frmProgress)
            m_vb6FormDefInstance = Value
        End Set
    End Property
#End Region

    Public Sub New()

        MyBase.New()
        If m_vb6FormDefInstance Is Nothing Then
            If m_InitializingDefInstance Then
                m_vb6FormDefInstance = Me
            Else
                Try
                    'For the start-up form, the first instance created is the default instance.
                    If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
                        m_vb6FormDefInstance = Me
                    End If

                Catch
                End Try
            End If
        End If
        'This call is required by the Windows Form Designer.
        Call InitializeComponent()
        AlreadyBeenActivatedOnce = False


    End Sub

    Private Sub cmdStop_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdStop.Click
        StopNow = True
        cmdStop.Text = "Stopping..."
	End Sub

	Private Sub frmProgress_Activated(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        If AlreadyBeenActivatedOnce = False Then
            If StopNow = False Then
                cmdStop.Text = "Stop"
            End If
            ' Set before reading starts, because DoEvents in setMessage and setProgress can raise
            ' Activated again while reading runs.
            AlreadyBeenActivatedOnce = True
            ' Reading runs synchronously on the UI thread inside this handler; the ShowDialog call
            ' in Start returns only once the form is closed.
            Call mParent.StartModelReading()
        End If
    End Sub

	Private Sub frmProgress_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		StopNow = False
    End Sub

	Private Sub frmProgress_Closing(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
		If StopNow = False Then
			eventArgs.Cancel = True
		End If

    End Sub

    Public WriteOnly Property SetParent() As GAMSModel
        Set(ByVal Value As GAMSModel)
            mParent = Value
        End Set
    End Property

    Public Sub Start()
        ' Load is not raised again when a closed dialog is reshown, so this reset is needed to
        ' reuse the form.
        StopNow = False
        Me.BringToFront()
        ShowDialog()
    End Sub


    Public Sub CloseWindow()
        ' Must be True before Close, or the Closing handler cancels the close.
        StopNow = True
        AlreadyBeenActivatedOnce = False
        Close()
        ' Disposed, so that DefInstance makes a new form for the next Start, whose first showing
        ' raises Activated and starts the read; a closed dialog is only hidden, and may still
        ' count as active, so showing it again raises no Activated.
        Dispose()
    End Sub

    Public Sub setMessage(ByRef msg As String)
        lblMessage.Text = msg
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub setFormTitle(ByRef title As String)
        frmProgress.DefInstance.Text = title
    End Sub

    Public Sub setProgress(ByRef progress As Short)
        ' progress must lie within the range set by setMin and setMax, or the assignment throws.
        ProgressBar.Value = progress
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub setMax(ByRef max As Integer)
        ProgressBar.Maximum = max
    End Sub

    Public Sub setMin(ByRef min As Integer)
        ProgressBar.Minimum = min
    End Sub

    Public Sub setStopEnable()
        cmdStop.Enabled = True
    End Sub

    Public Sub setStopDisable()
        cmdStop.Enabled = False
    End Sub

    Public Sub showStopButton()
        cmdStop.Visible = True
    End Sub

    Public Sub hideStopButton()
        cmdStop.Visible = False
    End Sub

    Public Sub showProgressBar()
        ProgressBar.Visible = True
    End Sub

    Public Sub hideProgressBar()
        ProgressBar.Visible = False
    End Sub
End Class
