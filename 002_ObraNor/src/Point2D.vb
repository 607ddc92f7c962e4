' A mutable 2D point or vector of doubles with arithmetic, length and angle queries, equality with
' tolerance, and cloning. Every mutator (X, Y, Move, Pan, Scale) first skips calls that would not
' change the coordinates. It then asks the overridable CanChange hook for permission and calls
' OnChanged after writing, so subclasses can veto or observe changes. The nested FixedPoint2D uses
' that hook to make the shared Origin, XDir and YDir read-only, by throwing from CanChange.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Diagnostics.CodeAnalysis

<Serializable(), SuppressMessage("Microsoft.Usage", "CA2231:OverloadOperatorEqualsOnOverridingValueTypeEquals")> _
<DebuggerDisplay("{X}; {Y}")> _
Public Class Point2D
   Implements ICloneable

#Region "Data"

   ''' <summary>
   ''' Protected so FixedPoint2D can set the fields in its constructor; any subclass writing them
   ''' directly bypasses CanChange and OnChanged.
   ''' </summary>
   <CLSCompliant(False)> Protected _x As Double                                               'x coordinate
   <CLSCompliant(False)> Protected _y As Double                                               'y coordinate
   ''' <summary>
   ''' Default threshold for HasLength, compared in squared form.
   ''' </summary>
   Private Const MIN_LENGTH As Double = 0.001

#End Region

#Region "Public Members"

   ''' <summary>
   ''' These are FixedPoint2D instances, so any real change throws NotSupportedException. Assigning
   ''' a value equal to the current one does nothing, because the equality test runs before
   ''' CanChange.
   ''' </summary>
   Public Shared ReadOnly Origin As Point2D = New FixedPoint2D(0, 0)
   Public Shared ReadOnly XDir As Point2D = New FixedPoint2D(1, 0)
   Public Shared ReadOnly YDir As Point2D = New FixedPoint2D(0, 1)

#End Region

#Region "Constructors"

   Public Sub New()
      _x = 0
      _y = 0
   End Sub

   Public Sub New(ByVal x As Double, ByVal y As Double)
      _x = x
      _y = y
   End Sub

   ''' <summary>
   ''' Copies through the X and Y properties, so an overridden getter on p is honoured.
   ''' </summary>
   Public Sub New(ByVal p As Point2D)
      _x = p.X
      _y = p.Y
   End Sub

   Public Sub New(ByVal p As Point3D)
      _x = p.X
      _y = p.Y
   End Sub

   Shared Operator +(ByVal a As Point2D, ByVal b As Point2D) As Point2D
      Return New Point2D(a.X + b.X, a.Y + b.Y)
   End Operator

   Shared Operator -(ByVal a As Point2D, ByVal b As Point2D) As Point2D
      Return New Point2D(a.X - b.X, a.Y - b.Y)
   End Operator

   ''' <summary>
   ''' Point times point is the dot product, a Double: (1, 2) * (3, 4) = 3 + 8 = 11.
   ''' </summary>
   Shared Operator *(ByVal a As Point2D, ByVal b As Point2D) As Double
      Return a.X * b.X + a.Y * b.Y
   End Operator

   Shared Operator *(ByVal real As Double, ByVal obj As Point2D) As Point2D
      Return New Point2D(real * obj.X, real * obj.Y)
   End Operator

   Shared Operator *(ByVal obj As Point2D, ByVal real As Double) As Point2D
      Return New Point2D(real * obj.X, real * obj.Y)
   End Operator

   ''' <summary>
   ''' Veto hook called with the proposed coordinates before any write; returning False silently
   ''' leaves the point as it is. The base class allows every change.
   ''' </summary>
   Protected Overridable Function CanChange(ByVal newX As Double, ByVal newY As Double) As Boolean
      Return True
   End Function

   Protected Overridable Sub OnChanged()
   End Sub

#End Region

#Region "Public Properties and Methods"

