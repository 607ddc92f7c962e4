' Provides a base form that ties menu items and toolbar items to integer command codes. Both
' enable queries and clicks go through a replaceable commander, with a fallback that handles only
' Quit. Subclasses build their menus and toolbar in the overridable setup steps, which Initialize
' runs after creating the commander. RefreshCommands then walks every toolbar item and menu item,
' asking EnableCommand whether the code is handled and enabled. Clicks reach ExecuteCommand
' through handlers that AddHandlers attaches and Terminate detaches once the form has closed. The
' status bar also hosts a hidden progress bar and a dot indicator driven by a timer.
Imports System.ComponentModel

Public Class BaseWindow

    Private Delegate Sub ProgressAdvanceCallback(ByVal value As Double)

    Protected mImagesList As ImageList
    ''' <summary>
    ''' Maps each menu item created by AddMenuItem to its command code. It is created on first use,
    ''' and its keys are also the items whose Click events AddHandlers and RemoveHandlers wire up.
    ''' </summary>
    Protected mMenuCodes As Hashtable

    Protected mActivityTimer As Timer
    Protected mMainView As Control

    Private _showProgress As Boolean
    Private _progressBar As ProgressBar

    Private _commander As BaseWindowCommander

    ''' <summary>
    ''' Last clamped progress fraction in the 0 to 1 range, as given to ProgressAdvance.
    ''' </summary>
    Private _progressAdvance As Double

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Runs after InitializeComponent because it adds the progress bar to StatusBar1, which the
        ' designer code creates.
        CreateStatusBar()
    End Sub

    ''' <summary>
    ''' Terminate runs once the window has closed, so a close that a Closing handler cancels
    ''' leaves the commands working.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As EventArgs)
        Terminate()

        MyBase.OnClosed(e)

    End Sub


#Region "Initialization and termination"
    Protected Overridable Sub Initialize()
        ' The commander is created first because RefreshCommands below asks it through
        ' EnableCommand. Menus and toolbar must exist before the refresh so that their items get
        ' an enabled state.
        SetupCommander()

        SetupMenus()

        SetupToolbar()

        RefreshCommands()
    End Sub

    Protected Overridable Sub Terminate()
        ' Detaches the handlers that AddHandlers attached, so the menu and toolbar items of a
        ' closed window no longer call into it.
        RemoveHandlers()
    End Sub
#End Region

#Region "Commander"
    Protected Sub SetupCommander()
        _commander = CreateCommander()
    End Sub

    ''' <summary>
    ''' A Nothing result is allowed. EnableCommand and ExecuteCommand then fall back to their own
    ''' handling, which covers only Quit.
    ''' </summary>
    Protected Overridable Function CreateCommander() As BaseWindowCommander
        Return New BaseWindowCommander(Me)
    End Function

    Public ReadOnly Property Commander() As BaseWindowCommander
        Get
            Return _commander
        End Get
    End Property
#End Region

#Region "Main view"
    ' Default implementation installs a list view
    Protected Overridable Sub InstallMainView()
        Dim lv As New ListView()
        ' Anchored on all four sides, the list view stretches with the form.
        lv.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        lv.Location = New System.Drawing.Point(4, 67)
        lv.Name = "ListView1"
        lv.Size = New System.Drawing.Size(536, 199)
        lv.UseCompatibleStateImageBehavior = False
        ' Stored so subclasses can reach it through the MainView property.
        mMainView = lv

        Me.Controls.Add(lv)
    End Sub
#End Region

