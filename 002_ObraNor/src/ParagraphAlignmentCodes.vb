''' <summary>
''' Four alignments valued in order: Left zero through Justify three.
''' </summary>
Public Enum ParagraphAlignmentCodes
    Left
    Right
    Center
    Justify
End Enum
