''' <summary>
''' Holds a current and a proposed value for handlers that may cancel through the inherited Cancel
''' flag; only the two-argument constructor sets them, otherwise both stay Nothing.
''' </summary>
Public Class CCancelEventArgs
    Inherits System.ComponentModel.CancelEventArgs

    Public Sub New()
        MyBase.New()

    End Sub
    Public Sub New(ByVal current As Object, ByVal proposed As Object)
        MyBase.New()
        _current = current
        _proposed = proposed
    End Sub
    Private _current As Object
    Public ReadOnly Property Current() As Object
        Get
            Return Me._current
        End Get
    End Property
    Private _proposed As Object
    Public ReadOnly Property Proposed() As Object
        Get
            Return Me._proposed
        End Get
    End Property
End Class
