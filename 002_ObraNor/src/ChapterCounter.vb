''' <summary>Give funcionality for count chapters and subchapters</summary>
Public Class ChapterCounter
    ''' <summary>
    ''' One counter per nesting depth, outermost first, and the last element is the current chapter.
    ''' E.g. {2, 1, 3} is chapter 2.1.3.
    ''' </summary>
    Private mChapterLevelStack() As Integer

    Public Sub New()

    End Sub

    ''' <summary>Move to a new chapter, subchapter or outside of current subchapter. A
    ''' count of subchapters is mantained in order to add the subchapter number to
    ''' the chapter.</summary>
    Public Sub Move(ByVal level As HierarchicalTreeCodes)
        Dim lc As Integer

        If mChapterLevelStack Is Nothing Then
            ' The first call starts at one level with count 0, so an initial SameLevel produces
            ' chapter 1.
            ReDim mChapterLevelStack(0)
        End If
        lc = mChapterLevelStack.Length
        Select Case level
            Case HierarchicalTreeCodes.SameLevel
                ' Needs at least one level. After OuterLevel from one level, or after ResetLevel,
                ' the array is empty and this index is out of range.
                mChapterLevelStack(lc - 1) += 1
            Case HierarchicalTreeCodes.OuterLevel
                If lc >= 1 Then
                    ' Drops the innermost counter and keeps the outer ones. From one level this
                    ' leaves an empty array.
                    ReDim Preserve mChapterLevelStack(lc - 2)
                    lc -= 1
                End If
            Case HierarchicalTreeCodes.InnerLevel
                ReDim Preserve mChapterLevelStack(lc)
                lc += 1
                ' A new inner level starts counting at 1.
                mChapterLevelStack(lc - 1) = 1
            Case HierarchicalTreeCodes.ResetLevel
                ' Leaves an empty array rather than Nothing, so the next Move does not restore the
                ' initial level. InnerLevel then starts at {1}.
                ReDim mChapterLevelStack(-1)
        End Select
    End Sub

    ''' <summary>Get current chapter index</summary>
    Public ReadOnly Property Index() As Integer
        Get
            ' If Move has never been called, the getter falls through and returns 0.
            If mChapterLevelStack Is Nothing = False Then
                Return mChapterLevelStack(mChapterLevelStack.Length - 1)
            End If
        End Get
    End Property

    ''' <summary>Deepth level of subchapters</summary>
    Public ReadOnly Property Level() As Integer
        Get
            If mChapterLevelStack Is Nothing = False Then
                Return mChapterLevelStack.Length
            End If
        End Get
    End Property

    ''' <summary>Get a string with the full numbering for current chapter</summary>
    Public ReadOnly Property Numbering() As String
        Get
            Return GetNumbering()
        End Get
    End Property

    Private Function GetNumbering() As String
        Dim res As String = ""
        Dim lc As Integer

        res = ""
        If mChapterLevelStack Is Nothing = False Then
            lc = mChapterLevelStack.Length
            For i As Integer = 0 To lc - 1
                If res.Length > 0 Then
                    res &= "."
                End If
                ' E.g. {2, 1, 3} gives "2.1.3", and an empty stack gives "".
                res &= mChapterLevelStack(i).ToString()
            Next
        End If
        Return res
    End Function

End Class
