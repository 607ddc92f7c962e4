' A checked list box whose items are always rebuilt from a private string array: callers supply
' the full list through Strings and the checked subset through CheckedStrings. Both properties
' copy arrays in and out. Every rebuild clears Items and re-adds each string in array order with
' its checked flag.
Option Explicit On
Option Strict On

Public Class RalnoTor
   Inherits CheckedListBox

#Region "Data"

   'Make sure arbitrary sorting does not mess us up
   'Does not recognize drag and drop ?
   Private _strings As String()

#End Region

#Region "Constructor"

   Public Sub New()
      MyBase.New()
      InitializeComponent()
      _strings = New String() {}
      ' CheckOnClick makes a single click toggle an item's check.
      Me.CheckOnClick = True
   End Sub

#End Region

#Region "Public Interface"

   ''' <summary>
   ''' Returns a copy, so callers cannot alter the internal list. Setting it keeps checked every new
   ''' string that was checked before: with b checked, a new list of a and b leaves b checked.
   ''' </summary>
   Public Property Strings() As String()
      Get
         Dim list(_strings.Length - 1) As String
         _strings.CopyTo(list, 0)
         Return list
      End Get

      Set(ByVal list As String())
         If (list IsNot Nothing) Then
            ReDim _strings(list.Length - 1)
            list.CopyTo(_strings, 0)
         Else
            _strings = New String() {}
         End If
         SetCheckedStrings(GetCheckedStrings())
      End Set
   End Property

   Public Property CheckedStrings() As String()
      Get
         Return GetCheckedStrings()
      End Get

      Set(ByVal list As String())
         If (list Is Nothing) Then list = New String() {}
         ' The test is order-sensitive and the current checked strings come back in display order,
         ' so passing b, a while a, b are checked still rebuilds, with the same outcome.
         If (Not ItemsAreEqual(GetCheckedStrings(), list)) Then
            SetCheckedStrings(list)
         End If
      End Set
   End Property

#End Region

#Region "Private Interface"

   Private Function ItemsAreEqual(ByVal list As String()) As Boolean
      Return ItemsAreEqual(_strings, list)
   End Function


   ''' <summary>
   ''' Treats Nothing and empty as equal; otherwise lengths must match and each pair must be equal
   ''' under String.Compare, which is culture-aware and case-sensitive.
   ''' </summary>
   Private Shared Function ItemsAreEqual(ByVal listA As String(), ByVal listB As String()) As Boolean

      If ((listA Is Nothing) OrElse (listA.Length = 0)) Then
         If ((listB IsNot Nothing) AndAlso (listB.Length <> 0)) Then Return False
      ElseIf (listA.Length <> listB.Length) Then
         Return False
      Else
         For n As Integer = 0 To listB.Length - 1
            If (String.Compare(listA(n), listB(n)) <> 0) Then Return False
         Next n
      End If
      Return True
   End Function

   Private Function GetCheckedStrings() As String()

      Dim checked(CheckedItems.Count - 1) As String
      CheckedItems.CopyTo(checked, 0)
      Return checked

   End Function

   ''' <summary>
   ''' If a string appears more than once in _strings and is in list, every occurrence is checked.
   ''' </summary>
   Private Sub SetCheckedStrings(ByVal list As String())
      Me.SuspendLayout()
      Me.Items.Clear()
      For Each S As String In _strings
         Dim isChecked As Boolean = False
         For Each X As String In list
            If (String.Compare(S, X) = 0) Then
               isChecked = True
               Exit For
            End If
         Next
         Items.Add(S, isChecked)
      Next
      Me.ResumeLayout()
   End Sub

#End Region

End Class
