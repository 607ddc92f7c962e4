' Draws lines, polygons, ellipses and text from 2D or 3D model points onto either a GDI+ Graphics
' or a raw Win32 device context, chosen once by the constructor used. Every drawing call maps its
' points through From3DTo2D, which applies the Trans3D, shifts by the minimum corner of LastBox,
' flips or scales Y and grows a running box of drawn extents. Pens, brushes and fonts live in
' stack arrays whose last element is the current one: Push creates and selects, and Pop releases
' the top and goes back to the entry below. Dispose ends a drawing pass: it unwinds the stacks,
' releases what was created and copies the gathered extents into LastBox, where callers can read
' them.
Imports System.Drawing
Imports System.Runtime.InteropServices

Partial Public Class VirtualDrawer
    Implements IDisposable

#Region "VARIABLES"

    ''' <summary>
    ''' Pen style codes passed unchanged as the first argument of CreatePen in the Win32 path of
    ''' PushPen.
    ''' </summary>
    Public Const PS_SOLID As Integer = 0
    Public Const PS_DASH As Integer = 1
    Public Const PS_DOT As Integer = 2
    Public Const PS_DASHDOT As Integer = 3
    Public Const PS_DASHDOTDOT As Integer = 4
    Public Const PS_ALTERNATE As Integer = 8
    ''' <summary>
    ''' Fixed length of the LOGFONT face name array; names are padded with Chr(0) up to this size.
    ''' </summary>
    Public Const LF_FACESIZE As Integer = 32
    ''' <summary>
    ''' Stock object index passed to GetStockObject in Initialize to select a brush that paints
    ''' nothing.
    ''' </summary>
    Public Const NULL_BRUSH As Integer = 5
    ''' <summary>
    ''' Hatch codes for CreateHatchBrush in Win32 mode and for GDIToGDIPlusBrushStyle in .NET mode.
    ''' </summary>
    Public Const HS_HORIZONTAL As Integer = 0
    Public Const HS_VERTICAL As Integer = 1
    Public Const HS_FDIAGONAL As Integer = 2
    Public Const HS_BDIAGONAL As Integer = 3
    Public Const HS_CROSS As Integer = 4
    Public Const HS_DIAGCROSS As Integer = 5
    ''' <summary>
    ''' Set once by the constructor and never changed, so every method branches the same way for the
    ''' life of the object.
    ''' </summary>
    Private _useAPIWin32 As Boolean = False

    ''' <summary>
    ''' _box collects the extents of every point mapped during this pass; _lastBox holds extents
    ''' from an earlier pass, and its Min corner becomes the device origin in From3DTo2D.
    ''' </summary>
    Private _box, _lastBox As BoundingBox2D
    Private _trans As Trans3D
    ''' <summary>
    ''' Scale factors from model units to bounding area units, used only when _useBoundingArea is
    ''' True.
    ''' </summary>
    Private _ratioX, _ratioY As Double
    Private _boundingArea As Rectangle
    ''' <summary>
    ''' When _useBoundingArea is False the mapping only shifts and flips Y; when True it also scales
    ''' and places points inside _boundingArea.
    ''' </summary>
    Private _useBoundingArea, _preserveRatio As Boolean
    ' .NET vars 
    Private _graphics As System.Drawing.Graphics
    ''' <summary>
    ''' Each array is a stack whose last element is current; _fontAngles runs in parallel with
    ''' _fonts and _penBrushes with _pens, so each pair always grows and shrinks together.
    ''' </summary>
    Private _fonts() As System.Drawing.Font
    Private _fontAngles() As Double
    Private _pens() As System.Drawing.Pen
    Private _penBrushes() As System.Drawing.Brush
    Private _brushes() As System.Drawing.Brush
    ' APIWin32 vars
    Private _hDC As IntPtr
    ''' <summary>
    ''' Index 0 of each handle stack holds the object the DC had selected before the first push, so
    ''' it can be restored and is never deleted.
    ''' </summary>
    Private _hPens() As IntPtr
    Private _hBrushes() As IntPtr
    Private _hFonts() As IntPtr
    ''' <summary>
    ''' Parallel to _hFonts, keeping each font height for the width estimate in MeasureString.
    ''' </summary>
    Private _fontSizes() As Double

#End Region

#Region "ARCHITECHTURE"

    ''' <summary>
    ''' GDI+ mode: the Graphics stays owned by the caller; Terminate disposes only the pens, brushes
    ''' and fonts created here.
    ''' </summary>
    Public Sub New(ByVal g As System.Drawing.Graphics)

        _useAPIWin32 = False
        _graphics = g
        ResetVars()
        Initialize()

    End Sub

    ''' <summary>
    ''' Win32 mode: the DC stays owned by the caller; Terminate restores its original objects and
    ''' deletes only those created here.
    ''' </summary>
    Public Sub New(ByVal hDC As IntPtr)

        _useAPIWin32 = True
        _hDC = hDC
        ResetVars()
        Initialize()

    End Sub

    ' Pone los valores iniciales: transformacion identidad, sin area de dibujo y sin desplazamiento.
    Private Sub ResetVars()
        ' Default Trans3D and an empty LastBox mean no rotation and no offset until the caller
        ' sets them.
        _trans = New Trans3D()
        _lastBox = New BoundingBox2D()
        _ratioX = 1.0
        _ratioY = 1.0
        _boundingArea = Rectangle.Empty
        _useBoundingArea = False
        _preserveRatio = False
    End Sub

    ''' <summary>
    ''' Must be called after drawing, both to free GDI objects and to publish the extents gathered
    ''' in _box through LastBox.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Terminate()
    End Sub