#Region "Position"

   Public Overridable Property X() As Double
      Get
         Return _x
      End Get

      Set(ByVal value As Double)
         ' AndAlso keeps CanChange from being consulted, and OnChanged from being raised, when the
         ' value is the same.
         If (_x <> value) AndAlso (CanChange(value, _y)) Then
            _x = value
            OnChanged()
         End If
      End Set
   End Property

   Public Overridable Property Y() As Double
      Get
         Return _y
      End Get

      Set(ByVal value As Double)
         If (_y <> value) AndAlso (CanChange(_x, value)) Then
            _y = value
            OnChanged()
         End If
      End Set
   End Property

   Public Overridable Sub Move(ByVal newX As Double, ByVal newY As Double)

      ' Both coordinates go to the hook together and are written together, so OnChanged fires once
      ' per move.
      If (_x <> newX) OrElse (_y <> newY) Then
         If (CanChange(newX, newY)) Then
            _x = newX
            _y = newY
            OnChanged()
         End If
      End If

   End Sub

   Public Overridable Sub Move(ByVal newPoint As Point2D)

      If (_x <> newPoint.X) OrElse (_y <> newPoint.Y) Then
         If (CanChange(newPoint.X, newPoint.Y)) Then
            _x = newPoint.X
            _y = newPoint.Y
            OnChanged()
         End If
      End If

   End Sub

   Public Overridable Sub Move(ByVal newPoint As Point3D)
      '---- The Z coordinate is thrown away if present ----

      If (_x <> newPoint.X) OrElse (_y <> newPoint.Y) Then
         If (CanChange(newPoint.X, newPoint.Y)) Then
            _x = newPoint.X
            _y = newPoint.Y
            OnChanged()
         End If
      End If

   End Sub

   ''' <summary>
   ''' CanChange receives the resulting position, not the offset.
   ''' </summary>
   Public Overridable Sub Pan(ByVal dX As Double, ByVal dY As Double)

      If (dX <> 0) OrElse (dY <> 0) Then
         If (CanChange(_x + dX, _y + dY)) Then
            _x += dX
            _y += dY
            OnChanged()
         End If
      End If

   End Sub

   Public Overridable Sub Pan(ByVal pan As Point2D)

      ' Reads the offset's fields directly, bypassing any overridden X and Y of the argument.
      If (pan._x <> 0) OrElse (pan._y <> 0) Then
         If (CanChange(_x + pan._x, _y + pan._y)) Then
            _x += pan._x
            _y += pan._y
            OnChanged()
         End If
      End If

   End Sub

   Public Overridable Sub Pan(ByVal pan As Point3D)
      '---- The Z coordinate is thrown away if present ----

      If (pan.X <> 0) OrElse (pan.Y <> 0) Then
         If (CanChange(_x + pan.X, _y + pan.Y)) Then
            _x += pan.X
            _y += pan.Y
            OnChanged()
         End If
      End If

   End Sub

   ''' <summary>
   ''' Scales about (0, 0). A factor of 1, or any factor applied to (0, 0), changes nothing, so even
   ''' Origin.Scale does not throw.
   ''' </summary>
   Public Overridable Sub Scale(ByVal factor As Double)

      Dim sx As Double = _x * factor
      Dim sy As Double = _y * factor

      If (_x <> sx) OrElse (_y <> sy) Then
         If (CanChange(sx, sy)) Then
            _x = sx
            _y = sy
            OnChanged()
         End If
      End If

   End Sub

   ''' <summary>
   ''' Compares squared length with the squared minimum to avoid a square root; with the default
   ''' 0.001, (0.001, 0) gives 1E-06 &gt;= 1E-06 and counts as having length.
   ''' </summary>
   Public Shared Function HasLength(ByVal x As Double, ByVal y As Double, Optional ByVal minLength As Double = MIN_LENGTH) As Boolean
      Return (x * x + y * y >= minLength * minLength)
   End Function

   Public Shared Function HasLength(ByVal p As Point2D, Optional ByVal minLength As Double = MIN_LENGTH) As Boolean
      Return HasLength(p.X, p.Y, minLength)
   End Function

   Public Function HasLength(Optional ByVal minLength As Double = MIN_LENGTH) As Boolean
      Return HasLength(_x, _y, minLength)
   End Function

   Public ReadOnly Property SquareLength() As Double
      Get
         Return _x * _x + _y * _y
      End Get
   End Property

   Public ReadOnly Property Length() As Double
      Get
         Return System.Math.Sqrt(_x * _x + _y * _y)
      End Get
   End Property

   ''' <summary>
   ''' Atan2 returns values in (-π, π], and negative results are shifted by 2π so the angle lies in
   ''' [0, 2π); (0, -1) gives -π/2, which becomes 3π/2.
   ''' </summary>
   Public ReadOnly Property PreciseAngle() As Double
      Get
         Dim phi As Double = System.Math.Atan2(_y, _x)
         If phi < 0 Then phi += 2 * System.Math.PI
         Return phi
      End Get
   End Property

   ''' <summary>
   ''' Builds an angle in [0, 2π) piecewise from Atan. If either component of Direction is below
   ''' 1E-06, the result snaps to 0, π/2, π or 3π/2. Otherwise the quadrant picks the formula, e.g.
   ''' (1, 1) gives atan(1) = π/4 and (-1, -1) gives π + π/4 = 5π/4. A result at or past 2π is
   ''' returned as 0.
   ''' </summary>
   Public ReadOnly Property Angle() As Double
      Get
         Dim phi As Double

         Dim dir As Point2D = Me.Direction
         If System.Math.Abs(dir.X) < 0.000001 Then
            If _y > 0 Then Return 0.5 * System.Math.PI
            Return 1.5 * System.Math.PI
         End If

         If System.Math.Abs(dir.Y) < 0.000001 Then
            If _x > 0 Then Return 0
            Return System.Math.PI
         End If

         If (_x * _y > 0) Then
            If _y > 0 Then
               phi = System.Math.Atan(_y / _x)
               If phi <= 0 Then Return 0
               Return phi
            Else
               Return (System.Math.PI + System.Math.Atan(_y / _x))
            End If
         ElseIf (dir.Y > 0) Then
            Return (0.5 * System.Math.PI + System.Math.Atan(-_x / _y))
         End If

         phi = 1.5 * System.Math.PI + System.Math.Atan(-_x / _y)
         If phi >= 2 * System.Math.PI Then Return 0
         Return phi

      End Get
   End Property

   Public ReadOnly Property Direction() As Point2D
      Get
         Return Geom.PointDirection(_x, _y)
      End Get
   End Property

   ''' <summary>
   ''' Rotates by 90 degrees counter-clockwise, turning (x, y) into (-y, x), so XDir.Orto has the
   ''' coordinates of YDir.
   ''' </summary>
   Public ReadOnly Property Orto() As Point2D
      Get
         Return New Point2D(-_y, _x)
      End Get
   End Property

#End Region

#Region "Misc"

   Public Overrides Function ToString() As String
      Return _x.ToString & "; " & _y.ToString
   End Function

#End Region

#Region "Equals"

   ''' <summary>
   ''' Exact comparison. The Object overload also requires the same runtime type, so
   ''' Origin.Equals(CObj(New Point2D(0, 0))) is False while Origin.Equals(New Point2D(0, 0)) is
   ''' True.
   ''' </summary>
   Public Overrides Function Equals(ByVal obj As Object) As Boolean
      Return Equals(obj, 0)
   End Function

   Public Overloads Function Equals(ByVal obj As Point2D) As Boolean
      Return Equals(obj, 0)
   End Function

   ''' <summary>
   ''' Both coordinates must differ by no more than tolerance; a Nothing argument falls through and
   ''' the function returns its default False.
   ''' </summary>
   Public Overloads Function Equals(ByVal obj As Point2D, ByVal tolerance As Double) As Boolean
      ' Note: This procedure is not overriding the Overloads that gets inherited from its base class because overriding would be redundant
      ' And more importantly cumbersome in usage when passing args.
      If (Not obj Is Nothing) Then
         With obj
            If (Not (System.Math.Abs(_x - ._x) <= tolerance)) OrElse (Not (System.Math.Abs(_y - ._y) <= tolerance)) Then Return False
         End With
         Return True
      End If
   End Function

   Public Overloads Function Equals(ByVal obj As Object, ByVal tolerance As Double) As Boolean
      If (Not obj Is Nothing) AndAlso (obj.GetType Is Me.GetType) Then Return Equals(CType(obj, Point2D), tolerance)
   End Function

#End Region

#Region "Clone"

   ''' <summary>
   ''' Always produces a plain Point2D, so cloning Origin yields a mutable copy.
   ''' </summary>
   Public Overridable Function Clone() As Point2D
      Return New Point2D(Me)
   End Function

   Protected Overridable Function ObjClone() As Object Implements System.ICloneable.Clone
      Return Clone()
   End Function

#End Region

#End Region

#Region "FixedPoint2D"

   <DebuggerDisplay("{X}; {Y}")>
   Private Class FixedPoint2D
      Inherits Point2D

      ''' <summary>
      ''' The implicit base constructor zeroes the fields first; the values are then written
      ''' directly, without passing through CanChange.
      ''' </summary>
      Public Sub New(ByVal x As Double, ByVal y As Double)
         _x = x
         _y = y
      End Sub

      ''' <summary>
      ''' Throws on every attempted change; execution reaches this only when the new coordinates
      ''' differ from the current ones.
      ''' </summary>
      Protected Overrides Function CanChange(ByVal newX As Double, ByVal newY As Double) As Boolean
         Throw New NotSupportedException
      End Function

   End Class

#End Region

End Class
