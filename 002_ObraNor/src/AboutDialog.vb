''' <summary>
''' Shows a modal about box with an image and a text, which closes when the user clicks the image,
''' the label or the form, or presses Enter or Escape, or after 2.5 seconds when autoHide is set.
''' HandleDialog builds the dialog, shows it modally and disposes it. The protected constructor
''' wires the click, key and timer handlers, and OnClosing removes them again. Every close path goes
''' through PleaseClose, so the CanClose flag can hold the dialog open.
''' </summary>
Public Class AboutDialog

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Shared Function HandleDialog(ByVal owner As IWin32Window, _
        ByVal backBmp As Image, ByVal info As String, ByVal autoHide As Boolean) As Boolean

        Dim d As New AboutDialog(info, backBmp, autoHide)
        Dim b As Boolean
        ' Any result other than None counts as True, and PleaseClose sets OK.
        If d.ShowDialog(owner) <> Windows.Forms.DialogResult.None Then b = True

        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here
        ' explicitly.
        d.Close()
        d.Dispose()

        HandleDialog = b
    End Function

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        ' Detaching the handlers and disposing the timer here stops a late tick or click from
        ' calling PleaseClose on a form that is already closing.
        RemoveHandlers()
        MyBase.OnClosing(e)
    End Sub

    Protected Sub New(ByVal info As String, ByVal backBmp As Image, ByVal autoHide As Boolean)
        ' This runs InitializeComponent first, so PictureBox1 and lblInfo exist before SetControls
        ' and AddHandlers use them.
        MyClass.New()
        _canClose = True
        _hasTimer = autoHide
        _information = info
        _backgroundImage = CType(backBmp, Bitmap)
        SetControls()
        AddHandlers()
    End Sub

    ''' <summary>
    ''' When this is False, clicks, Enter or Escape and the timer tick are all ignored, and the
    ''' dialog stays open.
    ''' </summary>
    Public Property CanClose() As Boolean
        Get
            Return _canClose
        End Get
        Set(ByVal value As Boolean)
            _canClose = value
        End Set
    End Property

    Protected ReadOnly Property InfoLabel() As Label
        Get
            Return lblInfo
        End Get
    End Property
    Private Sub SetControls()
        PictureBox1.Image = _backgroundImage
        lblInfo.Text = _information
        ' The timer is created only for autoHide. Otherwise _timer stays Nothing, which
        ' AddHandlers, RemoveHandlers and TimerTicked all check.
        If _hasTimer Then
            _timer = New Timer
            _timer.Interval = 2500
            _timer.Start()
        End If
    End Sub
    Private Sub AddHandlers()
        AddHandler PictureBox1.Click, AddressOf Clicked
        AddHandler lblInfo.Click, AddressOf Clicked
        AddHandler Me.Click, AddressOf Clicked
        If _timer IsNot Nothing Then
            AddHandler _timer.Tick, AddressOf TimerTicked
        End If
    End Sub
    Private Sub RemoveHandlers()
        RemoveHandler Me.PictureBox1.Click, AddressOf Clicked
        RemoveHandler Me.lblInfo.Click, AddressOf Clicked
        RemoveHandler Me.Click, AddressOf Clicked
        If _timer IsNot Nothing Then
            RemoveHandler _timer.Tick, AddressOf TimerTicked
            _timer.Stop()
            _timer.Dispose()
        End If
    End Sub
    Private Sub Clicked(ByVal sender As Object, ByVal e As EventArgs)
        PleaseClose()
    End Sub
    Private Sub TimerTicked(ByVal sender As Object, ByVal e As EventArgs)
        If _timer IsNot Nothing Then
            ' Disabling the timer first makes it fire once. If CanClose is False at that moment,
            ' the dialog stays open and the timer does not tick again.
            _timer.Enabled = False
            PleaseClose()
        End If
    End Sub
    Private Sub PleaseClose()
        If _canClose Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' The base handler runs first, then Enter and Escape close the dialog through the same
    ''' CanClose gate.
    ''' </summary>
    Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
        MyBase.OnKeyUp(e)
        Select Case e.KeyCode
            Case Keys.Enter, Keys.Escape
                PleaseClose()
        End Select
    End Sub
    Private _backgroundImage As Bitmap
    Private _information As String
    Private _hasTimer As Boolean
    Private _timer As Timer
    Private _canClose As Boolean
End Class