#End Region

#Region "PROPIETIES"

    Public Property Trans() As Trans3D
        Get
            ' Both accessors copy, so a caller changing the returned or assigned Trans3D cannot
            ' alter the transform in use.
            Return New Trans3D(_trans)
        End Get
        Set(ByVal value As Trans3D)
            _trans = New Trans3D(value)
        End Set
    End Property

    Public Sub SetDefaultTrans()
        ' Origin at zero with the Y and Z axes reversed, mirroring model points in Y and Z before
        ' From3DTo2D maps them.
        _trans = New Trans3D(New Point3D, New Point3D(1, 0, 0), New Point3D(0, -1, 0), New Point3D(0, 0, -1))
    End Sub

    ''' <summary>
    ''' Its Min corner is subtracted from every mapped point, so setting the extents of a previous
    ''' pass makes that pass's lowest corner land at device origin.
    ''' </summary>
    Public Property LastBox() As BoundingBox2D
        Get
            Return New BoundingBox2D(_lastBox)
        End Get
        Set(ByVal value As BoundingBox2D)
            _lastBox = New BoundingBox2D(value)
        End Set
    End Property

    Public ReadOnly Property RatioX() As Double
        Get
            Return _ratioX
        End Get
    End Property

    Public ReadOnly Property RatioY() As Double
        Get
            Return _ratioY
        End Get
    End Property

    Public ReadOnly Property PreserveRatio() As Boolean
        Get
            Return _preserveRatio
        End Get
    End Property

    ''' <summary>
    ''' Builds a view transform from angles a and b in radians; for example a = 0 and b = 0 give the
    ''' direction (-1, 0, 0).
    ''' </summary>
    Public Sub SetAngles(ByVal a As Double, ByVal b As Double)

        ' El Y+ del monitor entra en la pantalla del monitor. El Y del monitor
        ' está invertido con respeto al Y del modelo

        _trans = New Trans3D(New Point3D, New Point3D(-System.Math.Cos(b) * System.Math.Cos(a), -System.Math.Cos(b) * System.Math.Sin(a), -System.Math.Sin(b)))
        ' Rebuilds the transform with the axes just derived and an origin pinned at zero.
        _trans = New Trans3D(New Point3D(0, 0, 0), _trans.XDir, _trans.YDir, _trans.ZDir)

    End Sub

    Public ReadOnly Property UseApiWin32() As Boolean
        Get
            Return _useAPIWin32
        End Get
    End Property

    Public ReadOnly Property UseNET() As Boolean
        Get
            Return Not _useAPIWin32
        End Get
    End Property

#End Region

