Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling

''' <summary>
''' One created bar with its curves and the parts added to it, so each bar gets its own fixtures
''' and its own weld. The origin is the bar's position on the base-plate underside.
''' </summary>
Public Class BoltGroup
    Private m_Bolt As PolyBeam
    Private m_ptOrigin As Point3d
    Private m_lCurves As List(Of Curve3d)
    Private m_pTopOfBP As Plane
    Private m_pBtmOfBP As Plane
    Private m_lParts As New List(Of FilerObject)

    Public Sub New(ByVal Bolt As PolyBeam, ByVal Origin As Point3d, ByVal Curves As List(Of Curve3d))
        m_Bolt = Bolt
        m_ptOrigin = Origin
        m_lCurves = Curves
    End Sub

    Public ReadOnly Property Curves As List(Of Curve3d)
        Get
            Return m_lCurves
        End Get
    End Property

    Public Sub SetTopAndBtmPlanesOfBasePlate(ByVal TopOfBasePlate As Plane, ByVal BottomOfBasePlate As Plane)
        m_pTopOfBP = TopOfBasePlate
        m_pBtmOfBP = BottomOfBasePlate
    End Sub

    ''' <summary>
    ''' Where the bar's legs cross the top of the base plate: one point per leg.
    ''' </summary>
    Public Function GetUpperPoints() As List(Of Point3d)
        Return GetPointsAtPlane(m_pTopOfBP, m_lCurves)
    End Function

    Public Function GetLowerPoints() As List(Of Point3d)
        Return GetPointsAtPlane(m_pBtmOfBP, m_lCurves)
    End Function

    ''' <summary>
    ''' Each assignment appends, so fixtures above and below both stay with the bar.
    ''' </summary>
    Public WriteOnly Property AddParts As List(Of FilerObject)
        Set(ByVal value As List(Of FilerObject))
            m_lParts.AddRange(value)
        End Set
    End Property

    ''' <summary>
    ''' The bar followed by its added parts.
    ''' </summary>
    Public Function GetBoltGroupObjects() As List(Of FilerObject)
        Dim lstObjects As New List(Of FilerObject) From {m_Bolt}
        lstObjects.AddRange(m_lParts)
        Return lstObjects
    End Function

    Public ReadOnly Property WeldPoint As Point3d
        Get
            Return m_ptOrigin
        End Get
    End Property
End Class
