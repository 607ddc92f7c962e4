''' <summary>
''' Progress window with a log, a bar and a stop button. Shared calls route to one current instance.
''' </summary>
Public Class ProgressDialog

#Region "Constructor"
    Public Sub New()
        MyBase.New()

        ' initialize components
        InitializeComponent()

        ' create timer
        _timer = New Timer
        _timer.Enabled = False
        ' The timer starts disabled. A subclass enables it through Timer and handles ticks in
        ' OnTimerTicked, every 500 ms.
        _timer.Interval = 500

        ' add event handlers
        AddHandlers()

    End Sub

    Public Sub New(ByVal prefs As PrefsBase)
        Me.New()

        ' store current instance object
        ' this allows things like ProgressDialog.ShowModeless(prefs) (static call)
        ' while preserving multiple instances being launched.
        '
        ' static calls to Append and Progress will work on the first instance
        ' and do nothing if there is no instance (such as when called by a component)
        If (_currentInstance Is Nothing) Then _currentInstance = Me

        ' track prefs
        _prefs = prefs
        ' StartPosition is Manual, so bounds restored here are kept when the form is shown.
        If (prefs IsNot Nothing) Then prefs.LoadDesktopBounds(Me)

    End Sub

#End Region

#Region "Destructor"
    ''' <summary>
    ''' Hiding does not come here, so a hidden shared instance stays current. After a close,
    ''' ShowModeless creates a new one.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)

        ' remove event handlers
        RemoveHandlers()

        ' stop and release timer
        _timer.Dispose()

        ' clear private instance
        If _currentInstance Is Me Then _currentInstance = Nothing

        ' save window bound
        If _prefs IsNot Nothing Then _prefs.SaveDesktopBounds(Me)

        ' call parent handler
        MyBase.OnClosed(e)

    End Sub
#End Region

#Region "Private Methods"

    Protected Sub AppendText(ByVal text As String)
        Me.txtLog.Text = Me.txtLog.Text + text + vbNewLine
        Me.txtLog.SelectionStart = Me.txtLog.Text.Length
        Me.txtLog.SelectionLength = 0
        ' Moves the caret to the end so the newest line stays in view.
        Me.txtLog.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' Value is a fraction from 0 to 1, clamped, on a 0 to 10000 bar. 0.25 sets 2500.
    ''' </summary>
    Protected Sub ProgressValue(ByVal value As Double)
        If (value < 0) Then value = 0
        If (value > 1) Then value = 1
        If (ProgressBar1.Minimum <> 0) Then ProgressBar1.Minimum = 0
        If (ProgressBar1.Maximum <> 0) Then ProgressBar1.Maximum = 10000
        ProgressBar1.Value = 10000 * value
        ' Lets the bar repaint and the stop button be clicked while the caller's loop runs on the
        ' UI thread. OnAbortClicked can therefore run inside this call.
        Application.DoEvents()
    End Sub

#End Region

#Region "Properties"

    Public Property ShowStopButton() As Boolean
        Get
            Return btnAbort.Visible
        End Get
        Set(ByVal Value As Boolean)
            btnAbort.Visible = Value
        End Set
    End Property

    Private _timer As Timer
    Protected ReadOnly Property Timer() As Timer
        Get
            Return _timer
        End Get
    End Property

#End Region

#Region "Control Variables"

    Private Shared _currentInstance As ProgressDialog
    Private _prefs As PrefsBase
#End Region

#Region "Event Handlers"

    ' add event handlers
    Private Sub AddHandlers()

        ' add event handlers
        AddHandler Me.btnAbort.Click, AddressOf AbortClicked
        AddHandler _timer.Tick, AddressOf TimerTick

    End Sub

    ' remove event handlers
    Private Sub RemoveHandlers()

        ' remove event handlers
        RemoveHandler Me.btnAbort.Click, AddressOf AbortClicked
        RemoveHandler _timer.Tick, AddressOf TimerTick

    End Sub

    ' raise abort action
    Private Sub AbortClicked(ByVal sender As Object, ByVal e As EventArgs)
        OnAbortClicked()
    End Sub

    ' raise tick event
    Private Sub TimerTick(ByVal sender As Object, ByVal e As System.EventArgs)
        OnTimerTicked()
    End Sub

    ' default handler does nothing
    Protected Overridable Sub OnAbortClicked()
    End Sub

    ' default handler does nothing
    Protected Overridable Sub OnTimerTicked()
    End Sub

#End Region

#Region "Public Shared Methods"

    ' show the shared instance, creating it if needed
    Public Shared Sub ShowModeless(ByVal prefs As PrefsBase)
        ' If an instance already exists, it is reused and prefs is ignored.
        If (_currentInstance Is Nothing) Then _currentInstance = New ProgressDialog(prefs)
        _currentInstance.Show()
    End Sub

    ' hide the shared instance if there is one
    Public Shared Sub HideModeless()
        If (_currentInstance IsNot Nothing) Then _currentInstance.Hide()
    End Sub

    ' this allows things like ObraNor.ProgressDialog.Append("adsf")
    Public Shared Sub Append(ByVal text As String)
        ' Does nothing when no instance exists. Controls are touched directly, so call from the
        ' thread that created the dialog.
        If (_currentInstance IsNot Nothing) Then _currentInstance.AppendText(text)
    End Sub

    ' this allows things like ObraNor.ProgressDialog.Progress(1)
    Public Shared Sub Progress(ByVal value As Double)
        If (_currentInstance IsNot Nothing) Then _currentInstance.ProgressValue(value)
    End Sub

#End Region


End Class
