' Base user control that marks invalid fields by painting their background a fixed alert colour
' and reports edits through the Changed event. Subclasses override CheckControls to call
' CheckControl for each field. AddHandlers wires each direct child's LostFocus to rerun
' CheckControls and then raise Changed. HasAlerts finds problems by searching the control tree for
' that exact colour, so the colour itself is the validation state.
Imports System.Drawing
Imports System.Globalization

Public Class CheckedControl

    'Metodo drastico per il posizionamento dei controlli durante la costruzione. Da commentare eventualmente
    'in fase di deploy.
    Private Const DRASTIC_SETUP As Boolean = True


    ''' <summary>
    ''' Guards the handler methods so each child's handler is added at most once and removed only
    ''' when it was added.
    ''' </summary>
    Private _lostFocusHandlersAdded As Boolean


    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Shared AlertColor As Color = Color.FromArgb(255, 255, 192, 192)

    Public Event Changed(sender As Object, e As System.EventArgs)
    Protected Sub RaiseChangedEvent()
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

    Friend Overridable Sub SetFocus()

    End Sub

    Protected Overridable Sub AddHandlers()
        If (Not _lostFocusHandlersAdded) Then
            Dim ctrl As Control

            ' Only direct children are hooked, so controls nested inside panels get no LostFocus
            ' handler.
            For Each ctrl In Me.Controls
                AddHandler ctrl.LostFocus, AddressOf ControlLostFocus
            Next

            _lostFocusHandlersAdded = True
        End If
    End Sub

    Protected Overridable Sub RemoveHandlers()
        If (_lostFocusHandlersAdded) Then
            Dim ctrl As Control

            For Each ctrl In Me.Controls
                ' Removal works because an AddressOf delegate to the same method and instance
                ' compares equal to the one that was added.
                RemoveHandler ctrl.LostFocus, AddressOf ControlLostFocus
            Next

            _lostFocusHandlersAdded = False
        End If
    End Sub

    'Ci dice se decidere se uscire o no.
    Public Overridable Function HasStops() As Boolean
        ' A subclass can override this to block on other conditions; by default, any alert colour
        ' blocks.
        Return HasAlerts()
    End Function

    Public Function HasAlerts() As Boolean
        Return HasAlerts(Me.Controls)
    End Function


    ''' <summary>
    ''' Depth-first recursive walk that returns at the first alert, so fields inside nested
    ''' containers count too.
    ''' </summary>
    Protected Function HasAlerts(collection As System.Windows.Forms.Control.ControlCollection) As Boolean
        For Each ctrl As Control In collection
            If IsAlertColor(ctrl.BackColor) Then Return True
            If HasAlerts(ctrl.Controls) Then Return True
        Next
        Return False
    End Function

    Private Shared Function IsAlertColor(c As Color) As Boolean
        ' Compares the ARGB parts because Color equality also distinguishes named colours from
        ' FromArgb values.
        If (c.A <> AlertColor.A OrElse _
            c.R <> AlertColor.R OrElse _
            c.G <> AlertColor.G OrElse _
            c.B <> AlertColor.B) Then Return False

        Return True
    End Function

    Protected Sub ControlLostFocus(sender As Object, e As System.EventArgs)
        'Controlla sempre tutti i campi
        CheckControls()
        ' Changed is raised after validation, so listeners already see the updated colours.
        RaiseChangedEvent()
    End Sub

    Protected Overridable Sub CheckControls()
    End Sub

    Protected Sub CheckControl(ctrl As System.Windows.Forms.Control, testPassed As Boolean)
        If (testPassed) Then
            ' Restores the normal background when the test passes.
            ctrl.BackColor = SystemColors.Window
        Else
            ctrl.BackColor = AlertColor
        End If
    End Sub

    Protected Function HasContent(txtControl As TextBox) As Boolean
        ' Text made only of whitespace counts as empty.
        If txtControl Is Nothing OrElse txtControl.Text Is Nothing OrElse txtControl.Text.Trim.Length <= 0 Then Return False
        Return True
    End Function

    Protected Sub SetDate(ctrl As DateTimePicker, value As String)
        Dim dt As DateTime
        ' Parses with the invariant culture; any value that does not parse shows today instead of
        ' keeping the previous date.
        If DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, dt) Then
            ctrl.Value = dt
        Else
            ctrl.Value = DateTime.Today
        End If
    End Sub

End Class