#Region "Menus"
    ''' <summary>
    ''' Empty hook where subclasses add their menus with AddMenu and AddMenuItem.
    ''' </summary>
    Protected Overridable Sub SetupMenus()

    End Sub

    Protected Function AddMenu(ByVal bar As MenuStrip, ByVal text As String) As ToolStripMenuItem
        Dim menu As New ToolStripMenuItem

        menu.Text = text
        bar.Items.Add(menu)

        Return menu
    End Function

    Protected Function AddMenuItem(ByVal menu As ToolStripMenuItem, ByVal text As String, ByVal afterSeparator As Boolean, ByVal code As Integer) As ToolStripMenuItem
        Dim item As ToolStripItem

        ' The separator has no command code and is not put in mMenuCodes, so EnableMenuItem and
        ' the click handler ignore it.
        If afterSeparator Then
            item = New ToolStripSeparator
            item.Text = "-"
            menu.DropDownItems.Add(item)
        End If

        item = New ToolStripMenuItem
        item.Tag = code
        ' Naming the item by its code lets GetMenuItem find it by the code's string; for example,
        ' code 12 gives the key "12".
        item.Name = code.ToString

        item.Text = text
        If mMenuCodes Is Nothing Then mMenuCodes = New Hashtable

        ' Hashtable.Add throws on a duplicate key, but each call registers a freshly created item,
        ' so keys never collide.
        mMenuCodes.Add(item, code)

        menu.DropDownItems.Add(item)

        Return DirectCast(item, ToolStripMenuItem)
    End Function

    Friend Sub RefreshMenus()
        ' Starts from each top-level entry of the menu strip; EnableMenuItem recurses into the
        ' drop-downs.
        For Each item As ToolStripMenuItem In Me.MainMenu1.Items
            EnableMenuItem(item)
        Next

    End Sub

    Protected Sub EnableMenuItem(ByVal menu As ToolStripItem)
        If (Not mMenuCodes Is Nothing) AndAlso mMenuCodes.Contains(menu) Then

            Dim code As Integer = CInt(mMenuCodes(menu))
            Dim visible As Boolean = False
            ' The handled flag comes back as the result and the enabled flag through visible. An
            ' item is enabled only when some handler both claims the code and enables it, so an
            ' unhandled code leaves the item disabled.
            Dim enabled As Boolean = EnableCommand(code, visible)

            menu.Enabled = (enabled AndAlso visible)
        End If

        ' Items not found in mMenuCodes, such as top-level menus, keep their own state, but their
        ' children are still processed.
        If TypeOf menu Is ToolStripMenuItem Then
            Dim item As ToolStripMenuItem = DirectCast(menu, ToolStripMenuItem)
            For Each submenuItem As ToolStripItem In item.DropDownItems
                EnableMenuItem(submenuItem)
            Next
        End If

    End Sub

    Private Sub MenuItemClick(ByVal sender As Object, ByVal e As EventArgs)
        ' Only items registered by AddMenuItem carry a code, so clicks on anything else do
        ' nothing.
        If (Not mMenuCodes Is Nothing) AndAlso mMenuCodes.Contains(sender) Then
            Dim code As Integer = CInt(mMenuCodes(sender))

            ExecuteCommand(code, Nothing)
        End If
    End Sub
#End Region

#Region "Tools"
    Public Function GetToolbarItem(ByVal key As String) As ToolStripItem
        Return GetItem(Me.mainToolstrip.Items, key)
    End Function

    Public Function GetMenuItem(ByVal key As String) As ToolStripMenuItem
        Return DirectCast(GetItem(Me.MainMenu1.Items, key), ToolStripMenuItem)
    End Function

    Protected Function GetItem(ByVal collection As ToolStripItemCollection, ByVal key As String) As ToolStripItem
        For Each item As ToolStripItem In collection
            If TypeOf item Is ToolStripMenuItem Then
                Dim menuitem As ToolStripMenuItem
                menuitem = DirectCast(item, ToolStripMenuItem)
                ' Names compare case-insensitively, and a match on a menu item is returned before
                ' its drop-down is searched.
                If String.Compare(item.Name, key, True) = 0 Then
                    Return item
                ElseIf menuitem.HasDropDownItems Then
                    Dim subItem As ToolStripMenuItem
                    ' Searches depth-first into the sub-menu and returns the first match; with no
                    ' match there, the loop moves on to the next sibling.
                    subItem = DirectCast(GetItem(menuitem.DropDownItems, key), ToolStripMenuItem)
                    If Not subItem Is Nothing Then Return subItem
                    Continue For
                End If

            ElseIf TypeOf item Is ToolStripItem Then
                If String.Compare(item.Name, key, True) = 0 Then
                    Return item
                End If
            End If
        Next

        ' Nothing when no item at any depth has the key.
        Return Nothing
    End Function
#End Region

#Region "Events"
    Protected Overridable Sub AddHandlers()
        If (Not mMenuCodes Is Nothing) Then
            For Each item As ToolStripItem In mMenuCodes.Keys
                AddHandler item.Click, AddressOf MenuItemClick
            Next
        End If


        ' Plain toolbar buttons run through the strip's ItemClicked event, while state buttons
        ' have their own Click handler attached in AddToolbarStateButton.
        AddHandler mainToolstrip.ItemClicked, AddressOf ToolbarButtonClick
        AddHandler StatusBar1.DrawItem, AddressOf StatusBarDrawItem


    End Sub

    Protected Overridable Sub RemoveHandlers()
        If (Not mMenuCodes Is Nothing) Then
            For Each item As ToolStripItem In mMenuCodes.Keys
                RemoveHandler item.Click, AddressOf MenuItemClick
            Next
        End If

        RemoveHandler mainToolstrip.ItemClicked, AddressOf ToolbarButtonClick
        RemoveHandler StatusBar1.DrawItem, AddressOf StatusBarDrawItem

    End Sub
#End Region

#Region "Commands"
    Friend Sub RefreshCommands()
        RefreshToolbar()

        RefreshMenus()
    End Sub

    ''' <summary>
    ''' The commander gets the first say. Only if it does not handle the code does Quit default to
    ''' enabled. The return value is the handled flag, and the ByRef argument is the enabled flag.
    ''' </summary>
    Protected Overridable Function EnableCommand(ByVal code As Integer, ByRef enabled As Boolean) As Boolean
        Dim processed As Boolean

        If Not Me._commander Is Nothing Then
            processed = _commander.EnableCommand(code, enabled)
        End If

        If Not processed Then
            Select Case code
                Case CommandCodes.Quit
                    enabled = True
                    processed = True
            End Select
        End If

        Return processed
    End Function

    Protected Overridable Function ExecuteCommand(ByVal code As Integer, ByVal data As Object) As Boolean
        ' Returns whether the commander or the Quit fallback handled the code.
        Dim processed As Boolean

        If Not Me._commander Is Nothing Then
            processed = _commander.ExecuteCommand(code, data)
        End If

        ' Refreshing after the commander lets enabled states reflect the command's effect. Quit is
        ' skipped because the window is closing, either through the commander or through the
        ' fallback below.
        If code <> CommandCodes.Quit Then RefreshCommands()

        ' Quit falls back to closing the form; any other unhandled code returns False with no
        ' effect.
        If Not processed Then
            Select Case code
                Case CommandCodes.Quit
                    Me.Close()
                    processed = True
            End Select
        End If

        Return processed
    End Function

#End Region

#Region "Status Bar"
    Private Sub SwitchActivityTimer(ByVal value As Boolean)
        ' The timer is created on first use and added to the form's designer container.
        If (mActivityTimer Is Nothing) Then mActivityTimer = New Timer(Me.Container)

        ' Changes are made only when the requested state differs, so the Tick handler is never
        ' attached twice.
        If (Not (value = mActivityTimer.Enabled)) Then
            mActivityTimer.Interval = 250
            If (value) Then
                AddHandler mActivityTimer.Tick, AddressOf ActivityTimerTicked
            Else
                RemoveHandler mActivityTimer.Tick, AddressOf ActivityTimerTicked
            End If

            mActivityTimer.Enabled = value
        End If

    End Sub

    Private Sub ActivityTimerTicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim t As String
        t = StatusBar1.Panels(0).Text

        t &= "."

        ' Cycles the first panel through empty, one, two and three dots. "..." becomes "....",
        ' whose length 4 exceeds 3, so it resets to empty; any other text of three or more
        ' characters is also cleared on the next tick.
        If (t.Length > 3) Then t = ""

        StatusBar1.Panels(0).Text = t

    End Sub

    Public Sub ShowInfoMessage(ByVal text As String)
        InfoPanel.Text = text
        ' DoEvents lets the status bar repaint at once while the caller is busy on the UI thread.
        Application.DoEvents()
    End Sub
#End Region

#Region "Toolbars"
    Protected Overridable Sub SetupToolbar()
        ' The image list is built only once, holding 32 by 32 images at 32-bit depth.
        ' AddToolbarButton and AddToolbarStateButton index into it, so it must hold their images
        ' first.
        If mImagesList Is Nothing Then
            mImagesList = New ImageList
            With mImagesList
                .ColorDepth = ColorDepth.Depth32Bit
                .ImageSize = New System.Drawing.Size(32, 32)
            End With
            mainToolstrip.ImageList = mImagesList
            Me.mainToolstrip.ImageScalingSize = New System.Drawing.Size(32, 32)
        End If
    End Sub

    Protected Function AddToolbarButton(ByVal text As String, ByVal imageIndex As Integer, ByVal code As Integer) As ToolStripItem
        ' imageIndex must address an image already in mImagesList.
        Dim image As Image = mImagesList.Images(imageIndex)
        Dim button As ToolStripItem
        button = mainToolstrip.Items.Add(text, image)
        button.Name = code.ToString
        button.Tag = code

        Return button
    End Function

    Protected Function AddToolbarSeparator() As ToolStripItem
        Dim separator As New ToolStripSeparator
        mainToolstrip.Items.Add(separator)

        Return separator
    End Function

    Protected Function AddToolbarLabel(ByVal text As String, ByVal imageIndex As Integer, ByVal code As Integer) As ToolStripItem
        ' The label shows text only and imageIndex is not used; its integer Tag still lets
        ' RefreshToolbar enable or disable it.
        Dim label As New ToolStripLabel(text)
        label.Name = code.ToString
        label.DisplayStyle = ToolStripItemDisplayStyle.Text
        label.Tag = code

        mainToolstrip.Items.Add(label)

        Return label
    End Function

    Protected Function AddToolbarStateButton(ByVal text As String, ByVal imageIndex As Integer, ByVal code As Integer) As ToolStripItem
        Dim image As Image
        image = mImagesList.Images(imageIndex)

        Dim button As New ToolStripButton(text, image)
        ' CheckOnClick makes the button toggle its Checked state. ToolbarButtonClick skips such
        ' buttons, so the command runs once, from this handler.
        AddHandler button.Click, AddressOf ToolbarStateButtonClick

        button.CheckOnClick = True
        button.Name = code.ToString
        button.Tag = code

        mainToolstrip.Items.Add(button)

        Return button
    End Function

    Protected Function AddToolbarCombobox(ByVal code As Integer) As ToolStripComboBox
        Dim combo As New ToolStripComboBox
        mainToolstrip.Items.Add(combo)
        combo.Name = code.ToString
        combo.Tag = code
        Return combo
    End Function

    Private Sub ToolbarStateButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim item As ToolStripItem
        item = DirectCast(sender, ToolStripItem)

        If TypeOf item Is ToolStripButton AndAlso DirectCast(item, ToolStripButton).CheckOnClick Then
            Dim code As CommandCodes
            ' Tag holds the Integer code set when the button was added, and it is read back as
            ' CommandCodes.
            code = DirectCast(item.Tag, CommandCodes)
            ExecuteCommand(code, Nothing)
        End If
    End Sub

    Private Sub ToolbarButtonClick(ByVal sender As Object, ByVal e As ToolStripItemClickedEventArgs)
        ' Only non-toggling buttons are handled here; labels, combo boxes and separators also
        ' raise ItemClicked but are ignored.
        If TypeOf e.ClickedItem Is ToolStripButton AndAlso Not DirectCast(e.ClickedItem, ToolStripButton).CheckOnClick Then
            Dim code As CommandCodes

            code = DirectCast(e.ClickedItem.Tag, CommandCodes)
            ExecuteCommand(code, Nothing)
        End If
    End Sub

    Protected Overridable Sub RefreshToolbar()
        For Each item As ToolStripItem In MainToolbar.Items
            Dim code As Integer

            ' Separators carry no Tag and are skipped. Every item added with a code, including
            ' labels and combo boxes, is enabled only when a handler claims the code and enables
            ' it.
            If Not (item.Tag Is Nothing) AndAlso TypeOf item.Tag Is Integer Then
                code = CInt(item.Tag)
                Dim visible As Boolean = False
                Dim enabled As Boolean = EnableCommand(code, visible)

                item.Enabled = (enabled AndAlso visible)

            End If
        Next

    End Sub
#End Region

#Region "Public Properties"
    Protected ReadOnly Property InfoPanel() As StatusBarPanel
        Get
            Return Me.infoPanel1
        End Get
    End Property

    Protected ReadOnly Property MainMenu() As MenuStrip
        Get
            Return Me.MainMenu1
        End Get
    End Property

    Protected ReadOnly Property MainToolbar() As ToolStrip
        Get
            Return Me.mainToolstrip
        End Get
    End Property

    Protected ReadOnly Property StatusBar() As StatusBar
        Get
            Return StatusBar1
        End Get
    End Property

    Protected ReadOnly Property MainView() As Control
        Get
            Return mMainView
        End Get
    End Property
#End Region

#Region "Working with ProgressBar on Status Bar"
    Private Sub CreateStatusBar()
        _progressBar = New ProgressBar
        _progressBar.Visible = False

        ' Add the progressBar to statusBar
        StatusBar1.Controls.AddRange(New Control() {_progressBar})

    End Sub


    Public Property ShowProgressBar() As Boolean
        Get
            Return _showProgress
        End Get
        Set(ByVal Value As Boolean)
            ' Acts only on a change of value, so repeated assignments cause no redraw.
            If Value <> _showProgress Then
                _showProgress = Value

                If (_showProgress) Then
                    _progressBar.Visible = True

                    ' Get attention of OS that we're going to draw
                    ' on our own here. This causes a StatusBarDrawItem
                    ' event to be raised. We can then draw it when
                    ' we need to.
                    progressPanel.Style = StatusBarPanelStyle.OwnerDraw

                    ' Move progression bar
                    _progressBar.Location = New Point(infoPanel1.Width + 2, 1)

                    ' Placed just after the info panel and sized to the progress panel;
                    ' StatusBarDrawItem later moves it to the exact panel bounds.
                    _progressBar.Size = New Size(progressPanel.Width - 2, StatusBar1.Height - 2)

                Else
                    If _progressBar IsNot Nothing Then _progressBar.Visible = False

                    ' Restore the StatusBarPanel style
                    progressPanel.Style = StatusBarPanelStyle.Text
                    progressPanel.Text = ""
                End If

                ' Refresh repaints the owner-drawn panel, which raises DrawItem and positions the
                ' bar.
                StatusBar1.Refresh()
            End If
        End Set
    End Property

    Public Property ProgressAdvance() As Double
        Get
            ' While the bar is hidden, the getter returns 0, the default for a Double.
            If _showProgress Then Return _progressAdvance
        End Get
        Set(ByVal value As Double)
            If _progressBar IsNot Nothing Then
                If value < 0 Then value = 0
                ' The fraction is clamped to 0 to 1 and mapped onto the bar's range. With Minimum
                ' 0 and Maximum 100, a value of 0.456 gives CInt(45.6) = 46, and 1.7 is clamped to
                ' 1 and gives 100.
                If value > 1 Then value = 1

                Dim advance As Integer
                advance = _progressBar.Minimum + CInt(value * (_progressBar.Maximum - _progressBar.Minimum))

                ' Setting Value only on a change avoids needless repaints of the bar.
                If _progressBar.Value <> advance Then _progressBar.Value = advance
            End If

            ' The clamped value is stored even when there is no progress bar.
            _progressAdvance = value
        End Set
    End Property

    Private Sub StatusBarDrawItem(ByVal sender As Object, ByVal sbdevent As StatusBarDrawItemEventArgs)
        Dim toolTip As String = ""

        ' Only the progress panel is repositioned; other owner-drawn panels get just the tooltip
        ' update below.
        If (sbdevent.Panel Is progressPanel) Then

            With sbdevent
                ' If we have a valid progressbar and it's visible then
                ' we need to position it correctly inside the StatusBarPanel.
                ' Even when the progressbar isn't visible, we're drawing it
                ' here because _otherwise_ would have to draw it in the
                ' PanelClick event handler, which causes some minor
                ' flickering when the value of the progressbar changes
                ' really vast.
                If (Not (_progressBar) Is Nothing) AndAlso _
                   (_progressBar.Visible) Then

                    ' It seems that when the StatusBar has the
                    ' SizingGrip enabled, the bounds take that into
                    ' account and overlap, so we need to adjust for
                    ' this - set our Width appropriately
                    _progressBar.Location = New Point(.Bounds.Left + 1, .Bounds.Top + 1)
                    _progressBar.Size = New Size(.Bounds.Width - 2, sbdevent.Bounds.Height - 2)

                End If

            End With

        End If

        ' Update our ToolTip (even if we haven't changed it)
        If Not (toolTip) Is Nothing Then
            ' toolTip is always empty here, so each owner-drawn panel's tooltip is cleared on
            ' every draw.
            sbdevent.Panel.ToolTipText = toolTip
        End If

    End Sub
#End Region


    Private Sub Append(ByVal text As String)
        ' Opens an AsciiWriter on errorslog.txt for each call, and closes and disposes it after
        ' writing one line.
        Dim writer As New AsciiWriter("errorslog.txt", True, Nothing)
        writer.WriteLine(text)
        writer.Close()
        writer.Dispose()
    End Sub
End Class
