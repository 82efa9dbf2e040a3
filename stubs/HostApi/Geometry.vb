' Stand-in for the CAD host's geometry API: only the members the plug-in calls, with real math.

Namespace Autodesk.AdvanceSteel.Geometry

    ' Default tolerances (model units and radians).
    Public Module GeometryTolerances
        ''' <summary>
        ''' Points and vectors are mutable reference objects whose in-place members return Me, while
        ''' operators and copy constructors build new objects, so a value changed in place is seen
        ''' by every holder of that object. Polyline3d.GetCurves walks its vertices in order and
        ''' emits an Arc3d where the segment's starting VertexInfo has a positive radius, a center
        ''' and a normal, and a LineSeg3d otherwise, wrapping back to the first vertex when the
        ''' polyline is closed. Plane.IntersectWith and LineSeg3d.IntersectWith then test those
        ''' curves against a plane or another segment, widening each check by the distance and angle
        ''' held in a Tol. Point equality instead compares distance against the fixed gvkEpsilon.
        ''' </summary>
        Public Const gvkEpsilon As Double = 0.00000001
        Public Const gvkAngleEpsilon As Double = 0.00000001
    End Module

    ' Tolerance pair: point distance, then angle.
    Public Class Tol
        Friend ReadOnly PointTol As Double
        Friend ReadOnly AngleTol As Double

        Public Sub New(pointTolerance As Double, angleTolerance As Double)
            PointTol = Math.Max(Math.Abs(pointTolerance), 0.000000000001)
            AngleTol = Math.Max(Math.Abs(angleTolerance), 0.000000000001)
        End Sub
    End Class

    Public Class Point3d
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Sub New(other As Point3d)
            X = other.X : Y = other.Y : Z = other.Z
        End Sub

        Public Function [Set](x As Double, y As Double, z As Double) As Point3d
            Me.X = x : Me.Y = y : Me.Z = z
            Return Me
        End Function

        ' Moves this point in place.
        Public Function Add(v As Vector3d) As Point3d
            X += v.X : Y += v.Y : Z += v.Z
            Return Me
        End Function

        ' This point minus other, as a vector from other to this point.
        Public Function Subtract(other As Point3d) As Vector3d
            Return New Vector3d(X - other.X, Y - other.Y, Z - other.Z)
        End Function

        Public Function DistanceTo(other As Point3d) As Double
            Return Subtract(other).Length
        End Function

        ' Foot of the perpendicular from this point on the plane.
        Public Function OrthoProject(p As Plane) As Point3d
            Dim d As Double = Subtract(p.Origin).DotProduct(p.Normal)
            Return Me + p.Normal * -d
        End Function

        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator

        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is Nothing AndAlso b Is Nothing
            Return a.DistanceTo(b) <= gvkEpsilon
        End Operator

        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
    End Class

    ' Mutating members (Normalize, RotateBy, Negate) work in place and return Me.
    Public Class Vector3d
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Sub New(other As Vector3d)
            X = other.X : Y = other.Y : Z = other.Z
        End Sub

        ' Fresh objects each time, since callers change vectors in place.
        Public Shared ReadOnly Property kXAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property kYAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property kZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        ' A zero vector stays zero.
        Public Function Normalize() As Vector3d
            Dim l As Double = Length
            If l > 0 Then
                X /= l : Y /= l : Z /= l
            End If
            Return Me
        End Function

        Public Function Negate() As Vector3d
            X = -X : Y = -Y : Z = -Z
            Return Me
        End Function

        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function

        Friend Function DotProduct(v As Vector3d) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function

        ' Unsigned angle, 0..pi.
        Public Function GetAngleTo(v As Vector3d) As Double
            Dim l As Double = Length * v.Length
            If l = 0 Then Return 0
            Return Math.Acos(Math.Max(-1.0, Math.Min(1.0, DotProduct(v) / l)))
        End Function

        ' Rotates this vector about axis by angle (right-hand rule).
        Public Function RotateBy(angle As Double, axis As Vector3d) As Vector3d
            Dim k As Vector3d = New Vector3d(axis).Normalize()
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle)
            Dim kxv As Vector3d = k.CrossProduct(Me)
            Dim kv As Double = k.DotProduct(Me)
            Dim nx As Double = X * c + kxv.X * s + k.X * kv * (1 - c)
            Dim ny As Double = Y * c + kxv.Y * s + k.Y * kv * (1 - c)
            Dim nz As Double = Z * c + kxv.Z * s + k.Z * kv * (1 - c)
            X = nx : Y = ny : Z = nz
            Return Me
        End Function

        Public Function IsParallelTo(v As Vector3d) As Boolean
            Dim l As Double = Length * v.Length
            If l = 0 Then Return False
            Return CrossProduct(v).Length / l <= gvkAngleEpsilon
        End Function

        Public Shared Operator *(v As Vector3d, d As Double) As Vector3d
            Return New Vector3d(v.X * d, v.Y * d, v.Z * d)
        End Operator

        Public Shared Operator *(d As Double, v As Vector3d) As Vector3d
            Return New Vector3d(v.X * d, v.Y * d, v.Z * d)
        End Operator

        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
    End Class

    ' A coordinate system: origin and three axes, kept as given.
    Public Class Matrix3d
        Private m_Origin As New Point3d
        Private m_X As Vector3d = Vector3d.kXAxis
        Private m_Y As Vector3d = Vector3d.kYAxis
        Private m_Z As Vector3d = Vector3d.kZAxis

        Public Sub New()
        End Sub

        Public Sub New(other As Matrix3d)
            other.GetCoordSystem(m_Origin, m_X, m_Y, m_Z)
        End Sub

        Public Function SetCoordSystem(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d, zAxis As Vector3d) As Matrix3d
            m_Origin = New Point3d(origin)
            m_X = New Vector3d(xAxis)
            m_Y = New Vector3d(yAxis)
            m_Z = New Vector3d(zAxis)
            Return Me
        End Function

        Public Sub GetCoordSystem(ByRef origin As Point3d, ByRef xAxis As Vector3d, ByRef yAxis As Vector3d, ByRef zAxis As Vector3d)
            origin = New Point3d(m_Origin)
            xAxis = New Vector3d(m_X)
            yAxis = New Vector3d(m_Y)
            zAxis = New Vector3d(m_Z)
        End Sub
    End Class

    Public Class Point2d
        Friend ReadOnly X As Double
        Friend ReadOnly Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Class

    Public Class Vector2d
        Friend ReadOnly X As Double
        Friend ReadOnly Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Class

    ' A 2-D coordinate system (origin and two axes).
    Public Class Matrix2d
        Friend Origin As New Point2d(0, 0)
        Friend XAxis As New Vector2d(1, 0)
        Friend YAxis As New Vector2d(0, 1)

        Public Function SetCoordSystem(origin As Point2d, xAxis As Vector2d, yAxis As Vector2d) As Matrix2d
            Me.Origin = origin : Me.XAxis = xAxis : Me.YAxis = yAxis
            Return Me
        End Function
    End Class

    ' An unbounded plane through Origin with unit Normal; XAxis/YAxis span it.
    Public Class Plane
        Friend ReadOnly Origin As Point3d
        Friend ReadOnly Normal As Vector3d
        Friend ReadOnly XAxis As Vector3d
        Friend ReadOnly YAxis As Vector3d

        Public Sub New(origin As Point3d, normal As Vector3d)
            Me.Origin = New Point3d(origin)
            Me.Normal = New Vector3d(normal).Normalize()
            Dim helper As Vector3d = If(Math.Abs(Me.Normal.X) < 0.9, Vector3d.kXAxis, Vector3d.kYAxis)
            YAxis = Me.Normal.CrossProduct(helper).Normalize()
            XAxis = YAxis.CrossProduct(Me.Normal).Normalize()
        End Sub

        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            Me.Origin = New Point3d(origin)
            Me.XAxis = New Vector3d(xAxis).Normalize()
            Me.Normal = Me.XAxis.CrossProduct(yAxis).Normalize()
            Me.YAxis = Me.Normal.CrossProduct(Me.XAxis).Normalize()
        End Sub

        ' Origin and axes (X, Y, normal) as a coordinate system.
        Friend Function GetCoordSystem() As Matrix3d
            Return New Matrix3d().SetCoordSystem(Origin, XAxis, YAxis, Normal)
        End Function

        ' Crossings with a bounded segment or arc. False (and an empty array) when there are none
        ' or when the curve lies in the plane.
        Public Function IntersectWith(curve As Curve3d, ByRef points As Point3d(), tolerance As Tol) As Boolean
            Dim found As New List(Of Point3d)
            Dim arc As Arc3d = TryCast(curve, Arc3d)
            If arc IsNot Nothing Then
                Dim a As Double = arc.Radius * arc.RefAxis.DotProduct(Normal)
                Dim b As Double = arc.Radius * arc.Normal.CrossProduct(arc.RefAxis).DotProduct(Normal)
                Dim c As Double = arc.Center.Subtract(Origin).DotProduct(Normal)
                Dim rho As Double = Math.Sqrt(a * a + b * b)
                If rho > tolerance.PointTol Then
                    Dim q As Double = -c / rho
                    If Math.Abs(q) <= 1 + tolerance.PointTol / rho Then
                        q = Math.Max(-1.0, Math.Min(1.0, q))
                        Dim phi As Double = Math.Atan2(b, a)
                        Dim delta As Double = Math.Acos(q)
                        For Each t As Double In New Double() {phi + delta, phi - delta}
                            Dim tt As Double = t Mod (2 * Math.PI)
                            If tt < 0 Then tt += 2 * Math.PI
                            Dim angTol As Double = Math.Max(tolerance.AngleTol, tolerance.PointTol / arc.Radius)
                            If tt > 2 * Math.PI - angTol Then tt = 0
                            If tt <= arc.Sweep + angTol Then
                                Dim p As Point3d = arc.PointAt(tt)
                                If Not found.Any(Function(f) f.DistanceTo(p) <= tolerance.PointTol) Then found.Add(p)
                            End If
                        Next
                    End If
                End If
            ElseIf curve IsNot Nothing AndAlso curve.StartPoint IsNot Nothing AndAlso curve.EndPoint IsNot Nothing Then
                Dim d0 As Double = curve.StartPoint.Subtract(Origin).DotProduct(Normal)
                Dim d1 As Double = curve.EndPoint.Subtract(Origin).DotProduct(Normal)
                If Math.Abs(d0) <= tolerance.PointTol AndAlso Math.Abs(d1) <= tolerance.PointTol Then
                    If curve.StartPoint.DistanceTo(curve.EndPoint) <= tolerance.PointTol Then found.Add(New Point3d(curve.StartPoint))
                ElseIf Math.Abs(d0) <= tolerance.PointTol Then
                    found.Add(New Point3d(curve.StartPoint))
                ElseIf Math.Abs(d1) <= tolerance.PointTol Then
                    found.Add(New Point3d(curve.EndPoint))
                ElseIf (d0 < 0) <> (d1 < 0) Then
                    found.Add(curve.StartPoint + curve.EndPoint.Subtract(curve.StartPoint) * (d0 / (d0 - d1)))
                End If
            End If
            points = found.ToArray()
            Return found.Count > 0
        End Function
    End Class

    ' Base of the bounded curves that Polyline3d.GetCurves returns.
    Public MustInherit Class Curve3d
        Public Enum EntityType
            AdLine
            AdRay
            AdArc
        End Enum

        Friend StartPoint As Point3d
        Friend EndPoint As Point3d
        Private ReadOnly m_Kind As EntityType

        Protected Sub New(kind As EntityType)
            m_Kind = kind
        End Sub

        Public Shadows Function [GetType]() As EntityType
            Return m_Kind
        End Function

        Public Function HasStartPoint(ByRef point As Point3d) As Boolean
            If StartPoint Is Nothing Then Return False
            point = New Point3d(StartPoint)
            Return True
        End Function

        Public Function HasEndPoint(ByRef point As Point3d) As Boolean
            If EndPoint Is Nothing Then Return False
            point = New Point3d(EndPoint)
            Return True
        End Function
    End Class

    ' Straight line, finite from its start to its end point once Set.
    Public Class Line3d
        Inherits Curve3d

        Public Sub New()
            MyBase.New(EntityType.AdLine)
        End Sub

        Public Function [Set](startPoint As Point3d, endPoint As Point3d) As Line3d
            Me.StartPoint = New Point3d(startPoint)
            Me.EndPoint = New Point3d(endPoint)
            Return Me
        End Function
    End Class

    Public Class LineSeg3d
        Inherits Curve3d

        Public Sub New(startPoint As Point3d, endPoint As Point3d)
            MyBase.New(EntityType.AdLine)
            Me.StartPoint = New Point3d(startPoint)
            Me.EndPoint = New Point3d(endPoint)
        End Sub

        ' The crossing point of two (coplanar) segments, within both of them.
        Public Function IntersectWith(other As LineSeg3d, ByRef points As Point3d(), tolerance As Tol) As Boolean
            points = New Point3d() {}
            Dim d1 As Vector3d = EndPoint.Subtract(StartPoint)
            Dim d2 As Vector3d = other.EndPoint.Subtract(other.StartPoint)
            Dim r As Vector3d = StartPoint.Subtract(other.StartPoint)
            Dim a As Double = d1.DotProduct(d1), b As Double = d1.DotProduct(d2), c As Double = d2.DotProduct(d2)
            Dim d As Double = d1.DotProduct(r), e As Double = d2.DotProduct(r)
            Dim denom As Double = a * c - b * b
            If a = 0 OrElse c = 0 OrElse d1.IsParallelTo(d2) OrElse denom <= 0 Then Return False
            Dim s As Double = (b * e - c * d) / denom
            Dim t As Double = (a * e - b * d) / denom
            Dim sTol As Double = tolerance.PointTol / Math.Sqrt(a), tTol As Double = tolerance.PointTol / Math.Sqrt(c)
            If s < -sTol OrElse s > 1 + sTol OrElse t < -tTol OrElse t > 1 + tTol Then Return False
            Dim p1 As Point3d = StartPoint + d1 * s
            Dim p2 As Point3d = other.StartPoint + d2 * t
            If p1.DistanceTo(p2) > tolerance.PointTol Then Return False
            points = New Point3d() {p1}
            Return True
        End Function
    End Class

    ' Circular arc from StartPoint about Center, turning right-handed about Normal through Sweep.
    Public Class Arc3d
        Inherits Curve3d

        Friend ReadOnly Center As Point3d
        Friend ReadOnly Normal As Vector3d
        Friend ReadOnly RefAxis As Vector3d
        Friend ReadOnly Radius As Double
        Friend ReadOnly Sweep As Double

        Friend Sub New(startPoint As Point3d, endPoint As Point3d, center As Point3d, normal As Vector3d)
            MyBase.New(EntityType.AdArc)
            Me.Center = New Point3d(center)
            Me.Normal = New Vector3d(normal).Normalize()
            Dim u As Vector3d = startPoint.Subtract(center)
            u = u + Me.Normal * -u.DotProduct(Me.Normal)
            Radius = u.Length
            RefAxis = u.Normalize()
            Dim w As Vector3d = endPoint.Subtract(center)
            Dim ang As Double = Math.Atan2(RefAxis.CrossProduct(w).DotProduct(Me.Normal), RefAxis.DotProduct(w))
            If ang <= gvkAngleEpsilon Then ang += 2 * Math.PI
            Sweep = ang
            Me.StartPoint = New Point3d(startPoint)
            Me.EndPoint = New Point3d(endPoint)
        End Sub

        Friend Function PointAt(angle As Double) As Point3d
            Dim v As Vector3d = New Vector3d(RefAxis).RotateBy(angle, Normal)
            Return Center + v * Radius
        End Function
    End Class

    ' Vertex data: a radius above zero makes the segment that starts at this vertex an arc.
    Public Class VertexInfo
        Friend ReadOnly Radius As Double
        Private ReadOnly m_Center As Point3d
        Private ReadOnly m_Normal As Vector3d

        Public Sub New()
        End Sub

        Public Sub New(radius As Double, center As Point3d, normal As Vector3d)
            Me.Radius = radius
            m_Center = New Point3d(center)
            m_Normal = New Vector3d(normal)
        End Sub

        Public ReadOnly Property Center As Point3d
            Get
                Return m_Center
            End Get
        End Property

        Public ReadOnly Property Normal As Vector3d
            Get
                Return m_Normal
            End Get
        End Property
    End Class

    ' Points joined by straight segments or, where the vertex says so, arcs.
    Public Class Polyline3d
        Friend ReadOnly Vertices As Point3d()
        Private ReadOnly m_Verts As VertexInfo()
        Private ReadOnly m_Closed As Boolean

        Public Sub New(points As Point3d(), arcs As VertexInfo(), closed As Boolean, flag As Boolean)
            Vertices = points.Select(Function(p) New Point3d(p)).ToArray()
            m_Verts = If(arcs, New VertexInfo() {})
            m_Closed = closed
        End Sub

        ' One curve per segment, in order; a closed polyline adds the closing segment.
        Public Sub GetCurves(ByRef curves As Curve3d())
            Dim result As New List(Of Curve3d)
            Dim n As Integer = Vertices.Length
            Dim segments As Integer = If(m_Closed AndAlso n > 1, n, n - 1)
            For i As Integer = 0 To segments - 1
                Dim p0 As Point3d = Vertices(i)
                Dim p1 As Point3d = Vertices((i + 1) Mod n)
                Dim v As VertexInfo = If(i < m_Verts.Length, m_Verts(i), Nothing)
                If v IsNot Nothing AndAlso v.Radius > 0 AndAlso v.Center IsNot Nothing AndAlso v.Normal IsNot Nothing Then
                    result.Add(New Arc3d(p0, p1, v.Center, v.Normal))
                Else
                    result.Add(New LineSeg3d(p0, p1))
                End If
            Next
            curves = result.ToArray()
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Geometry

    ''' <summary>
    ''' AutoCAD declares Point3d as a structure, so its values are copied and never Nothing; this
    ''' stub is a class with reference semantics and carries only the three coordinates, without the
    ''' arithmetic, distance and equality members the real type offers.
    ''' </summary>
    Public Class Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Class

End Namespace