#Region "cONSTRUCTOR & DESTRUCTOR"

    ' Crea las variables usadas en la clase
    Private Sub Initialize()
        ' Default text height: passed as lfHeight in Win32 mode, while the .NET font uses half of
        ' it, 5.
        Dim defAlturaTexto As Double = 10
        Dim defFuenteNombre As String

        Dim lf As LOGFONT
        Dim lfFaceName(LF_FACESIZE - 1) As Char

        If _useAPIWin32 Then

            defFuenteNombre = "Arial"

            Dim i As Integer

            ' LOGFONT needs exactly 32 characters, so the name is copied and the remaining slots
            ' are filled with Chr(0).
            For i = 0 To lfFaceName.Length - 1
                If i < defFuenteNombre.Length Then
                    lfFaceName(i) = defFuenteNombre.Substring(i, 1)
                Else
                    lfFaceName(i) = Chr(0)
                End If
            Next i
            lf.lfFaceName = lfFaceName
            lf.lfHeight = CInt(defAlturaTexto)
            lf.lfUnderline = 0 ' no subrayado
            lf.lfStrikeOut = 0
            lf.lfWeight = 0
            lf.lfItalic = 0
            lf.lfEscapement = 0
            lf.lfCharSet = 0  ' ANSI_CHARSET

            ' crear fuente
            ReDim _hFonts(1)
            ReDim _fontSizes(1)
            _hFonts(1) = CreateFontIndirect(lf)
            _hFonts(0) = SelectObject(_hDC, _hFonts(1))
            _fontSizes(1) = defAlturaTexto
            ' Both slots hold the default size so MeasureString finds a height at any stack depth.
            _fontSizes(0) = defAlturaTexto
            ' Borrado de brochas
            ReDim _hBrushes(1)
            _hBrushes(1) = GetStockObject(NULL_BRUSH)
            _hBrushes(0) = SelectObject(_hDC, _hBrushes(1))

        Else

            ' In .NET mode index 0 of each stack is a default created here, a black brush, a
            ' 1-unit black pen and a size 5 Arial font, so drawing works before any push.
            ReDim _fonts(0)
            ReDim _fontAngles(0)
            ReDim _brushes(0)
            ReDim _pens(0)
            ReDim _penBrushes(0)

            _fonts(0) = New System.Drawing.Font("Arial", CSng(0.5 * defAlturaTexto), Drawing.FontStyle.Regular)
            _fontAngles(0) = 0.0

            _brushes(0) = New System.Drawing.SolidBrush(Drawing.Color.Black)
            ' linea 
            _penBrushes(0) = New System.Drawing.SolidBrush(Drawing.Color.Black)
            _pens(0) = New Drawing.Pen(_penBrushes(0), 1)

        End If

        ' A fresh box starts collecting the extents of this drawing pass.
        _box = New BoundingBox2D

    End Sub

    ' Borra variables usadas en la clase
    Private Sub Terminate()

        ' Publishes the extents gathered while drawing; LastBox returns copies of it.
        _lastBox = _box

        Dim i As Integer

        If _useAPIWin32 Then

            ' ReDim to upper bound -1 leaves an empty array.
            ReDim _fontSizes(-1)

            If Not _hFonts Is Nothing Then
                ' Walks from the top down: each step first reselects the entry below and then
                ' deletes the one that was selected. Entry 0, the DC's original object, is
                ' reselected at the end and never deleted.
                For i = _hFonts.Length - 1 To 1 Step -1
                    SelectObject(_hDC, _hFonts(i - 1))
                    DeleteObject(_hFonts(i))
                Next i
            End If
            If Not _hPens Is Nothing Then
                For i = _hPens.Length - 1 To 1 Step -1
                    SelectObject(_hDC, _hPens(i - 1))
                    DeleteObject(_hPens(i))
                Next i
            End If
            If Not _hBrushes Is Nothing Then
                For i = _hBrushes.Length - 1 To 1 Step -1
                    SelectObject(_hDC, _hBrushes(i - 1))
                    DeleteObject(_hBrushes(i))
                Next i
            End If

        Else

            ReDim _fontAngles(-1)

            ' GDI+ objects have no selection state, so every entry, including the defaults from
            ' Initialize, is simply disposed.
            If Not _fonts Is Nothing Then
                For i = 0 To _fonts.Length - 1
                    _fonts(i).Dispose()
                Next i
            End If
            If Not _pens Is Nothing Then
                For i = 0 To _pens.Length - 1
                    _pens(i).Dispose()
                Next i
            End If
            If Not _penBrushes Is Nothing Then
                For i = 0 To _penBrushes.Length - 1
                    _penBrushes(i).Dispose()
                Next i
            End If
            If Not _brushes Is Nothing Then
                For i = 0 To _brushes.Length - 1
                    _brushes(i).Dispose()
                Next i
            End If

        End If

    End Sub

#End Region

