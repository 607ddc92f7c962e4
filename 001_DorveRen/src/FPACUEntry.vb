''' <summary>
''' Equality and ordering depend only on CodCli, compared without regard to case. CodUnivoco,
''' Description and Split take no part.
''' </summary>
Public Class FPACUEntry
    Implements IComparable(Of FPACUEntry)

    Public CodCli As String
    Public CodUnivoco As String
    Public Description As String
    Public Split As Boolean

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If TypeOf obj Is FPACUEntry Then
            Return Equals(Me, CType(obj, FPACUEntry))
        Else
            Return MyBase.Equals(obj)
        End If
    End Function

    ''' <summary>
    ''' Two Nothing values are equal, and Nothing against an entry is not. Otherwise only CodCli
    ''' decides, so "abc01" equals "ABC01".
    ''' </summary>
    Public Shared Overloads Function Equals(ByVal a As FPACUEntry, ByVal b As FPACUEntry) As Boolean
        If a Is Nothing AndAlso b Is Nothing Then
            Return True
        ElseIf Not a Is Nothing AndAlso b Is Nothing Then
            Return False
        ElseIf a Is Nothing AndAlso Not b Is Nothing Then
            Return False
        Else
            Return String.Compare(a.CodCli, b.CodCli, True) = 0
        End If
    End Function

    ''' <summary>
    ''' Uses the same case-insensitive comparison as Equals, so entries that are equal sort
    ''' together. other.CodCli is read directly, so other must not be Nothing.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal other As FPACUEntry) As Integer Implements IComparable(Of FPACUEntry).CompareTo
        Return String.Compare(Me.CodCli, other.CodCli, True)
    End Function
End Class
