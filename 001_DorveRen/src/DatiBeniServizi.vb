''' <summary>
''' Groups one DettaglioLinee line and one DatiRiepilogo summary, with no logic.
''' </summary>
Public Class DatiBeniServizi

    Public DettaglioLinee As DettaglioLinee
    Public DatiRiepilogo As DatiRiepilogo

End Class
