''' <summary>
''' Three choices valued in order: None zero, DragIcon one, Custom two.
''' </summary>
Public Enum DragCursorType
    None
    DragIcon
    Custom
End Enum
