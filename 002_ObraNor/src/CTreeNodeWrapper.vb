' Wraps a TreeNode and records its ImageIndex and SelectedImageIndex when built, then swaps the
' node's normal image between those recorded values to mark it as highlighted. The constructor
' already applies the highlighted image, so creating a wrapper changes the node at once. Instance
' Deselect and Reset put back both recorded indices, while shared Reselect and Deselect put back
' only ImageIndex.
Imports System.Windows.Forms

Public Class CTreeNodeWrapper
    Private _node As TreeNode
    Public Property Node() As TreeNode
        Get
            Return _node
        End Get
        Set(ByVal value As TreeNode)
            _node = value
        End Set
    End Property
    ''' <summary>
    ''' Stays -1 when the wrapper is built from Nothing.
    ''' </summary>
    Private _imageIndex As Integer = -1
    Public Property ImageIndex() As Integer
        Get
            Return _imageIndex
        End Get
        Set(ByVal value As Integer)
            _imageIndex = value
        End Set
    End Property
    Private _selectedImageIndex As Integer = -1
    Public Property SelectedImageIndex() As Integer
        Get
            Return _selectedImageIndex
        End Get
        Set(ByVal value As Integer)
            _selectedImageIndex = value
        End Set
    End Property
    Public Sub SelectA()
        _node.ImageIndex = _selectedImageIndex
    End Sub
    Public Sub Deselect()
        _node.ImageIndex = _imageIndex
        _node.SelectedImageIndex = _selectedImageIndex
    End Sub
    Public Sub New(ByVal node As TreeNode)
        _node = node

        If node IsNot Nothing Then
            _imageIndex = node.ImageIndex
            _selectedImageIndex = node.SelectedImageIndex
            ' For example, ImageIndex 2 and SelectedImageIndex 5 make the node show image 5; at -1
            ' the tree's SelectedImageIndex is used instead, but only if the node is already in a
            ' tree.
            If _imageIndex <> -1 Then
                node.ImageIndex = _selectedImageIndex
            Else
                If node.TreeView IsNot Nothing Then
                    node.ImageIndex = node.TreeView.SelectedImageIndex
                End If
            End If
        End If
    End Sub
#Region " Shared Functions "

    Public Shared Sub SelectA(ByVal tnw As CTreeNodeWrapper)
        tnw.Node.ImageIndex = tnw.SelectedImageIndex
    End Sub
    Public Shared Sub Reselect(ByVal tnw As CTreeNodeWrapper)
        tnw.Node.ImageIndex = tnw.ImageIndex
    End Sub
    Public Shared Sub Deselect(ByVal tnw As CTreeNodeWrapper)
        tnw.Node.ImageIndex = tnw.ImageIndex
    End Sub

#End Region


    Public Sub Reset()
        _node.ImageIndex = _imageIndex
        _node.SelectedImageIndex = _selectedImageIndex
    End Sub
End Class
