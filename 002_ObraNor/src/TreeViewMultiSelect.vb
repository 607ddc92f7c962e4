''' <summary>
''' List of possible multi-select rules.
''' </summary>
Public Enum TreeViewMultiSelect
    ''' <summary>Windows Explorer standard.</summary>
    Classic

    ''' <summary>No multi selection.</summary>
    NoMulti

    ''' <summary>No rule, the multi selection is complety free.</summary>
    Multi

    ''' <summary>The selected item must be in the same branch and at the same level.</summary>
    MultiSameBranchAndLevel

    ''' <summary>The selected item must be in the same branch.</summary>
    MultiSameBranch

    ''' <summary>The selected item must be at the same level.</summary>
    MultiSameLevel

    ''' <summary>Prevent using a child if the parent is selected.</summary>
    MultiPathToParent

    ''' <summary>Wait that all items in a path to the parent is selected to propose the parent item.</summary>
    MultiPathToParents

    ''' <summary>Only allow selecting a single item in a path at the same time.</summary>
    SinglePathToParent

    ''' <summary>Select all items in the hierarchy to the parent item.</summary>
    SinglePathToParents
End Enum
