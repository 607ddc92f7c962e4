''' <summary>
''' List of bullets which can be used for the list formatting.
''' </summary>
Public Enum BulletCodes
    ''' <summary>
    ''' Numbers: 1, 2, 3, etc... (most common)
    ''' </summary>
    Numerical

    ''' <summary>
    ''' Standard unnumbered list. 
    ''' </summary>
    Standard
End Enum
