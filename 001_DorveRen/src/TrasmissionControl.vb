''' <summary>
''' A form control that edits a numProgressivoInvio number and a registry block (DatiAna and
''' DatiSede) held in an embedded AnagraficaControl. When chkTrasmitterIsEmitter is ticked, the
''' registry block is disabled and refilled with the last values assigned while it was ticked.
''' Getters and setters call CheckControls to refresh enabled state and validate the number, and
''' number edits raise the base class change event.
''' </summary>
Public Class TrasmissionControl
    Inherits CheckedControl


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandlers()
    End Sub

    '# Aggiunge degli handlers agli eventi del controllo
    Protected Overrides Sub AddHandlers()
        ' Base handlers are wired first, then the number's ValueChanged, so edits reach the change
        ' notification.
        MyBase.AddHandlers()


        '## Eventi genrati dal controllo
        AddHandler numProgressivoInvio.ValueChanged, AddressOf ProgressivoChanged


    End Sub

    '# Rimuove gli handlers dagli eventi del controllo
    Protected Overrides Sub RemoveHandlers()
        MyBase.RemoveHandlers()

        '## Eventi genrati dal controllo
        RemoveHandler numProgressivoInvio.ValueChanged, AddressOf ProgressivoChanged

    End Sub

    Private Sub ProgressivoChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseChangedEvent()
    End Sub

    Public Property IsSame As Boolean
        Get
            Return chkTrasmitterIsEmitter.Checked
        End Get
        Set(ByVal value As Boolean)
            ' The checkbox is written only on a real difference, which avoids a needless
            ' CheckedChanged, while CheckControls still runs.
            If chkTrasmitterIsEmitter.Checked <> value Then chkTrasmitterIsEmitter.Checked = value
            CheckControls()
        End Set
    End Property

    Public Property DatiTrasmissione As String
        Get
            CheckControls()
            ' The number is formatted to width 5 by FEBuilder.RPadNumber.
            Return GetProgressivoInvio()
        End Get
        Set(ByVal value As String)
            SetProgressivoInvio(value)
            CheckControls()
        End Set
    End Property

    Public Property DatiAna As DatiAnagrafici
        Get
            CheckControls()
            Return AnagraficaControl1.DatiAna
        End Get
        Set(ByVal value As DatiAnagrafici)
            ' Nothing is ignored. A value is cached as emitter data only while ticked, so the
            ' checkbox handler can restore it.
            If value IsNot Nothing Then
                AnagraficaControl1.DatiAna = value
                If chkTrasmitterIsEmitter.Checked Then
                    _emitterAna = value
                End If
            End If
            CheckControls()
        End Set
    End Property

    Dim _emitterAna As DatiAnagrafici
    Dim _emitterSede As Sede

    Public Property DatiSede As Sede
        Get
            CheckControls()
            Return AnagraficaControl1.DatiSede
        End Get
        Set(ByVal value As Sede)
            If value IsNot Nothing Then
                AnagraficaControl1.DatiSede = value
                If chkTrasmitterIsEmitter.Checked Then
                    _emitterSede = value
                End If
                ' Unlike DatiAna, CheckControls is skipped when value is Nothing.
                CheckControls()
            End If
        End Set
    End Property

    Protected Overrides Sub CheckControls()

        AnagraficaControl1.ShowRF = False

        AnagraficaControl1.Enabled = Not chkTrasmitterIsEmitter.Checked


        AnagraficaControl1.AllowsFirm = True


        ' CInt rounds the Decimal. Only 1 to 99999 is valid, so 0 or 100000 marks the field
        ' invalid.
        Dim intPI As Integer = CInt(numProgressivoInvio.Value)

        CheckControl(numProgressivoInvio, intPI >= 1 AndAlso intPI <= 99999)

    End Sub

    Private Function GetProgressivoInvio() As String
        Dim intPI As Integer = CInt(numProgressivoInvio.Value)
        Return FEBuilder.RPadNumber(intPI, 5)
    End Function

    Private Sub SetProgressivoInvio(ByVal value As String)
        ' CInt throws on non-numeric text, and NumericUpDown.Value throws outside its
        ' Minimum/Maximum.
        Dim intPI As Integer = CInt(value)
        numProgressivoInvio.Value = intPI
    End Sub

    Private Sub chkTrasmitterIsEmitter_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTrasmitterIsEmitter.CheckedChanged
        AnagraficaControl1.ShowRF = False
        If chkTrasmitterIsEmitter.Checked Then
            ' If nothing was ever cached, the fields receive Nothing.
            AnagraficaControl1.DatiSede = _emitterSede
            AnagraficaControl1.DatiAna = _emitterAna
        End If
        CheckControls()
    End Sub
End Class
