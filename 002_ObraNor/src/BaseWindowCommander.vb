''' <summary>
''' BaseWindowCommander is the BaseWindow controller/commander.
''' This commander implements a basic set of commands to handle a BaseWindow window.
''' </summary>
Public Class BaseWindowCommander
    ''' <summary>
    ''' Nothing when a null window was passed in or after Quit has closed it, so every use
    ''' checks it first.
    ''' </summary>
    Private _window As BaseWindow

    ''' <summary>
    ''' Create the commander associated to the given BaseWindow.
    ''' </summary>
    Public Sub New(ByVal window As BaseWindow)
        _window = window
    End Sub

    ''' <summary>
    ''' Return the associated BaseWindow.
    ''' </summary>
    Public ReadOnly Property Window() As BaseWindow
        Get
            Return _window
        End Get
    End Property

    ''' <summary>
    ''' Refresh the commands and the menus.
    ''' </summary>
    Public Overridable Sub RefreshCommands()
        ' After Quit the reference is cleared, so a late refresh does nothing instead of
        ' touching a closed window.
        If (_window IsNot Nothing) Then
            _window.RefreshCommands()
        End If
    End Sub

    ''' <summary>
    ''' Refresh the menus and the commands shown to the user.
    ''' </summary>
    Public Overridable Sub RefreshMenus()
        If (_window IsNot Nothing) Then
            _window.RefreshMenus()
        End If
    End Sub

    ''' <summary>
    ''' Refresh the toolbars shown to the user.
    ''' </summary>
    Public Overridable Sub RefreshToolbars()
        ' Do nothing for now
    End Sub

    ''' <summary>
    ''' Enable or disable the command and indicate if it can be made visible to the user.
    ''' </summary>
    ''' <param name="code">the command code</param>
    ''' <param name="enabled">if true, enable the command</param>
    ''' <returns>true if the command is enabled and visible</returns>
    Public Overridable Function EnableCommand(ByVal code As Integer, ByRef enabled As Boolean) As Boolean
        ' Only Quit is answered here, and it is always enabled. Other codes return False so a
        ' derived commander or another handler can decide them.
        Select Case code
            Case CommandCodes.Quit
                enabled = True
                Return True

            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Execute a command.  Return true if the command was executed by this controller and stop the command
    ''' propagation.  Return false if the command was not executed and continue the propagation.
    ''' </summary>
    ''' <param name="code">Command code</param>
    ''' <param name="data">Command data</param>
    ''' <returns>True if the command was executed</returns>
    Public Overridable Function ExecuteCommand(ByVal code As Integer, ByVal data As Object) As Boolean
        Select Case code
            Case CommandCodes.Quit
                ' A second Quit, or one after the window was disposed elsewhere, skips Close
                ' but still returns True, so the command still stops propagating.
                If ((_window IsNot Nothing) AndAlso Not _window.IsDisposed) Then
                    _window.Close()
                    ' Dropping the reference keeps later refresh and Quit calls away from the
                    ' closed window.
                    _window = Nothing
                End If

                Return True

            Case Else
                Return False
        End Select
    End Function
End Class
