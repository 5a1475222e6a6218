' Stands in for AutoCAD's .NET API (Autodesk.AutoCAD.Geometry), written from GarbeRen's callers:
' points, vectors, matrices and extents with real math.
Imports System.Globalization

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point2d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
        Public Shared Operator =(a As Point2d, b As Point2d) As Boolean
            ' Coordinates are compared exactly, unlike AutoCAD, whose Point2d equality allows for
            ' the global tolerance.
            Return a.X = b.X AndAlso a.Y = b.Y
        End Operator
        Public Shared Operator <>(a As Point2d, b As Point2d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0},{1})", X, Y)
        End Function
    End Structure

    Friend Module PlanAngle
        ''' <summary>The angle of the direction (x, y) in the XY plane, 0 to 2 pi.</summary>
        Friend Function AngleOf(x As Double, y As Double) As Double
            Dim a = Math.Atan2(y, x)
            Return If(a < 0, a + 2 * Math.PI, a)
        End Function
    End Module

    Public Structure Point3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property
        Public Function DistanceTo(pt As Point3d) As Double
            Return (pt - Me).Length
        End Function
        Public Function GetVectorTo(pt As Point3d) As Vector3d
            Return pt - Me
        End Function
        Public Function Add(v As Vector3d) As Point3d
            Return Me + v
        End Function
        Public Function Subtract(v As Vector3d) As Point3d
            Return Me - v
        End Function
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(Me)
        End Function
        Friend Function GetAsVector() As Vector3d
            Return New Vector3d(X, Y, Z)
        End Function
        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator
        Public Shared Operator -(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X - v.X, p.Y - v.Y, p.Z - v.Z)
        End Operator
        Public Shared Operator -(p As Point3d, q As Point3d) As Vector3d
            Return New Vector3d(p.X - q.X, p.Y - q.Y, p.Z - q.Z)
        End Operator
        Public Shared Operator *(m As Matrix3d, p As Point3d) As Point3d
            Return m.Apply(p)
        End Operator
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            ' Coordinates are compared exactly, unlike AutoCAD, whose Point3d equality uses
            ' IsEqualTo with the global tolerance. Two points a rounding error apart are unequal
            ' here but equal in AutoCAD.
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public Shared ReadOnly Property XAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property
        Public Function Negate() As Vector3d
            Return New Vector3d(-X, -Y, -Z)
        End Function
        Public Function GetNormal() As Vector3d
            Dim l = Length
            Return If(l = 0, Me, New Vector3d(X / l, Y / l, Z / l))
        End Function
        Public Function MultiplyBy(f As Double) As Vector3d
            Return New Vector3d(X * f, Y * f, Z * f)
        End Function
        Friend Function DotProduct(v As Vector3d) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function
        Friend Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function
        Friend Function GetPerpendicularVector() As Vector3d
            Dim n = GetNormal()
            Dim a = If(Math.Abs(n.X) < 1 / 64 AndAlso Math.Abs(n.Y) < 1 / 64, YAxis, ZAxis)
            Return a.CrossProduct(n).GetNormal()
        End Function
        Public Function TransformBy(m As Matrix3d) As Vector3d
            Return m.Apply(Me)
        End Function
        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d) As Vector3d
            Return a.Negate()
        End Operator
        Public Shared Operator *(a As Vector3d, f As Double) As Vector3d
            Return a.MultiplyBy(f)
        End Operator
        Public Shared Operator *(f As Double, a As Vector3d) As Vector3d
            Return a.MultiplyBy(f)
        End Operator
        Public Shared Operator /(a As Vector3d, f As Double) As Vector3d
            Return a.MultiplyBy(1 / f)
        End Operator
        Public Shared Operator *(m As Matrix3d, v As Vector3d) As Vector3d
            Return m.Apply(v)
        End Operator
        Public Shared Operator =(a As Vector3d, b As Vector3d) As Boolean
            ' Components are compared exactly, unlike AutoCAD, whose Vector3d equality allows for
            ' the global tolerance.
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Vector3d, b As Vector3d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    ''' <summary>A 4x4 affine matrix, row-major; points are columns (m * p).</summary>
    Public Structure Matrix3d
        Private _m As Double()

        Friend Sub New(m As Double())
            _m = m
        End Sub

        Private ReadOnly Property M As Double()
            Get
                If _m Is Nothing Then Return IdentityArray()
                Return _m
            End Get
        End Property

        Private Shared Function IdentityArray() As Double()
            Return New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1}
        End Function


        Friend Function Apply(p As Point3d) As Point3d
            Dim a = M
            Return New Point3d(a(0) * p.X + a(1) * p.Y + a(2) * p.Z + a(3),
                               a(4) * p.X + a(5) * p.Y + a(6) * p.Z + a(7),
                               a(8) * p.X + a(9) * p.Y + a(10) * p.Z + a(11))
        End Function

        Friend Function Apply(v As Vector3d) As Vector3d
            Dim a = M
            Return New Vector3d(a(0) * v.X + a(1) * v.Y + a(2) * v.Z,
                                a(4) * v.X + a(5) * v.Y + a(6) * v.Z,
                                a(8) * v.X + a(9) * v.Y + a(10) * v.Z)
        End Function

        ''' <summary>Uniform scale of the matrix (length of the image of a unit vector).</summary>
        Friend ReadOnly Property ScaleFactor As Double
            Get
                Return Apply(Vector3d.XAxis).Length
            End Get
        End Property

        ''' <summary>True when the matrix reverses orientation (a mirror).</summary>
        Friend ReadOnly Property IsMirroring As Boolean
            Get
                Dim a = M
                Dim det = a(0) * (a(5) * a(10) - a(6) * a(9)) - a(1) * (a(4) * a(10) - a(6) * a(8)) + a(2) * (a(4) * a(9) - a(5) * a(8))
                Return det < 0
            End Get
        End Property

        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim x = a.M, y = b.M
            Dim r(15) As Double
            For i = 0 To 3
                For j = 0 To 3
                    Dim s As Double = 0
                    For k = 0 To 3
                        s += x(i * 4 + k) * y(k * 4 + j)
                    Next
                    r(i * 4 + j) = s
                Next
            Next
            Return New Matrix3d(r)
        End Operator

        Public Function PreMultiplyBy(left As Matrix3d) As Matrix3d
            Return left * Me
        End Function


        Public Function Inverse() As Matrix3d
            ' Gauss-Jordan on the 4x4
            Dim a = CType(M.Clone(), Double())
            Dim inv = IdentityArray()
            For c = 0 To 3
                Dim piv = c
                For r = c + 1 To 3
                    If Math.Abs(a(r * 4 + c)) > Math.Abs(a(piv * 4 + c)) Then piv = r
                Next
                If a(piv * 4 + c) = 0 Then Throw New InvalidOperationException("Matrix is singular.")
                For k = 0 To 3
                    Dim t = a(c * 4 + k) : a(c * 4 + k) = a(piv * 4 + k) : a(piv * 4 + k) = t
                    t = inv(c * 4 + k) : inv(c * 4 + k) = inv(piv * 4 + k) : inv(piv * 4 + k) = t
                Next
                Dim d = a(c * 4 + c)
                For k = 0 To 3
                    a(c * 4 + k) /= d
                    inv(c * 4 + k) /= d
                Next
                For r = 0 To 3
                    If r <> c Then
                        Dim f = a(r * 4 + c)
                        For k = 0 To 3
                            a(r * 4 + k) -= f * a(c * 4 + k)
                            inv(r * 4 + k) -= f * inv(c * 4 + k)
                        Next
                    End If
                Next
            Next
            Return New Matrix3d(inv)
        End Function

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z, 0, 0, 0, 1})
        End Function

        Friend Shared Function Scaling(factor As Double, center As Point3d) As Matrix3d
            Dim c = center.GetAsVector()
            Return New Matrix3d(New Double() {factor, 0, 0, c.X * (1 - factor), 0, factor, 0, c.Y * (1 - factor), 0, 0, factor, c.Z * (1 - factor), 0, 0, 0, 1})
        End Function

        ''' <summary>Rotation by angle (counter-clockwise, right hand) about the axis through center.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim u = axis.GetNormal()
            Dim c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c
            Dim r As New Matrix3d(New Double() {
                t * u.X * u.X + c, t * u.X * u.Y - s * u.Z, t * u.X * u.Z + s * u.Y, 0,
                t * u.X * u.Y + s * u.Z, t * u.Y * u.Y + c, t * u.Y * u.Z - s * u.X, 0,
                t * u.X * u.Z - s * u.Y, t * u.Y * u.Z + s * u.X, t * u.Z * u.Z + c, 0,
                0, 0, 0, 1})
            Dim cv = center.GetAsVector()
            Return Displacement(cv) * r * Displacement(cv.Negate())
        End Function

        ''' <summary>Reflection in the plane.</summary>
        Friend Shared Function Mirroring(pl As Plane) As Matrix3d
            Dim n = pl.Normal.GetNormal()
            Dim d = pl.PointOnPlane.GetAsVector().DotProduct(n)
            Return New Matrix3d(New Double() {
                1 - 2 * n.X * n.X, -2 * n.X * n.Y, -2 * n.X * n.Z, 2 * d * n.X,
                -2 * n.X * n.Y, 1 - 2 * n.Y * n.Y, -2 * n.Y * n.Z, 2 * d * n.Y,
                -2 * n.X * n.Z, -2 * n.Y * n.Z, 1 - 2 * n.Z * n.Z, 2 * d * n.Z,
                0, 0, 0, 1})
        End Function

        ''' <summary>Reflection in the vertical plane through the line (a mirror line drawn in plan).</summary>
        Public Shared Function Mirroring(line As Line3d) As Matrix3d
            Dim dir = line.Direction
            Dim n = dir.CrossProduct(Vector3d.ZAxis)
            If n.Length = 0 Then n = dir.GetPerpendicularVector()
            Return Mirroring(New Plane(line.StartPoint, n))
        End Function

        ''' <summary>Maps the plane's own coordinates (x, y along its axes, z along its normal) to world coordinates.</summary>
        Public Shared Function PlaneToWorld(normal As Vector3d) As Matrix3d
            Return PlaneToWorld(New Plane(Point3d.Origin, normal))
        End Function

        Friend Shared Function PlaneToWorld(pl As Plane) As Matrix3d
            Dim ax = pl.Axes()
            Dim xa = ax.Item1, ya = ax.Item2, za = pl.Normal.GetNormal(), o = pl.PointOnPlane
            Return New Matrix3d(New Double() {xa.X, ya.X, za.X, o.X, xa.Y, ya.Y, za.Y, o.Y, xa.Z, ya.Z, za.Z, o.Z, 0, 0, 0, 1})
        End Function


        Public Shared Operator =(a As Matrix3d, b As Matrix3d) As Boolean
            Dim x = a.M, y = b.M
            For i = 0 To 15
                ' All sixteen entries must match exactly here. AutoCAD's Matrix3d equality
                ' compares within the global tolerance.
                If x(i) <> y(i) Then Return False
            Next
            Return True
        End Operator
        Public Shared Operator <>(a As Matrix3d, b As Matrix3d) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return String.Join(",", M.Select(Function(d) d.ToString("R", CultureInfo.InvariantCulture)))
        End Function

        Friend Shared Function Parse(s As String) As Matrix3d
            Return New Matrix3d(s.Split(","c).Select(Function(t) Double.Parse(t, CultureInfo.InvariantCulture)).ToArray())
        End Function
    End Structure

    Public Structure Extents3d
        Private _min As Point3d
        Private _max As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            _min = min
            _max = max
        End Sub
        Public ReadOnly Property MinPoint As Point3d
            Get
                Return _min
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return _max
            End Get
        End Property
        Friend Sub AddPoint(p As Point3d)
            _min = New Point3d(Math.Min(_min.X, p.X), Math.Min(_min.Y, p.Y), Math.Min(_min.Z, p.Z))
            _max = New Point3d(Math.Max(_max.X, p.X), Math.Max(_max.Y, p.Y), Math.Max(_max.Z, p.Z))
        End Sub
        Public Sub AddExtents(e As Extents3d)
            AddPoint(e.MinPoint)
            AddPoint(e.MaxPoint)
        End Sub
        ''' <summary>Transforms the eight corners and takes their box.</summary>
        Public Sub TransformBy(m As Matrix3d)
            Dim a = _min, b = _max
            Dim first = True
            For Each x In {a.X, b.X}
                For Each y In {a.Y, b.Y}
                    For Each z In {a.Z, b.Z}
                        Dim p = m.Apply(New Point3d(x, y, z))
                        If first Then
                            _min = p : _max = p : first = False
                        Else
                            AddPoint(p)
                        End If
                    Next
                Next
            Next
        End Sub
        ''' <summary>The box of a set of points.</summary>
        Friend Shared Function Of_(pts As IEnumerable(Of Point3d)) As Extents3d
            Dim first = True
            Dim e As Extents3d
            For Each p In pts
                If first Then
                    e = New Extents3d(p, p) : first = False
                Else
                    e.AddPoint(p)
                End If
            Next
            Return e
        End Function
    End Structure

    Public Class Plane
        Public Sub New(origin As Point3d, normal As Vector3d)
            PointOnPlane = origin
            Me.Normal = normal.GetNormal()
        End Sub
        Public ReadOnly Property PointOnPlane As Point3d
        Public ReadOnly Property Normal As Vector3d

        ''' <summary>The plane's own x and y axes (arbitrary axis rule).</summary>
        Friend Function Axes() As Tuple(Of Vector3d, Vector3d)
            Dim n = Normal
            Dim xa As Vector3d
            If Math.Abs(n.X) < 1 / 64 AndAlso Math.Abs(n.Y) < 1 / 64 Then
                xa = Vector3d.YAxis.CrossProduct(n).GetNormal()
            Else
                xa = Vector3d.ZAxis.CrossProduct(n).GetNormal()
            End If
            Return Tuple.Create(xa, n.CrossProduct(xa).GetNormal())
        End Function

        ''' <summary>The line where two planes meet; Nothing when they are parallel.</summary>
        Public Function IntersectWith(other As Plane) As Line3d
            Dim dir = Normal.CrossProduct(other.Normal)
            If dir.Length <= 0.0000000001 Then Return Nothing
            Dim d1 = Normal.DotProduct(PointOnPlane.GetAsVector())
            Dim d2 = other.Normal.DotProduct(other.PointOnPlane.GetAsVector())
            ' point = (d1 * (n2 x dir) + d2 * (dir x n1)) / |dir|^2
            Dim p = (other.Normal.CrossProduct(dir) * d1 + dir.CrossProduct(Normal) * d2) / dir.DotProduct(dir)
            Dim p0 = New Point3d(p.X, p.Y, p.Z)
            Return New Line3d(p0, p0 + dir.GetNormal())
        End Function
    End Class

    Public Class Line3d
        Public Sub New(p1 As Point3d, p2 As Point3d)
            StartPoint = p1
            EndPoint = p2
        End Sub
        Public ReadOnly Property StartPoint As Point3d
        Public ReadOnly Property EndPoint As Point3d
        Public ReadOnly Property Direction As Vector3d
            Get
                Return (EndPoint - StartPoint).GetNormal()
            End Get
        End Property
        Public ReadOnly Property PointOnLine As Point3d
            Get
                Return StartPoint
            End Get
        End Property
    End Class

    ''' <summary>A circular arc through three points.</summary>
    Public Class CircularArc3d
        Implements IDisposable
        Public Sub New(p1 As Point3d, p2 As Point3d, p3 As Point3d)
            StartPoint = p1
            EndPoint = p3
            ' circumcentre in the plane of the three points
            Dim a = p1 - p3, b = p2 - p3
            Dim axb = a.CrossProduct(b)
            Dim den = 2 * axb.DotProduct(axb)
            If den = 0 Then Throw New ArgumentException("Points are collinear.")
            Dim c = (b * a.DotProduct(a) - a * b.DotProduct(b)).CrossProduct(axb) / den
            Center = p3 + c
            Radius = c.Length
            Normal = axb.GetNormal()
        End Sub
        Public ReadOnly Property StartPoint As Point3d
        Public ReadOnly Property EndPoint As Point3d
        Public ReadOnly Property Center As Point3d
        Public ReadOnly Property Radius As Double
        Public ReadOnly Property Normal As Vector3d
        ''' <summary>
        ''' Dispose does nothing in this stub. In AutoCAD, CircularArc3d wraps a native curve, and
        ''' Dispose releases it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