#Region "DRAWING METHODS"

    ' para los fillings funciona bien win32API ya que calcula los puntos negros ("nuestro metodo GDI deja algunos trazos") pero en las
    ' lineas las lineas verticales no salen, sin embargo con el metodo .NET salen.

    Public Sub DrawLine(ByVal iniPoint As Point2D, ByVal endPoint As Point2D)
        ' 2D points are lifted to Z = 0 so all drawing goes through the single 3D mapping.
        DrawLine(New Point3D(iniPoint.X, iniPoint.Y, 0), New Point3D(endPoint.X, endPoint.Y, 0))
    End Sub

    Public Sub DrawLine(ByVal iniPoint As Point3D, ByVal endPoint As Point3D)

        Dim X1, Y1, X2, Y2 As Single
        Dim PPS As POINTAPI

        From3DTo2D(iniPoint, X1, Y1)
        From3DTo2D(endPoint, X2, Y2)
        If _useAPIWin32 Then
            ' MoveToEx sets the DC's current position; the old position goes into PPS, which is
            ' not used. The Single coordinates are rounded to whole device units when passed.
            MoveToEx(_hDC, X1, Y1, PPS)
            LineTo(_hDC, X2, Y2)
        Else
            ' The top of the pen stack is the current pen.
            _graphics.DrawLine(_pens(_pens.Length - 1), X1, Y1, X2, Y2)
        End If

    End Sub

    ''' <summary>
    ''' Each Polyline and Polygon overload only converts its input into a Point3D array and forwards
    ''' it, so the mapping and drawing logic lives in the private DrawPolygon.
    ''' </summary>
    Public Sub DrawPolyline(ByVal ps As Point2Ds)
        Dim i As Integer
        Dim p(ps.Count - 1) As Point3D
        For i = 0 To ps.Count - 1
            p(i) = New Point3D(ps(i).X, ps(i).Y, 0)
        Next i
        DrawPolyline(p)
    End Sub

    Public Sub DrawPolyline(ByVal p() As Point2D)
        Dim i As Integer
        Dim ps(p.Length - 1) As Point3D
        For i = 0 To p.Length - 1
            ps(i) = New Point3D(p(i).X, p(i).Y, 0)
        Next i
        DrawPolyline(ps)
    End Sub

    Public Sub DrawPolyline(ByVal ps As Point3Ds)
        Dim i As Integer
        Dim p(ps.Count - 1) As Point3D
        For i = 0 To ps.Count - 1
            p(i) = ps(i)
        Next i
        DrawPolyline(p)
    End Sub

    Public Sub DrawPolyline(ByVal p() As Point3D)
        ' Open and unfilled, so the .NET path uses DrawLines and the Win32 path uses Polyline
        ' without a closing segment.
        DrawPolygon(p, False, False)
    End Sub

    Public Sub DrawPolygon(ByVal p() As Point2D, ByVal fill As Boolean)
        Dim i As Integer
        Dim ps(p.Length - 1) As Point3D
        For i = 0 To p.Length - 1
            ps(i) = New Point3D(p(i).X, p(i).Y, 0)
        Next i
        DrawPolygon(ps, fill)
    End Sub

    Public Sub DrawPolygon(ByVal ps As Point2Ds, ByVal fill As Boolean)
        Dim i As Integer
        Dim p(ps.Count - 1) As Point3D
        For i = 0 To ps.Count - 1
            p(i) = New Point3D(ps(i).X, ps(i).Y, 0)
        Next i
        DrawPolygon(p, fill)
    End Sub

    Public Sub DrawPolygon(ByVal p() As Point3D, ByVal fill As Boolean)
        DrawPolygon(p, True, fill)
    End Sub

    ''' <summary>
    ''' Maps each point once and stores it in both a GDI+ PointF array and a Win32 POINTAPI array;
    ''' mapping also grows _box, so every drawn vertex counts toward the published extents.
    ''' </summary>
    Private Sub DrawPolygon(ByVal p() As Point3D, ByVal closed As Boolean, ByVal fill As Boolean)

        Dim i As Integer
        Dim X, Y As Single
        Dim PS(p.Length - 1) As System.Drawing.PointF
        Dim PPSs(p.Length - 1) As POINTAPI

        For i = 0 To p.Length - 1
            From3DTo2D(p(i), X, Y)
            PS(i).X = X
            PS(i).Y = Y
            PPSs(i).x = X
            PPSs(i).y = Y
        Next i

        If _useAPIWin32 Then
            If fill Then
                ' Passing the first element ByRef hands GDI the whole contiguous array; Polygon
                ' closes the shape itself and fills with the selected brush.
                Polygon(_hDC, PPSs(0), p.Length)
            Else
                ' Polyline does not close the shape, so a closed outline needs the extra
                ' last-to-first segment below.
                Polyline(_hDC, PPSs(0), PPSs.Length)
                If closed Then
                    ' The last argument only receives the previous position; PPSs(1) serves as
                    ' scratch because Polyline has already consumed the array.
                    MoveToEx(_hDC, PPSs(PPSs.Length - 1).x, PPSs(PPSs.Length - 1).y, PPSs(1))
                    LineTo(_hDC, PPSs(0).x, PPSs(0).y)
                End If
            End If
        Else
            ' In .NET mode fill only counts when the shape is closed; an open shape is always
            ' drawn with DrawLines.
            If closed Then
                If fill Then
                    _graphics.FillPolygon(_brushes(_brushes.Length - 1), PS)
                Else
                    _graphics.DrawPolygon(_pens(_pens.Length - 1), PS)
                End If
            Else
                _graphics.DrawLines(_pens(_pens.Length - 1), PS)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Any two opposite corners work: the four corners go in order p1, (p2.X, p1.Y), p2, (p1.X,
    ''' p2.Y), and the polygon is closed.
    ''' </summary>
    Public Sub DrawRectangle(ByVal p1 As Point2D, ByVal p2 As Point2D, ByVal fill As Boolean)
        Dim a(3) As Point2D
        a(0) = New Point2D(p1.X, p1.Y)
        a(1) = New Point2D(p2.X, p1.Y)
        a(2) = New Point2D(p2.X, p2.Y)
        a(3) = New Point2D(p1.X, p2.Y)
        DrawPolygon(a, fill)
    End Sub

    ''' <summary>
    ''' Approximates an axis-aligned ellipse with 101 vertices. For example p1 = (0, 0) and p2 = (4,
    ''' 2) give c = (2, 1) from Geom.PointMiddle, dx = 2 and dy = 1.
    ''' </summary>
    Public Sub DrawEllipse(ByVal p1 As Point2D, ByVal p2 As Point2D, ByVal fill As Boolean)

        Dim c As Point2D
        c = Geom.PointMiddle(p1, p2)
        Dim dx As Double = System.Math.Abs(p1.X - c.X)
        Dim dy As Double = System.Math.Abs(p1.Y - c.Y)

        Dim i As Integer
        Dim a As Double
        ' The first and last of the 101 points both fall at angle 0 (i = 0 and i = 100), so the
        ' outline closes without a gap.
        Dim a2(100) As Point2D

        For i = 0 To 100
            a = 2.0 * System.Math.PI * i / 100.0
            a2(i) = New Point2D(c.X + dx * System.Math.Cos(a), c.Y + dy * System.Math.Sin(a))
        Next i

        DrawPolygon(a2, fill)

    End Sub

#End Region

#Region "DRAWING TEXT METHODS"

    Public Sub DrawText(ByVal p As Point2D, ByVal text As String)
        DrawText(New Point3D(p.X, p.Y, 0), text)
    End Sub

    Public Sub DrawText(ByVal p As Point3D, ByVal text As String)

        Dim X, Y As Single
        Dim PS As SizeF

        From3DTo2D(p, X, Y)

        If _useAPIWin32 Then
            ' The Win32 path grows _box only by the anchor point mapped above, not by the text
            ' size.
            TextOut(_hDC, X, Y, text, text.Length)
        Else
            ' Measured in device units with the current font, so the far corner is known for the
            ' box update below.
            PS = _graphics.MeasureString(text, _fonts(_fonts.Length - 1))

            ' The anchor is the top-left of the text; the current font angle is not applied in
            ' this overload.
            _graphics.DrawString(text, _fonts(_fonts.Length - 1), _brushes(_brushes.Length - 1), X, Y)

            ' The box grows to the far corner of the measured text, taken back from device units
            ' into the box's own coordinates.
            Dim bx, by As Double
            FromBoundingAreaTo2D(X + PS.Width, Y + PS.Height, bx, by)
            _box.Update(bx, If(_useBoundingArea, by, -by))
        End If

    End Sub

    Public Sub DrawText(ByVal p As Point2D, ByVal text As String, ByVal format As System.Drawing.StringFormat)
        DrawText(New Point3D(p.X, p.Y, 0), text, format)
    End Sub

    ''' <summary>
    ''' The Win32 path ignores the format and draws as the plain overload does. In .NET mode the
    ''' text becomes an outline path that can be rotated by the current font angle in degrees around
    ''' the anchor.
    ''' </summary>
    Public Sub DrawText(ByVal p As Point3D, ByVal text As String, ByVal format As System.Drawing.StringFormat)

        Dim X, Y As Single

        If _useAPIWin32 Then
            DrawText(p, text)
        Else
            Dim path As Drawing2D.GraphicsPath
            Dim matrix As New Drawing2D.Matrix()
            path = New Drawing2D.GraphicsPath(System.Drawing.Drawing2D.FillMode.Winding)

            From3DTo2D(p, X, Y)
            Dim fontOrigin As New System.Drawing.PointF(X, Y)
            With _fonts(_fonts.Length - 1)
                path.AddString(text, .FontFamily, .Style, .Size, fontOrigin, format)
                ' _fonts.Length indexes _fontAngles too, which is valid because the two arrays
                ' always have the same length.
                matrix.RotateAt(_fontAngles(_fonts.Length - 1), fontOrigin)
            End With
            path.Transform(matrix)
            ' Filling the path with the top brush draws the glyphs; this overload grows _box only
            ' by the anchor point.
            _graphics.FillPath(_brushes(_brushes.Length - 1), path)
            path.Dispose()
            matrix.Dispose()
        End If

    End Sub

    Public Function MeasureString(ByVal text As String) As Point2D

        Dim PS As SizeF

        If _useAPIWin32 Then
            ' Win32 mode estimates instead of measuring: width is 0.75 per character times the
            ' font height. For example, 4 characters at size 10 give (30, 10).
            Return New Point2D(0.75 * text.Length * _fontSizes(_fontSizes.Length - 1), _fontSizes(_fontSizes.Length - 1))
        Else
            PS = _graphics.MeasureString(text, _fonts(_fonts.Length - 1))
            Return New Point2D(PS.Width, PS.Height)
        End If

    End Function

#End Region

#Region "PUSH / POP METHODS"

    Public Sub PushBrush(ByVal foreColor As System.Drawing.Color)
        ' Solid brush: the Nothing back color becomes an empty Color, which the solid path never
        ' reads.
        PushBrush(0, foreColor, Nothing)
    End Sub

    ''' <summary>
    ''' Code 0 gives a solid brush and any other code a hatch brush. In Win32 mode the code goes
    ''' straight to CreateHatchBrush, while in .NET mode it goes through GDIToGDIPlusBrushStyle.
    ''' </summary>
    Public Sub PushBrush(ByVal code As Integer, ByVal foreColor As System.Drawing.Color, ByVal backColor As System.Drawing.Color)

        Dim brush, hBrush As IntPtr
        Dim nBrush As System.Drawing.Brush

        If _useAPIWin32 Then

            If code = 0 Then
                brush = CreateSolidBrush(System.Drawing.ColorTranslator.ToWin32(foreColor))
            Else
                brush = CreateHatchBrush(code, System.Drawing.ColorTranslator.ToWin32(foreColor))
            End If

            ' The handle of the previously selected brush is not kept here because it already sits
            ' one slot below in _hBrushes.
            hBrush = SelectObject(_hDC, brush)
            ' si ya se tenian pushed
            If _hBrushes Is Nothing Then
                ReDim _hBrushes(0)
            Else
                ' ReDim takes an upper bound, so passing the current Length adds exactly one slot
                ' for the new top.
                ReDim Preserve _hBrushes(_hBrushes.Length)
            End If
            _hBrushes(_hBrushes.Length - 1) = brush

        Else

            If code = 0 Then
                nBrush = New System.Drawing.SolidBrush(foreColor)
            Else
                nBrush = New System.Drawing.Drawing2D.HatchBrush(GDIToGDIPlusBrushStyle(code), foreColor, backColor)
            End If
            ' si ya se tenian pushed 
            If _brushes Is Nothing Then
                ReDim _brushes(0)
            Else
                ReDim Preserve _brushes(_brushes.Length)
            End If
            _brushes(_brushes.Length - 1) = nBrush

        End If

    End Sub

    ''' <summary>
    ''' Expects at least one push above the base entry from Initialize.
    ''' </summary>
    Public Sub PopBrush()

        Dim hPrevBrush, hBrush As IntPtr
        Dim prevBrush As System.Drawing.Brush = Nothing

        If _useAPIWin32 Then

            If _hBrushes.Length >= 2 Then
                hPrevBrush = _hBrushes(_hBrushes.Length - 2)
                hBrush = _hBrushes(_hBrushes.Length - 1)
            End If
            ' Reselecting the entry below releases the top brush from the DC before DeleteObject,
            ' since a selected GDI object should not be deleted.
            SelectObject(_hDC, hPrevBrush)
            DeleteObject(hBrush)
            ' An upper bound of Length - 2 leaves one element fewer, for example 3 entries become
            ' 2.
            ReDim Preserve _hBrushes(_hBrushes.Length - 2)

        Else

            If _brushes.Length >= 2 Then
                ' Despite its name, prevBrush takes the top brush, the one being removed and
                ' disposed.
                prevBrush = _brushes(_brushes.Length - 1)
            End If
            prevBrush.Dispose()
            ReDim Preserve _brushes(_brushes.Length - 2)

        End If

    End Sub

    ''' <summary>
    ''' GDI codes 0 to 5 equal the GDI+ hatch styles. Any other code returns HatchStyle value
    ''' 0.
    ''' </summary>
    Public Shared Function GDIToGDIPlusBrushStyle(ByVal code As Integer) As System.Drawing.Drawing2D.HatchStyle
        Select Case code
            Case HS_VERTICAL To HS_DIAGCROSS
                Return CType(code, System.Drawing.Drawing2D.HatchStyle)
        End Select
    End Function

    Public Sub PushPen(ByVal foreColor As System.Drawing.Color, ByVal width As Integer)
        ' Solid pen; the back color is only read for hatched pens.
        PushPen(0, foreColor, Nothing, width)
    End Sub

    Public Sub PushPen(ByVal code As Integer, ByVal foreColor As System.Drawing.Color, ByVal backColor As System.Drawing.Color, ByVal width As Integer)

        Dim pen, hPen As IntPtr
        Dim nPen As Drawing.Pen
        Dim nBrush As System.Drawing.Brush

        If _useAPIWin32 Then

            ' In Win32 mode code is a PS_ pen style, while in .NET mode the same number chooses
            ' between a solid and a hatch brush, so one code means different things in the two
            ' modes.
            pen = CreatePen(code, width, System.Drawing.ColorTranslator.ToWin32(foreColor))
            hPen = SelectObject(_hDC, pen)
            ' si ya se tenian pushed
            If _hPens Is Nothing Then
                ' The first push makes two slots so the DC's original pen sits at index 0 and can
                ' be restored on pop or in Terminate.
                ReDim _hPens(1)
                _hPens(0) = hPen
            Else
                ReDim Preserve _hPens(_hPens.Length)
            End If
            _hPens(_hPens.Length - 1) = pen

        Else

            If code = 0 Then
                nBrush = New System.Drawing.SolidBrush(foreColor)
            Else
                nBrush = New System.Drawing.Drawing2D.HatchBrush(GDIToGDIPlusBrushStyle(code), foreColor, backColor)
            End If
            ' The pen draws with its brush, so the brush is kept in _penBrushes and disposed
            ' together with the pen on pop.
            nPen = New Drawing.Pen(nBrush, width)
            ' si ya se tenian pushed 
            If _pens Is Nothing Then
                ReDim _pens(0)
                ReDim _penBrushes(0)
            Else
                ReDim Preserve _pens(_pens.Length)
                ReDim Preserve _penBrushes(_penBrushes.Length)
            End If
            _pens(_pens.Length - 1) = nPen
            _penBrushes(_penBrushes.Length - 1) = nBrush

        End If

    End Sub

    ''' <summary>
    ''' Expects at least one push above the base entry; the Win32 stack gets that base slot on the
    ''' first PushPen.
    ''' </summary>
    Public Sub PopPen()

        Dim prevHPen, hPen As IntPtr
        Dim prevPen As System.Drawing.Pen
        Dim prevBrush As System.Drawing.Brush
        prevPen = Nothing
        prevBrush = Nothing

        If _useAPIWin32 Then

            If _hPens.Length >= 2 Then
                prevHPen = _hPens(_hPens.Length - 2)
                hPen = _hPens(_hPens.Length - 1)
            End If
            ' Selects the entry below before deleting the top, so the DC never holds a deleted
            ' pen.
            SelectObject(_hDC, prevHPen)
            DeleteObject(hPen)
            ReDim Preserve _hPens(_hPens.Length - 2)

        Else

            If _pens.Length >= 2 Then
                ' prevPen and prevBrush take the top pen and its brush, which are disposed and
                ' dropped.
                prevPen = _pens(_pens.Length - 1)
            End If
            If _penBrushes.Length >= 2 Then
                prevBrush = _penBrushes(_penBrushes.Length - 1)
            End If

            prevPen.Dispose()
            prevBrush.Dispose()
            ReDim Preserve _pens(_pens.Length - 2)
            ReDim Preserve _penBrushes(_penBrushes.Length - 2)

        End If

    End Sub

    ''' <summary>
    ''' The angle is in degrees: Win32 stores it as lfEscapement in tenths (30 becomes 300), and
    ''' .NET keeps it in _fontAngles for the rotated DrawText overload.
    ''' </summary>
    Public Sub PushFont(ByVal faceName As String, ByVal fontSize As Double, ByVal angle As Double)

        Dim i As Integer
        Dim font, hFont As IntPtr
        Dim nFont As System.Drawing.Font
        Dim lfFaceName(LF_FACESIZE - 1) As Char
        Dim lf As LOGFONT

        If _useAPIWin32 Then

            ' The loop copies only the name's characters, leaving the rest of the 32-char array at
            ' its default zero value.
            For i = 0 To faceName.Length - 1
                If i < faceName.Length Then
                    lfFaceName(i) = faceName.Substring(i, 1)
                Else
                    lfFaceName(i) = Chr(0)
                End If
            Next i
            lf.lfFaceName = lfFaceName
            lf.lfHeight = CInt(fontSize)
            lf.lfUnderline = 0 ' no subrayado
            lf.lfStrikeOut = 0
            lf.lfWeight = 0
            lf.lfItalic = 0
            lf.lfEscapement = CInt(10.0 * angle)
            lf.lfCharSet = 0  ' ANSI_CHARSET

            font = CreateFontIndirect(lf)
            hFont = SelectObject(_hDC, font)
            ' si ya se tenian pushed
            If _hFonts Is Nothing Then
                ReDim _hFonts(0)
                ReDim _fontSizes(0)
            Else
                ReDim Preserve _hFonts(_hFonts.Length)
                ReDim Preserve _fontSizes(_fontSizes.Length)
            End If
            _hFonts(_hFonts.Length - 1) = font
            _fontSizes(_fontSizes.Length - 1) = fontSize

        Else

            ' The .NET font uses the given size in points; the angle is stored separately because
            ' Font itself carries no rotation.
            nFont = New System.Drawing.Font(faceName, fontSize)
            ' si ya se tenian pushed
            If _fonts Is Nothing Then
                ReDim _fonts(0)
                ReDim _fontAngles(0)
            Else
                ReDim Preserve _fonts(_fonts.Length)
                ReDim Preserve _fontAngles(_fontAngles.Length)
            End If
            _fonts(_fonts.Length - 1) = nFont
            _fontAngles(_fontAngles.Length - 1) = angle

        End If

    End Sub

    ''' <summary>
    ''' Expects at least one push above the base entry from Initialize; the size and angle stacks
    ''' shrink together with their font stacks.
    ''' </summary>
    Public Sub PopFont()

        Dim prevHFont, hFont As IntPtr
        Dim prevNFont As System.Drawing.Font
        prevNFont = Nothing

        If _useAPIWin32 Then

            If _hFonts.Length >= 2 Then
                prevHFont = _hFonts(_hFonts.Length - 2)
                hFont = _hFonts(_hFonts.Length - 1)
            End If
            ' Reselects the font below first so the deleted font is no longer selected in the DC.
            SelectObject(_hDC, prevHFont)
            DeleteObject(hFont)
            ReDim Preserve _hFonts(_hFonts.Length - 2)
            ReDim Preserve _fontSizes(_fontSizes.Length - 2)

        Else

            If _fonts.Length >= 2 Then
                ' prevNFont takes the top font, which is disposed and removed.
                prevNFont = _fonts(_fonts.Length - 1)
            End If

            prevNFont.Dispose()
            ReDim Preserve _fonts(_fonts.Length - 2)
            ReDim Preserve _fontAngles(_fontAngles.Length - 2)

        End If

    End Sub

#End Region

#Region "COORDINATE SYSTEM CONVERTION METHODS"

    ''' <summary>
    ''' Transforms p into local coordinates, then shifts by LastBox's Min. Without a bounding area Y
    ''' is negated to match device Y growing downward. For example, with Min = (-5, -3) and local
    ''' point (2, 4), xc = 7, yc = -4 - (-3) = -1, and _box grows by (2, -4).
    ''' </summary>
    Public Sub From3DTo2D(ByVal p As Point3D, ByRef x As Single, ByRef y As Single)
        Dim tmp As Point3D = _trans.PointLocal(p)
        Dim xc As Double = tmp.X - _lastBox.Min.X
        Dim yc As Double
        If _useBoundingArea Then
            ' _box records the point with the same Y sign used for yc, so the extents published
            ' later match the offsets the next pass subtracts.
            _box.Update(tmp.X, tmp.Y)
            yc = tmp.Y - _lastBox.Min.Y
        Else
            _box.Update(tmp.X, -tmp.Y)
            yc = -tmp.Y - _lastBox.Min.Y
        End If
        From2DToBoundingArea(xc, yc, x, y)
    End Sub

    ''' <summary>
    ''' Exact inverse of From2DToBoundingArea followed by the shift in From3DTo2D, returning local
    ''' coordinates in the same Y sign that From3DTo2D stores in _box, except for the final negation
    ''' in the unscaled branch.
    ''' </summary>
    Public Sub FromBoundingAreaTo2D(ByVal xba As Single, ByVal yba As Single, ByRef x As Double, ByRef y As Double)
        If _useBoundingArea Then
            x = ((xba - _boundingArea.Left) / _ratioX) + _lastBox.Min.X
            y = ((_boundingArea.Bottom - yba) / _ratioY) + _lastBox.Min.Y
        Else
            x = xba + _lastBox.Min.X
            ' Undoes yba = -y - Min.Y, giving back the local Y before it was negated.
            y = -yba - _lastBox.Min.Y
        End If
    End Sub

    ''' <summary>
    ''' With a bounding area, x grows right from its left edge and y grows up from its bottom edge,
    ''' both scaled. For example, Left = 100, Bottom = 400, ratios of 2 and (x, y) = (7, 1) give
    ''' (114, 398).
    ''' </summary>
    Public Sub From2DToBoundingArea(ByVal x As Double, ByVal y As Double, ByRef xba As Single, ByRef yba As Single)
        If _useBoundingArea Then
            xba = _boundingArea.Left + x * _ratioX
            yba = _boundingArea.Bottom - y * _ratioY
        Else
            xba = x
            yba = y
        End If
    End Sub

#End Region

    ' ---
    ' API Win32 definitions 
    ' ---

#Region "WIN32API DEFINITIONS AND STRUCTURES"

    ''' <summary>
    ''' Sequential layout with Pack 1 follows the field order GDI expects: five Integers, eight
    ''' Bytes, then the face name array.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure LOGFONT
        Dim lfHeight As Integer
        Dim lfWidth As Integer
        Dim lfEscapement As Integer
        Dim lfOrientation As Integer
        Dim lfWeight As Integer
        Dim lfItalic As Byte
        Dim lfUnderline As Byte
        Dim lfStrikeOut As Byte
        Dim lfCharSet As Byte
        Dim lfOutPrecision As Byte
        Dim lfClipPrecision As Byte
        Dim lfQuality As Byte
        Dim lfPitchAndFamily As Byte
        ''' <summary>
        ''' SizeConst fixes the marshaled array at 32 elements, matching LF_FACESIZE; the arrays
        ''' built in Initialize and PushFont have exactly that length.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Dim lfFaceName() As Char
        'Array de 32 caracteres
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure POINTAPI
        Dim x As Int32
        Dim y As Int32
    End Structure

    Private Declare Function SelectObject Lib "gdi32" (ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
    Private Declare Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As IntPtr
    Private Declare Function LineTo Lib "gdi32" (ByVal hdc As IntPtr, ByVal x As Integer, ByVal y As Integer) As Integer
    Private Declare Function MoveToEx Lib "gdi32" (ByVal hdc As IntPtr, ByVal x As Integer, ByVal y As Integer, ByRef lpPoint As POINTAPI) As Integer
    ''' <summary>
    ''' TextOutA is the ANSI entry point, so the String is marshaled as single-byte characters and
    ''' nCount is taken from text.Length.
    ''' </summary>
    Private Declare Function TextOut Lib "gdi32" Alias "TextOutA" (ByVal hdc As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal lpString As String, ByVal nCount As Integer) As IntPtr
    Private Declare Function Polyline Lib "gdi32" Alias "Polyline" (ByVal hdc As IntPtr, ByRef lpPoint As POINTAPI, ByVal nCount As Integer) As Integer
    Private Declare Function Polygon Lib "gdi32" Alias "Polygon" (ByVal hdc As IntPtr, ByRef lpPoint As POINTAPI, ByVal nCount As Integer) As Integer
    Private Declare Function GetStockObject Lib "gdi32" (ByVal nIndex As Integer) As IntPtr
    Private Declare Function CreatePen Lib "gdi32" (ByVal nPenStyle As Integer, ByVal nWidth As Integer, ByVal crColor As Integer) As IntPtr
    Private Declare Function CreateSolidBrush Lib "gdi32" (ByVal crColor As Integer) As IntPtr
    Private Declare Function CreateHatchBrush Lib "gdi32" (ByVal nIndex As Integer, ByVal crColor As Integer) As IntPtr
    ''' <summary>
    ''' The ANSI entry point, consistent with TextOutA and the Char face name of LOGFONT.
    ''' </summary>
    Private Declare Function CreateFontIndirect Lib "gdi32" Alias "CreateFontIndirectA" (ByRef lpLogFont As LOGFONT) As IntPtr

#End Region

End Class
