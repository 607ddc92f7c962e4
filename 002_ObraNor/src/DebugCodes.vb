''' <summary>
''' Two modes valued by declaration order: Standard zero, Debug one.
''' </summary>
Public Enum DebugCodes
    Standard
    Debug
End Enum
