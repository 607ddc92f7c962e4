' Converts between hundredths of an inch and millimetres, and maps a document size to a paper size
' from the default printer's list. If no entry matches, it builds a custom PaperSize with that
' size and a translated name.
Imports System.Drawing.Printing

Public Class PageSetupUtilities
    Inherits Object

#Region " Types "

    ''' <summary>
    ''' 100 hundredths of an inch give 25.4 mm, and ToInch100s(25.4) gives 100 back.
    ''' </summary>
    Public Shared Function ToMM(ByVal v As Double) As Single
        Return (CType(((v / CType(100, Double)) * 25.4), Single))
    End Function

    Public Shared Function ToInch100s(ByVal v As Double) As Single
        Return (CType(((v * CType(100, Double)) / 25.4), Single))
    End Function

#End Region

    Public Shared Function GetPaperSize _
        (ByVal documentSize As System.Drawing.Size, _
        ByVal isLandscape As Boolean) As PaperSize
        Dim sizeF As New SizeF _
            (CType(documentSize.Width, Single), CType(documentSize.Height, Single))
        Return GetPaperSize(sizeF, isLandscape)
    End Function

    Public Shared Function GetPaperSize _
        (ByVal documentSize As System.Drawing.SizeF, _
        ByVal isLandscape As Boolean) As PaperSize
        Dim pd As System.Drawing.Printing.PrintDocument
        Dim ps As PaperSize = Nothing
        Dim found As Boolean
        Dim epsilon As Double

        pd = New System.Drawing.Printing.PrintDocument
        epsilon = 0.01 ' Setting a tolerance value.

        ' Orientation must be considered in paper size.
        If isLandscape Then
            ' Landscape swaps width and height so they can be compared with portrait paper
            ' entries; conversion to Integer rounds away any fractional part.
            documentSize = New Size(CType(documentSize.Height, Integer), CType(documentSize.Width, Integer))
        End If

        ' Does a matching Paper size exists?
        For Each ps In pd.PrinterSettings.PaperSizes
            ' PaperSize dimensions are whole hundredths of an inch, so with this tolerance a match
            ' needs documentSize in the same units and equal to the whole value.
            If System.Math.Abs(ps.Height - documentSize.Height) <= epsilon AndAlso _
                System.Math.Abs(ps.Width - documentSize.Width) <= epsilon Then
                found = True
                Exit For
            End If
        Next
        pd.Dispose()

        ' The Size in paperSizes will be preferred to the original size.
        If Not found Then _
            ps = New PaperSize(TR.f("Personalizzata"), CType(documentSize.Width, Integer), CType(documentSize.Height, Integer))

        Return ps
    End Function

End Class
