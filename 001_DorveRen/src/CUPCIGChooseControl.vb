''' <summary>
''' Edits a document-data record through text boxes and a date picker, and converts between those
''' controls and a DatiDocumentoItem through the Dati property. Reading and writing Dati both
''' revalidate, so the highlight on the document-id box matches the values just read or set. Once
''' AddHandlers runs in the constructor, the base class also revalidates whenever a child loses
''' focus.
''' </summary>
Public Class CUPCIGChooseControl
    Inherits CheckedControl

#Region "Construction logic"

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' AddHandlers must come after InitializeComponent, because it hooks only the children
        ' already present in Controls.
        AddHandlers()
    End Sub

#End Region

#Region "Dati documento"

    Public Property Dati() As DatiDocumentoItem
        Get
            ' Revalidating here refreshes the alert colour on every read, but the item is still
            ' returned when a field is flagged.
            CheckControls()

            Dim item As New DatiDocumentoItem()
            item.CodiceCommessaConvenzione = txtCodCommConv.Text.Trim
            item.Data = FEBuilder.DateToString(DateTimePicker1.Value)
            item.IdDocumento = txtIdDocumento.Text.Trim
            ' NumItem and RiferimentoNumeroLinea are set to blank text, because this control has
            ' no inputs for them.
            item.NumItem = ""
            item.RiferimentoNumeroLinea = ""
            item.CodiceCUP = txtCUP.Text.Trim
            item.CodiceCIG = txtCIG.Text.Trim
            Return item
        End Get
        Set(ByVal value As DatiDocumentoItem)
            If value IsNot Nothing Then
                txtCUP.Text = value.CodiceCUP
                txtCIG.Text = value.CodiceCIG
                txtIdDocumento.Text = value.IdDocumento
                ' SetDate shows today if the stored text does not parse.
                SetDate(DateTimePicker1, value.Data)
                txtCodCommConv.Text = value.CodiceCommessaConvenzione
            Else
                txtCUP.Text = ""
                txtCIG.Text = ""
                txtIdDocumento.Text = ""
                DateTimePicker1.Value = DateTime.Today
                txtCodCommConv.Text = ""
            End If
            CheckControls()
        End Set
    End Property

#End Region

#Region "Check controls"
    Protected Overrides Sub CheckControls()
        MyBase.CheckControls()

        'Se è presente almeno un codice, l'Id documento è obbligatorio
        Dim needsIdDocumento As Boolean = HasContent(txtCIG) OrElse HasContent(txtCUP) OrElse HasContent(txtCodCommConv)

        ' The field is flagged only when some code is filled and the id is blank. For example,
        ' with CIG filled and the id empty, needs=True and has=False, so the test is False and the
        ' alert colour is applied.
        CheckControl(txtIdDocumento, Not (needsIdDocumento AndAlso Not HasContent(txtIdDocumento)))
    End Sub

#End Region

#Region "Setup / read controls"
    Private Sub SetControls()

    End Sub

    Private Sub ReadControls()

    End Sub
#End Region

End Class
