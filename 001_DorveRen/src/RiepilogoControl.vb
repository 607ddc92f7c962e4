''' <summary>
''' Shows a summary in which the amount to pay is the total plus a rounding parsed from its text
''' box. Dati carries the rounding and ImportoTotale carries the total. Both setters push their
''' values into the boxes through SetControls, and each edit of the rounding box recomputes the
''' amount to pay.
''' </summary>
Public Class RiepilogoControl
    Inherits CheckedControl

    Private _value As Double
    Private _importoTotale As Double
    Public Sub New()

        ' Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
        AddHandlers()
    End Sub

    Public Property Dati() As Double
        Get
            ' Re-parsing the rounding box first makes a read return what the user typed, not the
            ' last value set.
            CheckControls()
            Return _value
        End Get
        Set(ByVal value As Double)
            _value = value
            SetControls()
            CheckControls()
        End Set
    End Property

    Public Property ImportoTotale() As Double
        Get
            Return _importoTotale
        End Get
        Set(ByVal value As Double)
            If _importoTotale <> value Then
                _importoTotale = value
                SetControls()
            End If
        End Set
    End Property

    Private Sub SetControls()
        txtTotalAmount.Text = FEBuilder.CurrencyToString(_importoTotale)
        txtRounding.Text = FEBuilder.CurrencyToString(_value)
        SetDerivedControls()
    End Sub

    Private Sub SetDerivedControls()
        Dim _rounding As Double
        Dim _final As Double

        _rounding = FEBuilder.StringToCurrency(txtRounding.Text.Trim)
        ' The rounding comes from the text rather than from _value, so a total of 100 with -0.02
        ' typed as rounding shows 99.98 to pay.
        _final = _importoTotale + _rounding
        txtAmountToPay.Text = FEBuilder.CurrencyToString(_final)
    End Sub

    Protected Overrides Sub CheckControls()
        MyBase.CheckControls()
        _value = FEBuilder.StringToCurrency(txtRounding.Text.Trim)
    End Sub

    Private Sub txtRounding_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRounding.TextChanged
        SetDerivedControls()
    End Sub
End Class
