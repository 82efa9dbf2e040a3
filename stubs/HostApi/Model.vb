' Stand-in for the CAD host's API: the model objects and the model database, written from the
' plug-in's call sites. Objects keep what they were built with so the example can print them.
Imports Autodesk.AdvanceSteel.Geometry

Namespace Autodesk.AdvanceSteel.CADLink.Database
    Public Class ObjectId
        Public ReadOnly Property Handle As Long
        Public Sub New(Handle As Long)
            Me.Handle = Handle
        End Sub
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.CADAccess
    Public Enum eBoolean
        kFalse = 0
    End Enum

    ''' <summary>Base of every model object; WriteToDb registers it in the model database.</summary>
    Public Class FilerObject
        Public Enum eFilletTypes
            kChamfer = 1
        End Enum
        Public Property Role As String
        Public Property ReprMode As Integer
        Public Property ObjectId As CADLink.Database.ObjectId
        Public Sub WriteToDb()
            If ObjectId Is Nothing Then ObjectId = DatabaseManager.Add(Me)
        End Sub
    End Class

    ''' <summary>The model database: objects by id, in the order they were written.</summary>
    Public Class DatabaseManager
        Private Shared ReadOnly s_Objects As New Dictionary(Of Long, FilerObject)
        Friend Shared Function Add(Obj As FilerObject) As CADLink.Database.ObjectId
            SyncLock s_Objects
                Dim id As New CADLink.Database.ObjectId(s_Objects.Count + 1)
                s_Objects(id.Handle) = Obj
                Return id
            End SyncLock
        End Function
        Public Shared Function Open(Id As CADLink.Database.ObjectId) As FilerObject
            If Id Is Nothing Then Return Nothing
            SyncLock s_Objects
                Dim found As FilerObject = Nothing
                s_Objects.TryGetValue(Id.Handle, found)
                Return found
            End SyncLock
        End Function
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.ConstructionTypes
    ''' <summary>An object with a body that lines can be intersected with.</summary>
    Public Class AtomicElement
        Inherits CADAccess.FilerObject
        Public Enum eStructuralMember
            kNoStructuralMember = 0
        End Enum
        Public Property StructuralMember As eStructuralMember
        ''' <summary>
        ''' This base version returns a body with no faces, so IntersectWith on it never finds a
        ''' point. In the host API, GetModeler gives the element's actual solid. Of the classes
        ''' here, only Plate overrides it.
        ''' </summary>
        Public Overridable Function GetModeler(Context As Modeler.BodyContext.eBodyContext) As Modeler.Body
            Return New Modeler.Body(New List(Of Point3d()))
        End Function
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.Modeler
    Public Class BodyContext
        Public Enum eBodyContext
            kNormal = 0
        End Enum
    End Class

    ''' <summary>A solid given by its planar faces (each an outline of points).</summary>
    Public Class Body
        Private ReadOnly m_Faces As List(Of Point3d())
        Public Sub New(Faces As List(Of Point3d()))
            m_Faces = Faces
        End Sub

        ''' <summary>Every point where the finite line crosses a face of the body.</summary>
        Public Function IntersectWith(Line As Line3d, ByRef Points As Point3d()) As Boolean
            Dim hits As New List(Of Point3d)
            Dim a As Point3d = Line.StartPoint, b As Point3d = Line.EndPoint
            For Each face In m_Faces
                Dim n As Vector3d = face(1).Subtract(face(0)).CrossProduct(face(2).Subtract(face(0)))
                Dim da As Double = n.DotProduct(a.Subtract(face(0))), db As Double = n.DotProduct(b.Subtract(face(0)))
                If da = db OrElse Math.Sign(da) = Math.Sign(db) AndAlso da <> 0 Then Continue For
                Dim t As Double = da / (da - db)
                Dim p As New Point3d(a.X + (b.X - a.X) * t, a.Y + (b.Y - a.Y) * t, a.Z + (b.Z - a.Z) * t)
                If Inside(face, n, p) AndAlso Not hits.Any(Function(h) h.DistanceTo(p) < 0.000001) Then hits.Add(p)
            Next
            Points = hits.ToArray()
            Return hits.Count > 0
        End Function

        ' The point is inside when it lies on the same side of every edge (convex faces).
        Private Shared Function Inside(Face As Point3d(), N As Vector3d, P As Point3d) As Boolean
            Dim sign As Integer = 0
            For i = 0 To Face.Length - 1
                Dim e As Vector3d = Face((i + 1) Mod Face.Length).Subtract(Face(i))
                Dim s As Double = N.DotProduct(e.CrossProduct(P.Subtract(Face(i))))
                If Math.Abs(s) < 0.000001 Then Continue For
                If sign = 0 Then sign = Math.Sign(s) Else If Math.Sign(s) <> sign Then Return False
            Next
            Return True
        End Function
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.Arrangement
    Public Class Arranger
    End Class
    Public Class RectangularArranger
        Inherits Arranger
        ''' <summary>
        ''' The position, spacings and counts are all dropped, so this arranger describes no grid.
        ''' The host's rectangular arranger lays its holes out from these values.
        ''' </summary>
        Public Sub New(Position As Matrix2d, XSpacing As Double, YSpacing As Double, XCount As Integer, YCount As Integer)
        End Sub
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.Contours
    Public Class Hole
        Public Enum eHoleType
            kRound = 1
        End Enum
        Public ReadOnly Property Diameter As Double
        Public Sub New(Diameter As Double)
            Me.Diameter = Diameter
        End Sub
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.Modelling
    Public Class Beam
        Inherits ConstructionTypes.AtomicElement
        Public Enum eEnd
            kStart = 1
            kEnd = 2
            kBoth = 3
        End Enum
        Public Enum eRefAxis
            kContourCenter = 9
        End Enum
        Public Property RefAxis As eRefAxis
        Public Property Material As String
        Public Property Note As String
        Public Property NoteUsedForNumbering As Integer
        Public ReadOnly Property ProfName As Profiles.ProfileName
        Protected m_Start As Point3d, m_End As Point3d, m_Up As Vector3d

        Protected Sub New(Profile As String, StartPoint As Point3d, EndPoint As Point3d, Up As Vector3d)
            ProfName = New Profiles.ProfileName(Profile)
            m_Start = StartPoint
            m_End = EndPoint
            m_Up = Up
        End Sub
        Public Function GetPointAtStart() As Point3d
            Return New Point3d(m_Start)
        End Function
        Public Function GetPointAtEnd() As Point3d
            Return New Point3d(m_End)
        End Function
        ''' <summary>
        ''' The feature is thrown away and the beam is left unchanged. In the host API, AddFeature
        ''' attaches the feature to the beam. Plate.AddFeature here does keep its features, in a
        ''' list.
        ''' </summary>
        Public Sub AddFeature(Feature As CADAccess.FilerObject)
        End Sub

        ''' <summary>The beam's system at its start: X along the beam, Y the up vector.</summary>
        Public ReadOnly Property CS As Matrix3d
            Get
                Return EndCS(m_Start, m_End.Subtract(m_Start))
            End Get
        End Property
        ''' <summary>An end's physical system: X points out of the beam at that end, Y is the up
        ''' vector and Z = X x Y.</summary>
        Public ReadOnly Property PhysCSStart As Matrix3d
            Get
                Return EndCS(m_Start, m_Start.Subtract(m_End))
            End Get
        End Property
        Public ReadOnly Property PhysCSEnd As Matrix3d
            Get
                Return EndCS(m_End, m_End.Subtract(m_Start))
            End Get
        End Property
        Private Function EndCS(Origin As Point3d, X As Vector3d) As Matrix3d
            X.Normalize()
            Dim z As Vector3d = X.CrossProduct(m_Up).Normalize()
            Return New Matrix3d().SetCoordSystem(New Point3d(Origin), X, z.CrossProduct(X), z)
        End Function
    End Class

    Public Class StraightBeam
        Inherits Beam
        Public Sub New(Profile As String, StartPoint As Point3d, EndPoint As Point3d, Up As Vector3d)
            MyBase.New(Profile, StartPoint, EndPoint, Up)
        End Sub
    End Class

    Public Class PolyBeam
        Inherits Beam
        Public ReadOnly Property Polyline As Polyline3d
        Public Sub New(Profile As String, Line As Polyline3d, Up As Vector3d)
            MyBase.New(Profile, Line.Vertices.First(), Line.Vertices.Last(), Up)
            Polyline = Line
        End Sub
    End Class

    Public Class BentBeam
        Inherits Beam
        Public ReadOnly Property PointOnArc As Point3d
        Public Sub New(Profile As String, Normal As Vector3d, StartPoint As Point3d, PointOnArc As Point3d, EndPoint As Point3d)
            MyBase.New(Profile, StartPoint, EndPoint, Normal)
            Me.PointOnArc = PointOnArc
        End Sub
    End Class

    Public Class PlateBase
        Inherits ConstructionTypes.AtomicElement
        Public Property Thickness As Double
    End Class

    ''' <summary>A plate: an outline in its definition plane, thickened along the plane normal.
    ''' Portioning 1 puts the body on the normal's side of the plane (the rules stack fixtures on
    ''' top of such a plate at +thickness), 0 on the other side.</summary>
    Public Class Plate
        Inherits PlateBase
        Public Property Portioning As Integer
        Public ReadOnly Property Corners As Point3d()
        Public ReadOnly Property Features As New List(Of CADAccess.FilerObject)
        Private ReadOnly m_CS As Matrix3d

        Public Sub New(DefinitionPlane As Plane, Outline As Point3d(), Thickness As Double)
            m_CS = DefinitionPlane.GetCoordSystem()
            Corners = Outline
            Me.Thickness = Thickness
        End Sub
        Public Sub New(DefinitionPlane As Plane, Centre As Point3d, Length As Double, Width As Double)
            Me.New(DefinitionPlane, Nothing, 0)
            Dim o As New Point3d, x As New Vector3d, y As New Vector3d, z As New Vector3d
            m_CS.GetCoordSystem(o, x, y, z)
            Corners = {Centre + x * (Length / 2) + y * (Width / 2), Centre + x * (-Length / 2) + y * (Width / 2),
                       Centre + x * (-Length / 2) + y * (-Width / 2), Centre + x * (Length / 2) + y * (-Width / 2)}
        End Sub
        Public Sub AddFeature(Feature As CADAccess.FilerObject)
            Features.Add(Feature)
        End Sub
        Public Function GetDefinitionPlaneCS() As Matrix3d
            Return New Matrix3d(m_CS)
        End Function
        Public Overrides Function GetModeler(Context As Modeler.BodyContext.eBodyContext) As Modeler.Body
            Dim o As New Point3d, x As New Vector3d, y As New Vector3d, z As New Vector3d
            m_CS.GetCoordSystem(o, x, y, z)
            Dim top = Corners.Select(Function(p) p + z * (Portioning * Thickness)).ToArray()
            Dim btm = Corners.Select(Function(p) p + z * ((Portioning - 1) * Thickness)).ToArray()
            Dim faces As New List(Of Point3d()) From {top, btm}
            For i = 0 To Corners.Length - 1
                Dim j As Integer = (i + 1) Mod Corners.Length
                faces.Add({btm(i), btm(j), top(j), top(i)})
            Next
            Return New Modeler.Body(faces)
        End Function
    End Class

    Public Class SpecialPart
        Inherits CADAccess.FilerObject
        Public ReadOnly Property InsertMatrix As Matrix3d
        Public Property Block As CADLink.Database.ObjectId
        Public Sub New(InsertMatrix As Matrix3d)
            Me.InsertMatrix = InsertMatrix
        End Sub
        ''' <summary>
        ''' Scale is ignored here, and only the block id is kept.
        ''' </summary>
        Public Sub SetBlock(Block As CADLink.Database.ObjectId, Scale As Integer)
            Me.Block = Block
        End Sub
    End Class

    Public Class AnchorPattern
        Inherits CADAccess.FilerObject
    End Class

    Public Class BeamShortening
        Inherits CADAccess.FilerObject
        ''' <summary>
        ''' Does nothing, since the point, normal and end are not kept. The host's shortening uses
        ''' them as the cutting plane at that end of the beam.
        ''' </summary>
        Public Sub [Set](Point As Point3d, Normal As Vector3d, BeamEnd As Beam.eEnd)
        End Sub
    End Class

    Public Class PlateFeatVertFillet
        Inherits CADAccess.FilerObject
        Public Property FilletType As eFilletTypes
        Public Sub New(Contour As Short, Vertex As Short, Length As Double)
        End Sub
    End Class

    Public Class PlateFeatContour
        Inherits CADAccess.FilerObject
        Public Sub New(Position As Matrix2d, Radius As Double)
        End Sub
        Public Sub New(Position As Matrix2d, Length As Double, Width As Double)
        End Sub
    End Class

    Public Class ConnectionHolePlate
        Inherits CADAccess.FilerObject
        Public ReadOnly Property Plate As Plate
        Public ReadOnly Property CS As Matrix3d
        Public Property Arranger As Arrangement.Arranger
        Public Property Hole As Contours.Hole
        Public Sub New(Plate As Plate, CS As Matrix3d)
            Me.Plate = Plate
            Me.CS = CS
        End Sub
        Public Sub SetHoleType(HoleType As Contours.Hole.eHoleType)
        End Sub
    End Class

    Public Class WeldPattern
        Public Enum eSeamPosition
            kUpperSeam = 0
        End Enum
    End Class

    ''' <summary>A weld at a point, joining the objects given to Connect.</summary>
    Public Class WeldPoint
        Inherits CADAccess.FilerObject
        Public ReadOnly Property Point As Point3d
        Public Property Thickness As Double
        Public Property WeldType As Integer
        Public ReadOnly Property Joined As New List(Of CADAccess.FilerObject)
        ''' <summary>
        ''' XVector and YVector are not kept, so the weld here has a point but no orientation.
        ''' </summary>
        Public Sub New(Point As Point3d, XVector As Vector3d, YVector As Vector3d)
            Me.Point = Point
        End Sub
        Public Sub SetWeldType(Seam As WeldPattern.eSeamPosition, WeldType As Integer)
            Me.WeldType = WeldType
        End Sub
        Public Sub Connect(Objects As IEnumerable(Of CADAccess.FilerObject))
            Joined.AddRange(Objects)
        End Sub
    End Class
End Namespace
