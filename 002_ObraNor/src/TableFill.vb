''' <summary>
''' Assembly-only enum of four values, Empty zero through CustomField three.
''' </summary>
Friend Enum TableFill
    Empty
    StaticA
    Field
    CustomField
End Enum
