Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.Modeler

''' <summary>
''' A wrapper around an AtomicElement with
''' intersection stuff to restore the good old
''' functionality of return the correct points
''' in the correct order and direction
''' </summary>
Public Class IntersectionRay
    ''' <summary>
    ''' Setting IntersectionBody clears the previous hit points, so results never belong to an
    ''' earlier body.
    ''' </summary>
    Private m_IntersectionObject As AtomicElement
    Private m_eResolution As BodyContext.eBodyContext = BodyContext.eBodyContext.kNormal
    Private m_LstPoints As New List(Of MyPoint)
    Private m_HitPoints() As Point3d
    ''' <summary>
    ''' Create an object to calculate the intersection
    ''' of the line and the Atomic Element
    ''' </summary>
    ''' <param name="IntBody">The atomic element</param>
    ''' <param name="MinVectorDistance">How far back of the start point the intersection line will go</param>
    ''' <param name="MaxVectorDistance">How far forward of the start point the intersection line will go</param>
    Public Sub New(IntBody As AtomicElement, MinVectorDistance As Double, MaxVectorDistance As Double)
        IntersectionBody = IntBody
        SetRayExtents(MinVectorDistance, MaxVectorDistance)
    End Sub
    ''' <summary>
    ''' This overload keeps the default back and forward distances of 100.
    ''' </summary>
    Public Sub New(IntBody As AtomicElement, Res As BodyContext.eBodyContext)
        IntersectionBody = IntBody
        BodyResolution = Res
    End Sub
    Public Sub New(IntBody As AtomicElement, Res As BodyContext.eBodyContext, MinVectorDistance As Double, MaxVectorDistance As Double)
        IntersectionBody = IntBody
        BodyResolution = Res
        SetRayExtents(MinVectorDistance, MaxVectorDistance)
    End Sub
    ''' <summary>
    ''' The atomic object to check for intersections
    ''' </summary>
    Public WriteOnly Property IntersectionBody As AtomicElement
        Set
            m_IntersectionObject = Value
            m_HitPoints = Nothing
            m_LstPoints.Clear()
        End Set
    End Property
    Public WriteOnly Property BodyResolution As BodyContext.eBodyContext
        Set
            m_eResolution = Value
        End Set
    End Property
    ''' <summary>
    ''' How far back and forward of the start point to go.
    ''' </summary>
    ''' <param name="MinVectorDistance">How far Back</param>
    ''' <param name="MaxVectorDistance">How far Forward</param>
    Public Sub SetRayExtents(MinVectorDistance As Double, MaxVectorDistance As Double)
        ' Both distances are multiplied by the ray direction, so they are true lengths only for a
        ' unit direction.
        m_Min = MinVectorDistance
        m_Max = MaxVectorDistance
    End Sub
    ''' <summary>
    ''' Run the calculation of the intersection points
    ''' </summary>
    ''' <param name="RayPoint">The start point</param>
    ''' <param name="RayDirection">The direction of the intersection</param>
    ''' <param name="HitPointCount">The number of hit points as an out variable</param>
    ''' <returns> Is there any intersection that has been found?</returns>
    Public Function IntersectWith(RayPoint As Point3d, RayDirection As Vector3d, Optional ByRef HitPointCount As Integer = 0) As Boolean
        Dim Result As Boolean = False
        Dim VectorStartPoint As New Point3d(RayPoint)
        Dim VectorEndPoint As New Point3d(RayPoint)
        Dim VectorCloseBack As New Vector3d(RayDirection)
        Dim VectorCloseFront As New Vector3d(RayDirection)

        ' With the defaults and a unit direction, the test line runs from 100 behind RayPoint to
        ' 100 ahead, 200 long.
        VectorCloseBack *= -m_Min
        VectorCloseFront *= m_Max


        VectorStartPoint.Add(VectorCloseBack)
        VectorEndPoint.Add(VectorCloseFront)

        Dim InterSectionLine As New Line3d
        InterSectionLine.Set(VectorStartPoint, VectorEndPoint)

        ' The modeler fills m_HitPoints in its own order; the next steps reorder it. Hits of an
        ' earlier ray are dropped first.
        m_LstPoints.Clear()
        Result = m_IntersectionObject.GetModeler(m_eResolution).IntersectWith(InterSectionLine, m_HitPoints)
        If Result Then
            For Each PT In m_HitPoints
                ' Each hit's distance is measured from the back end of the line, not from
                ' RayPoint.
                m_LstPoints.Add(New MyPoint(PT, PT.DistanceTo(VectorStartPoint)))
            Next
            ' Sorting by that distance puts the hit nearest the back end first. OrderBy is stable,
            ' so hits at equal distance keep the modeler's order.
            m_LstPoints = m_LstPoints.OrderBy(Function(pta) pta.Distance).ToList
            ' The array is rebuilt from the sorted list so the indexer, GetFirst and GetLast
            ' follow the sorted order.
            m_HitPoints = m_LstPoints.Select(Function(ptz) ptz.Point).ToArray
        End If

        HitPointCount = m_HitPoints.Count
        Return Result
    End Function
    ''' <summary>
    ''' Holds a hit point with its distance from the line start and its Z, used for sorting.
    ''' </summary>
    Private Class MyPoint
        Private ReadOnly m_Point As Point3d
        Private ReadOnly m_Distance As Double
        Private ReadOnly m_ZValue As Double
        Public Sub New(ThePoint As Point3d, Distance As Double)
            m_Point = ThePoint
            m_Distance = Distance
            m_ZValue = ThePoint.z
        End Sub
        Public ReadOnly Property Point As Point3d
            Get
                Return m_Point
            End Get
        End Property
        Public ReadOnly Property Distance As Double
            Get
                Return m_Distance
            End Get
        End Property
        Public ReadOnly Property ZValue As Double
            Get
                Return m_ZValue
            End Get
        End Property
    End Class
    Private m_Min As Double = 100
    Private m_Max As Double = 100

    ''' <summary>
    ''' Get the Xth hitpoint
    ''' </summary>
    ''' <value>The index of the hitpoints</value>
    ''' <returns>The hitpoint at that index or nothing when index is out of the range of the collection</returns>
    Default Public ReadOnly Property GetHitPoint(PointIndex As Integer) As Point3d
        Get
            ' An index below 0 or at or past the hit count returns Nothing instead of throwing.
            If PointIndex < 0 OrElse m_HitPoints.Count <= PointIndex Then Return Nothing
            Return m_HitPoints(PointIndex)
        End Get
    End Property
    Public ReadOnly Property GetHitPointArray() As Point3d()
        Get
            Return m_HitPoints
        End Get
    End Property
#Region "Convienient Point get"
    Public ReadOnly Property GetHighestZPoint As Point3d
        Get
            ' Orders by Z only, not by position along the line. First throws when there are no
            ' hits.
            Return m_LstPoints.OrderByDescending(Function(Ptx) Ptx.ZValue).ToList.First.Point
        End Get
    End Property
    Public ReadOnly Property GetLowestZPoint As Point3d
        Get
            ' The last item in descending Z order is the lowest point.
            Return m_LstPoints.OrderByDescending(Function(Ptx) Ptx.ZValue).ToList.Last.Point
        End Get
    End Property
    Public ReadOnly Property GetFirst() As Point3d
        Get
            Return GetHitPoint(0)
        End Get
    End Property
    Public ReadOnly Property GetLast() As Point3d
        Get
            Return GetHitPoint(m_HitPoints.Count - 1)
        End Get
    End Property
#End Region
End Class
