' Builds a steel polybeam that follows a path of corner points. The constructors store the profile
' name, the corner list and an optional radius. InitialiseGeometry must run before Create, because
' it fills the point and vertex arrays that Create hands to Polyline3d. With a positive radius,
' each interior corner is replaced by two tangent points joined by an arc; otherwise the corners
' are used as they are. Create then builds the beam, sets its role, reference axis and
' structural-member flag, and records it through FinaliseObjects.
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.ConstructionTypes

Public Class HDBolt
    Private m_sProfileName As String
    Private m_eBoltType As Enums.eHDBolt
    Private m_lCornerPoints As List(Of Point3d)
    Private m_dRadius As Double
    Private m_arrMyPoints() As Autodesk.AdvanceSteel.Geometry.Point3d
    Private m_arrMyVerts() As VertexInfo
    Private m_vXvector As Vector3d
    Private m_vYvector As Vector3d


    ''' <summary>
    ''' This overload leaves m_dRadius at 0, so InitialiseGeometry takes the branch with sharp
    ''' corners and no arcs.
    ''' </summary>
    Public Sub New(BoltType As Enums.eHDBolt, ProfileName As String, CornerPoints As List(Of Point3d))
        m_eBoltType = BoltType
        m_lCornerPoints = CornerPoints
        m_sProfileName = ProfileName
    End Sub

    Public Sub New(BoltType As Enums.eHDBolt, ProfileName As String, CornerPoints As List(Of Point3d), Radius As Double)
        m_eBoltType = BoltType
        m_lCornerPoints = CornerPoints
        m_dRadius = Radius
        m_sProfileName = ProfileName
    End Sub

    Public Property XVector As Vector3d
        Get
            Return m_vXvector
        End Get
        Set(value As Vector3d)
            m_vXvector = value
        End Set
    End Property

    Public Property YVector As Vector3d
        Get
            Return m_vYvector
        End Get
        Set(value As Vector3d)
            m_vYvector = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False only when fewer than two corner points are given, because i1 then stays 0.
    ''' Every other case returns True.
    ''' </summary>
    Public Function InitialiseGeometry() As Boolean
        Dim i1 As Integer = 0
        Dim i2 As Integer = 0
        Dim iNoOfVerts As Integer = 0
        Dim p3dPt As Point3d
        Dim p3dBefore As Point3d
        Dim p3dAfter As Point3d
        Dim vBeforeCurrent As Vector3d
        Dim vAfterCurrent As Vector3d
        Dim vNormal As Vector3d
        Dim vBisector As Vector3d
        Dim dAngle As Double
        Dim dOffset As Double
        Dim dumPCount As Integer
        Dim bReturnValue As Boolean = True

        dumPCount = m_lCornerPoints.Count

        If dumPCount = 2 Then
            'simple line
            m_arrMyPoints = Enumerable.Repeat(New Point3d, m_lCornerPoints.Count).ToArray
            m_arrMyVerts = Enumerable.Repeat(New VertexInfo, m_lCornerPoints.Count).ToArray
            For Each p3dPt In m_lCornerPoints
                m_arrMyPoints(i1) = p3dPt
                i1 += 1
            Next
        ElseIf dumPCount < 2 Then
            'funny place!
            'return fail
            bReturnValue = False
        Else
            ' Each interior corner becomes two arc end points, and each end point stays single.
            ' For 4 corners this gives (4-2)*2+2 = 6 points.
            iNoOfVerts = (m_lCornerPoints.Count - 2) * 2 + 2

            p3dBefore = Nothing

            vBeforeCurrent = Nothing
            vAfterCurrent = Nothing

            If m_dRadius > 0 Then
                'have radius!
                m_arrMyPoints = Enumerable.Repeat(New Point3d, iNoOfVerts).ToArray
                m_arrMyVerts = Enumerable.Repeat(New VertexInfo, iNoOfVerts).ToArray
                For Each p3dPt In m_lCornerPoints
                    Select Case i2
                        Case 0
                            'first!
                            m_arrMyPoints(i1) = p3dPt
                            i1 += 1
                        Case m_lCornerPoints.Count - 1
                            'last point
                            m_arrMyPoints(i1) = p3dPt
                            i1 += 1
                        Case Else
                            p3dBefore = m_lCornerPoints.Item(i2 - 1)
                            p3dAfter = m_lCornerPoints.Item(i2 + 1)
                            vBeforeCurrent = p3dBefore.Subtract(p3dPt)
                            vAfterCurrent = p3dAfter.Subtract(p3dPt)
                            ' The cross product is perpendicular to the plane of the two legs.
                            ' Crossing the outgoing leg with it gives an in-plane direction
                            ' perpendicular to that leg, along which the arc centre lies.
                            vNormal = vAfterCurrent.CrossProduct(vBeforeCurrent)
                            vBisector = vAfterCurrent.CrossProduct(vNormal)
                            dAngle = vBeforeCurrent.GetAngleTo(vAfterCurrent)
                            ' This is the distance from the corner to each tangent point along its
                            ' leg. A 90° corner with radius 50 gives 50/tan(45°) = 50; a 60°
                            ' corner gives 50/tan(30°) ≈ 86.6.
                            dOffset = m_dRadius / Math.Tan(dAngle / 2.0)
                            'now get point 1 of arc
                            m_arrMyPoints(i1) = Geometry.GetPointInDirection(p3dPt, vBeforeCurrent, dOffset)
                            i1 += 1
                            'and point 2 of arc
                            m_arrMyPoints(i1) = Geometry.GetPointInDirection(p3dPt, vAfterCurrent, dOffset)
                            ' The arc data goes on the first tangent point, so the segment to the
                            ' second point is drawn as an arc. The centre sits one radius from the
                            ' second tangent point, perpendicular to the outgoing leg. All other
                            ' vertex entries keep their default VertexInfo.
                            m_arrMyVerts(i1 - 1) = New VertexInfo(m_dRadius, Geometry.GetPointInDirection(m_arrMyPoints(i1), vBisector.Negate, m_dRadius), vNormal)
                            i1 += 1
                    End Select
                    i2 += 1
                Next
            Else
                'do just points with no arcs
                m_arrMyPoints = Enumerable.Repeat(New Point3d, m_lCornerPoints.Count).ToArray
                m_arrMyVerts = Enumerable.Repeat(New VertexInfo, m_lCornerPoints.Count).ToArray
                For Each p3dPt In m_lCornerPoints
                    m_arrMyPoints(i1) = p3dPt
                    i1 += 1
                Next
            End If
        End If
        If i1 > 0 Then bReturnValue = True
        Return bReturnValue

    End Function


    Public Function Create(ByRef BoltNo As Integer, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleNo As Integer) As PolyBeam
        Dim oBeam As PolyBeam = Nothing
        Dim pLine As Polyline3d

        ' The point and vertex arrays are Nothing until InitialiseGeometry has filled them, so
        ' calling Create first has no geometry to build from.
        pLine = New Polyline3d(m_arrMyPoints, m_arrMyVerts, False, True)
        ' The profile name picks the section, and the Z axis is passed as the beam's orientation
        ' vector.
        oBeam = New PolyBeam(m_sProfileName, pLine, Vector3d.kZAxis)
        If Not IsNothing(oBeam) Then
            oBeam.Role = Role
            oBeam.RefAxis = Autodesk.AdvanceSteel.Modelling.Beam.eRefAxis.kContourCenter
            oBeam.StructuralMember = AtomicElement.eStructuralMember.kNoStructuralMember
            ' The beam is added to arrCOI together with Role and RoleNo. RoleNo is passed by
            ' reference, so this call may change the caller's counter.
            FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(oBeam, arrCOI, Role, RoleNo)
        End If

        Return oBeam
    End Function

End Class
