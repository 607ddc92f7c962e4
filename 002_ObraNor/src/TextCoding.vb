''' <summary>
''' This enum defines the type of text encoding.
''' </summary>
Public Enum TextCoding
    ''' <summary>
    ''' Standard text using libraries.
    ''' </summary>
    Standard

    ''' <summary>
    ''' HTML specific text.
    ''' </summary>
    HTML

    SimpleMath
End Enum
