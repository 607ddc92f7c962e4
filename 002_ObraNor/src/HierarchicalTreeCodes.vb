''' <summary>
''' Codes sent to a CHTreeNode when creating a child node. It defines how
''' the hierachical level will be used.
''' </summary>
Public Enum HierarchicalTreeCodes
    ''' <summary>
    ''' The created node will be at the same level
    ''' </summary>
    SameLevel

    ''' <summary>
    ''' The created node will be child of the calling node
    ''' </summary>
    InnerLevel

    ''' <summary>
    ''' The created node will be at the parent level
    ''' </summary>
    OuterLevel

    ''' <summary>
    ''' The calling node will reset to 1 and the next nodes will follow
    ''' </summary>
    ResetLevel
End Enum
