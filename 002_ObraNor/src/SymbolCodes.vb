''' <summary>
''' List of symbols which can be used with the Symbol font family
''' </summary>
Public Enum SymbolCodes
    ''' <summary>
    ''' Values follow declaration order from 0. New symbols go at the end to keep existing
    ''' numbers.
    ''' </summary>
    BorderHorizontal
    BorderVertical
    BorderTopLeft
    BorderTopRight
    BorderBottomLeft
    BorderBottomRight
    Degrees
    Diameter
    Exponent2
    Exponent3
    Infinity
    NaN
    Sigma
End Enum
