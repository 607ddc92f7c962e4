''' <summary>
''' Three actions valued by order: Show zero, Print one, PrintSilent two.
''' </summary>
Public Enum ActionCodes
    Show = 0
    [Print]
    PrintSilent
End Enum
