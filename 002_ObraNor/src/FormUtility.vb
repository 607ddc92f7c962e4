Option Explicit On
Option Strict On

Public Class FormUtility

#Region "Literals"

   Private Const DATA_DELIMITER As String = "|"

#End Region

#Region "Public Interface"

   'NOTE It is the user's responsibility to make sure the form's visible property is set correctly!
   'actually, we use a trick here: when used in Form_Load, visible = FALSE !
   ''' <summary>
   ''' Set the position and state of a form based on a string that should be the result
   ''' of the GetDesktopBounds function defined below.
   ''' </summary>
   ''' <param name="form"> Form to set the desktop bounds. </param>
   ''' <param name="formattedDesktopBounds"> Character delimited string. </param>
   ''' <remarks> It is the user's responsibility to make sure the form's visible property is set correctly! </remarks>
   Public Shared Sub SetDesktopBounds(ByVal form As Form, ByVal formattedDesktopBounds As String)

      ' Expected format is screenWidth|screenHeight|state|x|y|width|height, as built by
      ' GetDesktopBounds. A parse error, such as too few fields or a non-numeric field, is caught
      ' and leaves the form unchanged.
      Try
         Dim r As Rectangle
         Dim isValid As Boolean
         Dim primaryBounds As Rectangle
         Dim windowState As FormWindowState

         If (Len(formattedDesktopBounds) > 0) Then

            Dim s As String() = Split(formattedDesktopBounds, DATA_DELIMITER)

            windowState = CType(CInt(s(2)), FormWindowState)
            Select Case windowState
               Case FormWindowState.Normal
                  primaryBounds = Screen.PrimaryScreen.Bounds
                  ' Normal bounds are reused only when the primary screen size matches the saved
                  ' one; otherwise the form is centred.
                  If (CInt(s(0)) = primaryBounds.Width) AndAlso (CInt(s(1)) = primaryBounds.Height) Then
                     r = New Rectangle(CInt(s(3)), CInt(s(4)), CInt(s(5)), CInt(s(6)))
                     isValid = True
                  End If
               ' For maximized and minimized only the state is restored; the saved rectangle is
               ' not applied.
               Case FormWindowState.Maximized, FormWindowState.Minimized
                  isValid = True
            End Select

         End If

         If (Not isValid) Then
            ' With missing or unusable data, an MDI child is left untouched.
            If TypeOf form Is Form AndAlso form.IsMdiChild Then
               'I cannot get this to work, unfortunately.
               Exit Sub
            End If
            windowState = FormWindowState.Normal
            primaryBounds = Screen.PrimaryScreen.WorkingArea
            r = form.DesktopBounds
            ' Centres within the working area's size but ignores its offset; e.g. a width of 1920
            ' and a form width of 800 give X = 560.
            r.X = CInt(0.5 * (primaryBounds.Width - r.Width))
            r.Y = CInt(0.5 * (primaryBounds.Height - r.Height))
         End If

         form.WindowState = windowState
         ' The rectangle is applied only in Normal state. Forms without a sizable border get just
         ' the location and keep their own size.
         If windowState = FormWindowState.Normal Then
            If form.IsMdiContainer Then
               form.DesktopBounds = r
            ElseIf form.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable _
            Or form.FormBorderStyle = Windows.Forms.FormBorderStyle.SizableToolWindow Then
               form.DesktopBounds = r
            Else
               form.Location = r.Location
            End If
         End If

      Catch e As Exception
      End Try

   End Sub

   ''' <summary>
   ''' Build and return a formated string that can also be used by the SetDesktopBounds
   ''' function to restore the window's position and state.
   ''' </summary>
   ''' <param name="form"> Form from which to get the desktop bound properties. </param>
   ''' <returns> A character delimited string. </returns>
   Public Shared Function GetDesktopBounds(ByRef form As Form) As String
      Return GetDesktopBounds(form, form.WindowState)
   End Function

   ''' <summary>
   ''' This is used in situations in which we do not want to return the actual state,
   ''' maximized or minimized, which may be needed.
   ''' </summary>
   ''' <param name="form"> Form from which to get the desktop bound properties. </param>
   ''' <param name="forcedWindowState"> State, such as maximized or minimized. </param>
   ''' <returns> A character delimited string. </returns>
   Public Shared Function GetDesktopBounds(ByRef form As Form, ByVal forcedWindowState As FormWindowState) As String

      Dim primaryBounds As Rectangle
      Dim r As Rectangle

      'MDIchildren seem to always be maximized when being closed,
      'so I have put a guard in the parent to check for this and if so,
      'I will make sure that the type of state of the children is 
      'maximized for restoration. (The bounds should be correctly reported)
      If (forcedWindowState = FormWindowState.Normal) Then
         ' Screen size is recorded only for Normal; other states store 0|0, which SetDesktopBounds
         ' does not read for them. A Normal example: "1920|1080|0|100|50|800|600".
         primaryBounds = Screen.PrimaryScreen.Bounds
      End If

      r = form.DesktopBounds

      Dim s(6) As String

      s(0) = primaryBounds.Width.ToString
      s(1) = primaryBounds.Height.ToString
      s(2) = CInt(forcedWindowState).ToString
      s(3) = r.X.ToString
      s(4) = r.Y.ToString
      s(5) = r.Width.ToString
      s(6) = r.Height.ToString

      Return Join(s, DATA_DELIMITER)

   End Function

   Public Shared Sub Center(ByVal form As Form)
      Center(form, Screen.PrimaryScreen.WorkingArea)
   End Sub

   ''' <summary>
   ''' Places the form's centre at the middle of bounds, including its offset; e.g. bounds
   ''' 0,0,1920,1080 and an 800×600 form give location 560,240. Exceptions are ignored.
   ''' </summary>
   Public Shared Sub Center(ByVal form As Form, ByVal bounds As Rectangle)

      Try
         Dim centerPoint As Point

         centerPoint.X = CInt(bounds.X + 0.5 * bounds.Width)
         centerPoint.Y = CInt(bounds.Y + 0.5 * bounds.Height)

         Dim r As Rectangle
         r = form.DesktopBounds
         r.X = CInt(centerPoint.X - 0.5 * r.Width)
         r.Y = CInt(centerPoint.Y - 0.5 * r.Height)
         form.Location = r.Location
      Catch e As Exception
      End Try

   End Sub

#End Region

End Class
