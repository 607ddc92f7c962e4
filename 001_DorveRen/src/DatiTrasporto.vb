Public Class DatiTrasporto

    Public DatiAnagraficiVettore As DatiAnagraficiVettore

    ''' <summary>
    ''' NumeroColli, PesoLordo, PesoNetto and the dates are strings. Nothing here parses them.
    ''' </summary>
    Public CausaleTrasporto As String, NumeroColli As String, Descrizione As String, UnitaMisuraPeso As String, PesoLordo As String, PesoNetto As String
    Public DataOraRitiro As String, DataInizioTrasporto As String, TipoResa As String

    Public DataOraConsegna As String

End Class
