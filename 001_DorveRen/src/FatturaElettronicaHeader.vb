''' <summary>
''' Invoice header: transmission data, supplier, fiscal representative, customer and issuing-party
''' code.
''' </summary>
Public Class FatturaElettronicaHeader

    Public DatiTrasmissione As DatiTrasmissione, CedentePrestatore As CedentePrestatore, RappresentanteFiscale As RappresentanteFiscale
    Public CessionarioCommittente As CessionarioCommittente, SoggettoEmittente As String

End Class
