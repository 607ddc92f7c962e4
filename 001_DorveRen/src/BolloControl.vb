''' <summary>
''' User control that exposes txtNumBollo and txtImportoBollo as a DatiBollo. The Dati getter builds
''' a new DatiBollo from the two boxes' text, and the setter copies its two fields into them,
''' clearing both when given Nothing. The constructor runs AddHandlers after InitializeComponent.
''' </summary>
Public Class BolloControl
    Inherits CheckedControl

    Public Sub New()

        ' Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
        AddHandlers()
    End Sub

    Public Property Dati() As DatiBollo
        Get
            Dim result As New DatiBollo
            result.NumeroBollo = txtNumBollo.Text
            result.ImportoBollo = txtImportoBollo.Text
            Return result
        End Get
        Set(ByVal value As DatiBollo)
            If value IsNot Nothing Then
                txtNumBollo.Text = value.NumeroBollo
                txtImportoBollo.Text = value.ImportoBollo
            Else
                txtNumBollo.Text = ""
                txtImportoBollo.Text = ""
            End If
        End Set
    End Property

    Private Sub SetControls()
    End Sub
    Private Sub ReadControls()
    End Sub

End Class
