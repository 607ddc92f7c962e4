''' <summary>
''' Commander for the BaseWindow.  Implementation of some standard actions shown
''' in the preferences, edit menus (that can have sublevel), help menu, toolbar and
''' the system dock.
''' </summary>
Public Enum CommandCodes
    ''' <summary>
    ''' Codes count from 0 in this order. Inserting a member shifts Quit and every later code
    ''' that commanders compare against.
    ''' </summary>
    Preferences
    PageSetup
    PrintPreview
    Print

    Quit

    CheckUpdates
    About
    UserGuide

    Copy
    Cut
    Paste
    Delete
    SelectAll
    UnselectAll

    Undo
    Redo
End Enum
