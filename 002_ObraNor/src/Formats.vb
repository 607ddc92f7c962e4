' Formats a Date as fixed-width text by appending each component and padding month, day, hour,
' minute and second with a leading zero when below 10. GetDateStr separates the parts as
' year/month/day hour:minute:second. GetCompactDateStr uses no separators, so a four-digit year
' gives 14 digits whose text order matches chronological order.
Option Explicit On
Option Strict On

Public Class Formats

#Region "DateTime"

   ''' <summary>
   ''' Hour is the 0 to 23 value of Date, so 3 in the afternoon prints as 15; the year is never
   ''' padded.
   ''' </summary>
   Public Shared Function GetDateStr(ByVal d As Date) As String

      Dim s As String

      s = d.Year.ToString & "/"
      If (d.Month < 10) Then
         s &= "0" & d.Month.ToString & "/"
      Else
         s &= d.Month.ToString & "/"
      End If

      If (d.Day < 10) Then
         s &= "0" & d.Day.ToString & " "
      Else
         s &= d.Day.ToString & " "
      End If

      If (d.Hour < 10) Then
         s &= "0" & d.Hour.ToString & ":"
      Else
         s &= d.Hour.ToString & ":"
      End If

      If (d.Minute < 10) Then
         s &= "0" & d.Minute.ToString & ":"
      Else
         s &= d.Minute.ToString & ":"
      End If

      If (d.Second < 10) Then
         s &= "0" & d.Second.ToString
      Else
         s &= d.Second.ToString
      End If

      Return s

   End Function

   ''' <summary>
   ''' For example, 9 hours, 5 minutes and 4 seconds end the string with 090504.
   ''' </summary>
   Public Shared Function GetCompactDateStr(ByVal d As Date) As String

      Dim s As String

      s = d.Year.ToString
      If (d.Month < 10) Then
         s &= "0" & d.Month.ToString
      Else
         s &= d.Month.ToString
      End If

      If (d.Day < 10) Then
         s &= "0" & d.Day.ToString
      Else
         s &= d.Day.ToString
      End If

      If (d.Hour < 10) Then
         s &= "0" & d.Hour.ToString
      Else
         s &= d.Hour.ToString
      End If

      If (d.Minute < 10) Then
         s &= "0" & d.Minute.ToString
      Else
         s &= d.Minute.ToString
      End If

      If (d.Second < 10) Then
         s &= "0" & d.Second.ToString
      Else
         s &= d.Second.ToString
      End If

      Return s

   End Function

#End Region

End Class
