''' <summary>
''' Root invoice object with one header part and one body part, and no logic.
''' </summary>
Public Class FatturaElettronica

    Public FatturaElettronicaHeader As FatturaElettronicaHeader, FatturaElettronicaBody As FatturaElettronicaBody

End Class
