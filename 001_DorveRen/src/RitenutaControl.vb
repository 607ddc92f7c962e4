''' <summary>
''' Edits withholding data as a DatiRitenuta. Each read of Dati builds a new object from two combo
''' boxes and two text boxes, and a set copies the fields back or, for Nothing, clears every
''' control. The constructor fills the combo boxes with their codes before AddHandlers runs.
''' </summary>
Public Class RitenutaControl
    Inherits CheckedControl

    Public Sub New()

        ' Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
        SetControls()
        AddHandlers()
    End Sub

    Public Property Dati() As DatiRitenuta
        Get
            Dim Ritenuta As New DatiRitenuta
            ' CStr of an empty selection yields Nothing, so an unselected code comes back as
            ' Nothing.
            Ritenuta.TipoRitenuta = CStr(cmbTipoRitenuta.SelectedItem)
            Ritenuta.ImportoRitenuta = txtImportoRitenuta.Text
            Ritenuta.AliquotaRitenuta = txtRitenutaAliquota.Text
            Ritenuta.CausalePagamento = CStr(cmbCausalePagamento.SelectedItem)
            Return Ritenuta
        End Get
        Set(ByVal value As DatiRitenuta)
            If Not (value Is Nothing) Then
                cmbTipoRitenuta.SelectedItem = value.TipoRitenuta
                txtImportoRitenuta.Text = value.ImportoRitenuta
                txtRitenutaAliquota.Text = value.AliquotaRitenuta
                cmbCausalePagamento.SelectedItem = value.CausalePagamento
            Else
                cmbTipoRitenuta.SelectedIndex = -1
                txtImportoRitenuta.Text = ""
                txtRitenutaAliquota.Text = ""
                cmbCausalePagamento.SelectedIndex = -1
            End If
        End Set
    End Property

    ''' <summary>
    ''' The codes that the FatturaPA format allows for TipoRitenuta and CausalePagamento.
    ''' </summary>
    Private Sub SetControls()
        ' Items are appended, so a second call would list every code twice; only the constructor
        ' calls this.
        cmbTipoRitenuta.Items.AddRange(New Object() {"RT01", "RT02"})
        cmbCausalePagamento.Items.AddRange(New Object() {"A", "B", "C", "D", "E", "G", "H", "I", "L", "L1", "M", "M1", "N",
                                                         "O", "O1", "P", "Q", "R", "S", "T", "U", "V", "V1", "W", "X", "Y", "Z"})
    End Sub

    Private Sub ReadControls()

    End Sub

End Class
