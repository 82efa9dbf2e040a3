' Builds Advance Steel members that follow an ordered chain of corner points, either as one
' polybeam or as separate straight legs joined by bent beams, welds or end shortenings. Points are
' first collected in a shared list, and an offset setter then shifts them in place. The bend
' radius and corner shortening must be set before the geometry is initialised. InitialiseGeometry
' or InitialiseGeometryAsCircle turns the list into parallel point and vertex arrays and sets a
' found flag. Each Create overload reads those arrays to make the model objects, so initialisation
' has to run before any Create call.
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DatabaseServices
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling

Public Class TieBeamsByCorners

    ''' <summary>
    ''' Corner points in path order. The offset setters overwrite entries in place, so after an
    ''' offset the list holds the shifted corners, not the ones supplied.
    ''' </summary>
    Private m_lstOffsetCornerPoints As New List(Of Point3d)
    Private m_sProfileName As String
    Private m_sClassName As String
    Private m_sSectionName As String
    Private m_dBendRadius As Double
    Private m_dOffSet As Double
    Private m_dCornerShortening As Double
    ''' <summary>
    ''' Set True by the initialise methods once the arrays are filled, and False when fewer than two
    ''' corners exist. Only the polybeam Create checks it.
    ''' </summary>
    Private m_bFoundPoints As Boolean = False
    ''' <summary>
    ''' Index-aligned with m_arrMyVerts. Both arrays are rebuilt by each initialise call and read by
    ''' every Create overload.
    ''' </summary>
    Private m_arrMyPoints() As Point3d
    ''' <summary>
    ''' Default entries carry no arc data. InitialiseGeometry fills an entry only at the first
    ''' tangent point of each rounded corner.
    ''' </summary>
    Private m_arrMyVerts() As VertexInfo
    ''' <summary>
    ''' Running counter passed by reference when beam shortening features are registered.
    ''' </summary>
    Private m_FeatureCount As Integer

    ''' <summary>
    ''' The full profile string is kept for creating beams, and the class and section names are
    ''' split out of it by helper functions.
    ''' </summary>
    Public Sub New(ByVal ProfileHHashName As String)
        m_sProfileName = ProfileHHashName
        m_sClassName = GetProfileClass(m_sProfileName)
        m_sSectionName = GetProfileName(m_sProfileName)
    End Sub
    ''' <summary>
    ''' Sets corner points one by one.
    ''' </summary>
    Public WriteOnly Property AddNextPoint() As Point3d
        Set(Value As Point3d)
            ' Appends, so the order of calls defines the path order of the corners.
            m_lstOffsetCornerPoints.Add(Value)
        End Set
    End Property

    Public WriteOnly Property AddPoints() As List(Of Point3d)
        Set(ByVal Value As List(Of Point3d))
            ' Appends the whole list after any existing corners rather than replacing them.
            m_lstOffsetCornerPoints.AddRange(Value)
        End Set
    End Property
    Public ReadOnly Property PointCount() As Integer
        Get
            PointCount = m_lstOffsetCornerPoints.Count
        End Get
    End Property
    ''' <summary>
    ''' Sets corner points roundover radius.
    ''' </summary>
    Public WriteOnly Property BendRadius() As Double
        Set(Value As Double)
            ' Zero or a negative value keeps sharp corners: InitialiseGeometry then copies the
            ' points unchanged, and the weld Create builds straight beams with end shortenings.
            m_dBendRadius = Value
        End Set
    End Property
    ''' <summary>
    ''' Sets amount to shorten end points when bend radius =0
    ''' </summary>
    Public WriteOnly Property CornerShortening() As Double
        Set(Value As Double)
            ' A non-zero value replaces the computed tangent distance at every interior corner,
            ' and the weld Create then skips the bent beams.
            m_dCornerShortening = Value
        End Set
    End Property
    ''' <summary>
    ''' Sets an offset from the original corner points.
    ''' usage: Create a rectangular polyline at any distance from full size bolt cage. 
    ''' Cage width              Set offset
    '''     1000                    endcap thickness
    '''     0                       endcap thickness + bolt diameter + bolt cut diameter + 10
    '''     -100                    endcap thickness + Minimum solid material
    ''' </summary>

    Public WriteOnly Property OffSet() As Double
        Set(ByVal Value As Double)
            ' Each assignment shifts the stored corners again, so setting it twice offsets twice.
            ' With fewer than two corners, only the value is stored.
            m_dOffSet = Value
            ' Marker radius passed to AddCircle at each extended line end. It grows by 5 per call
            ' (5, 10, 15, ...), so successive markers differ in size.
            Dim dMarkerRadius As Double = 5
            Dim lns As New List(Of LineSeg3d)
            For x As Integer = 0 To m_lstOffsetCornerPoints.Count - 2
                'This is for the line segement. 
                Dim v1 As Vector3d = m_lstOffsetCornerPoints.Item(x + 1).Subtract(m_lstOffsetCornerPoints.Item(x))
                'This is for the offset vector
                Dim voffset As Vector3d = Nothing
                Dim vdir As Vector3d = Nothing

                ' With three or more corners, the offset side comes from a neighbouring segment
                ' crossed with the Z axis. For a single segment, the Z axis is used directly.
                If m_lstOffsetCornerPoints.Count > 2 Then
                    Select Case x
                        ' Segments before the last take their reference from the following
                        ' segment. The last segment has none, so it uses the preceding one, which
                        ' exists because there are more than two corners.
                        Case Is < m_lstOffsetCornerPoints.Count - 2
                            Dim vv2 = m_lstOffsetCornerPoints.Item(x + 2).Subtract(m_lstOffsetCornerPoints.Item(x + 1))
                            Dim vz = vv2.CrossProduct(Vector3d.kZAxis)
                            vdir = GetVectorInverse(vv2.CrossProduct(vz), False)
                        Case m_lstOffsetCornerPoints.Count - 2
                            Dim vv2 = m_lstOffsetCornerPoints.Item(x).Subtract(m_lstOffsetCornerPoints.Item(x - 1))
                            Dim vz = vv2.CrossProduct(Vector3d.kZAxis)
                            vdir = GetVectorInverse(vv2.CrossProduct(vz), False)
                    End Select
                Else
                    vdir = Vector3d.kZAxis
                End If
                ' The side vector is perpendicular to both the segment and vdir, so the offset
                ' moves the segment sideways.
                voffset = v1.CrossProduct(vdir)
                'Offset and advance the offset line in the direction of the line
                Dim Psta1 As Point3d = GetPointInDirection(GetPointInDirection(m_lstOffsetCornerPoints.Item(x), voffset, m_dOffSet), v1, -1000)
                Dim pEnd1 As Point3d = GetPointInDirection(GetPointInDirection(m_lstOffsetCornerPoints.Item(x + 1), voffset, m_dOffSet), v1, 1000)
                AddCircle(GetAcadPointFromASPoint(Psta1), dMarkerRadius, False)
                dMarkerRadius += 5
                AddCircle(GetAcadPointFromASPoint(pEnd1), dMarkerRadius, False)
                dMarkerRadius += 5
                lns.Add(New LineSeg3d(Psta1, pEnd1))
                ' Order matters here. Corner x is only overwritten after both lines that use it
                ' (segments x-1 and x) have been built, and corner x+1 is still untouched when
                ' segment x is built, so every line comes from original positions.
                Select Case x
                    Case 0 'First corner
                        ' The start corner has no previous line to meet, so it is shifted straight
                        ' along the side vector. With just two corners, the end is shifted the
                        ' same way, giving a parallel segment.
                        m_lstOffsetCornerPoints.Item(x) = GetPointInDirection(m_lstOffsetCornerPoints.Item(x), voffset, m_dOffSet)
                        If x = m_lstOffsetCornerPoints.Count - 2 Then
                            m_lstOffsetCornerPoints.Item(x + 1) = GetPointInDirection(m_lstOffsetCornerPoints.Item(x + 1), voffset, m_dOffSet)
                        End If
                    Case m_lstOffsetCornerPoints.Count - 2 'Last corner
                        Dim v2 As Point3d() = Nothing
                        ' The previous and current offset lines meet at the new position of corner
                        ' x. If they do not intersect in exactly one point, the original corner is
                        ' kept.
                        Dim q = lns(lns.Count - 2).IntersectWith(lns(lns.Count - 1), v2, New Tol(0.001, 0.001))
                        If q Then
                            If v2.Count = 1 Then
                                m_lstOffsetCornerPoints.Item(x) = v2(0)
                            End If
                        End If
                        ' The final corner, like the first, belongs to only one line, so it is
                        ' simply shifted sideways.
                        m_lstOffsetCornerPoints.Item(x + 1) = GetPointInDirection(m_lstOffsetCornerPoints.Item(x + 1), voffset, m_dOffSet)
                    Case Else 'Middle corners
                        Dim v2 As Point3d() = Nothing
                        ' Middle corners take the intersection of the two offset lines that meet
                        ' there, using a tighter tolerance than the last corner uses.
                        Dim q = lns(lns.Count - 2).IntersectWith(lns(lns.Count - 1), v2, New Tol(0.0001, 0.0001))
                        If q Then
                            If v2.Count = 1 Then
                                m_lstOffsetCornerPoints.Item(x) = v2(0)
                            End If
                        End If
                End Select
            Next
        End Set
    End Property
    ''' <summary>
    ''' Sets an offset from the original corner points.
    ''' </summary>
    Public WriteOnly Property OffSetCirclcular() As Double
        Set(ByVal Value As Double)
            ' Only stores the value; InitialiseGeometryAsCircle later adds it to the circle
            ' radius.
            m_dOffSet = Value
        End Set
    End Property
    Public WriteOnly Property Old_OffSet() As Double
        Set(ByVal Value As Double)
            ' Uses the same corner-by-corner intersection scheme as OffSet, but adds no marker
            ' circles. The side vector is always the segment crossed with the Z axis, so the
            ' offset side depends only on each segment's direction.
            m_dOffSet = Value
            Dim lns As New List(Of LineSeg3d)
            For x As Integer = 0 To m_lstOffsetCornerPoints.Count - 2
                'This is for the line segement. Offset in the Y axis
                Dim v1 As Vector3d = m_lstOffsetCornerPoints.Item(x + 1).Subtract(m_lstOffsetCornerPoints.Item(x))
                'This is for the offset vector
                Dim voffset As Vector3d = v1.CrossProduct(Vector3d.kZAxis)
                'Offset and advance the offset line in the direction of the line
                Dim Psta1 As Point3d = GetPointInDirection(GetPointInDirection(m_lstOffsetCornerPoints.Item(x), voffset, m_dOffSet), v1, -1000)
                Dim pEnd1 As Point3d = GetPointInDirection(GetPointInDirection(m_lstOffsetCornerPoints.Item(x + 1), voffset, m_dOffSet), v1, 1000)
                lns.Add(New LineSeg3d(Psta1, pEnd1))
                Select Case x
                    Case 0 'First corner
                        m_lstOffsetCornerPoints.Item(x) = GetPointInDirection(m_lstOffsetCornerPoints.Item(x), voffset, m_dOffSet)
                        If x = m_lstOffsetCornerPoints.Count - 2 Then
                            m_lstOffsetCornerPoints.Item(x + 1) = GetPointInDirection(m_lstOffsetCornerPoints.Item(x + 1), voffset, m_dOffSet)
                        End If
                    Case m_lstOffsetCornerPoints.Count - 2 'Last corner
                        Dim v2 As Point3d() = Nothing
                        Dim q = lns(lns.Count - 2).IntersectWith(lns(lns.Count - 1), v2, New Tol(0.0001, 0.0001))
                        If q Then
                            If v2.Count = 1 Then
                                m_lstOffsetCornerPoints.Item(x) = v2(0)
                            End If
                        End If
                        m_lstOffsetCornerPoints.Item(x + 1) = GetPointInDirection(m_lstOffsetCornerPoints.Item(x + 1), voffset, m_dOffSet)
                    Case Else 'Middle corners
                        Dim v2 As Point3d() = Nothing
                        Dim q = lns(lns.Count - 2).IntersectWith(lns(lns.Count - 1), v2, New Tol(0.0001, 0.0001))
                        If q Then
                            If v2.Count = 1 Then
                                m_lstOffsetCornerPoints.Item(x) = v2(0)
                            End If
                        End If
                End Select
            Next
        End Set
    End Property
    ''' <summary>
    ''' Returns Points offset using Offset property.
    ''' </summary>
    Public ReadOnly Property PointsOffset() As List(Of Point3d)
        Get
            ' Returns the internal list itself, so changes made by the caller alter the corners
            ' that InitialiseGeometry later uses.
            Return m_lstOffsetCornerPoints
        End Get
    End Property
    ''' <summary>
    ''' Initialise geometry to be used as a polyline of width 2 x offset .
    ''' Polyline diameter = initial point which is offset + offset.
    ''' </summary>
    Public Sub InitialiseGeometry()
        Dim iPointAdjust As Integer = 0
        Dim iCounter As Integer = 0
        ' Two corners give one straight run, fewer leave the arrays unchanged, and more are
        ' expanded according to the bend radius.
        Dim iNoC As Integer = m_lstOffsetCornerPoints.Count
        If iNoC = 2 Then
            Me.m_arrMyPoints = Enumerable.Repeat(New Point3d(), m_lstOffsetCornerPoints.Count).ToArray()
            Me.m_arrMyVerts = Enumerable.Repeat(New VertexInfo(), m_lstOffsetCornerPoints.Count).ToArray()
            For Each pt As Point3d In m_lstOffsetCornerPoints
                Me.m_arrMyPoints(iPointAdjust) = pt
                iPointAdjust += 1
            Next
        ElseIf iNoC < 2 Then
            Me.m_bFoundPoints = False
        Else
            'Iterate through list
            Dim iNumPoints As Integer = ((m_lstOffsetCornerPoints.Count - 2) * 2) + 2
            Dim pBefore As Point3d = Nothing
            Dim vPre As Vector3d = Nothing
            Dim vPost As Vector3d = Nothing
            If m_dBendRadius > 0 Then
                Me.m_arrMyPoints = Enumerable.Repeat(New Point3d(), iNumPoints).ToArray()
                Me.m_arrMyVerts = Enumerable.Repeat(New VertexInfo(), iNumPoints).ToArray()

                For Each pt As Point3d In m_lstOffsetCornerPoints
                    Select Case iCounter
                        Case 0
                            'first corner
                            Me.m_arrMyPoints(iPointAdjust) = pt
                            iPointAdjust += 1
                        Case m_lstOffsetCornerPoints.Count - 1
                            'last corner
                            Me.m_arrMyPoints(iPointAdjust) = pt
                            iPointAdjust += 1
                        Case Else
                            'all the in between points
                            pBefore = m_lstOffsetCornerPoints.Item(iCounter - 1)
                            Dim pAfter As Point3d = m_lstOffsetCornerPoints.Item(iCounter + 1)
                            ' Both vectors point away from the corner along its two legs, so the
                            ' angle between them is the inside angle of the corner.
                            vPre = pBefore.Subtract(pt)
                            vPost = pAfter.Subtract(pt)
                            'Get vector to define plane
                            Dim vPlane As Vector3d = vPost.CrossProduct(vPre)
                            'Work out perp vector which need for offset
                            Dim vOffset As Vector3d = vPost.CrossProduct(vPlane)
                            'Get the angle
                            Dim dAngle As Double = vPre.GetAngleTo(vPost)
                            'Calc the offset distance
                            Dim dOffest As Double = m_dBendRadius / System.Math.Tan(dAngle / 2)
                            If m_dCornerShortening <> 0 Then
                                dOffest = m_dCornerShortening
                            End If
                            ' The first tangent point lies on the incoming leg and the second on
                            ' the outgoing leg, which keeps the points in path order.
                            Me.m_arrMyPoints(iPointAdjust) = GetPointInDirection(pt, vPre, dOffest)
                            iPointAdjust += 1
                            Me.m_arrMyPoints(iPointAdjust) = GetPointInDirection(pt, vPost, dOffest)
                            'Get vert info
                            Me.m_arrMyVerts(iPointAdjust - 1) = New VertexInfo(Me.m_dBendRadius, GetPointInDirection(Me.m_arrMyPoints(iPointAdjust), vOffset.Negate, Me.m_dBendRadius), vPlane)
                            iPointAdjust += 1
                    End Select
                    iCounter += 1
                Next
            Else
                ' Without a bend radius, the corners are copied as they are, giving sharp
                ' vertices.
                Me.m_arrMyPoints = Enumerable.Repeat(New Point3d(), m_lstOffsetCornerPoints.Count).ToArray()
                Me.m_arrMyVerts = Enumerable.Repeat(New VertexInfo(), m_lstOffsetCornerPoints.Count).ToArray()
                For Each pt As Point3d In m_lstOffsetCornerPoints
                    Me.m_arrMyPoints(iPointAdjust) = pt
                    iPointAdjust += 1
                Next
            End If
        End If
        ' iPointAdjust counts the points written, so the flag is set only when some array entries
        ' were filled.
        If iPointAdjust > 0 Then
            m_bFoundPoints = True
        End If
    End Sub

    ''' <summary>
    ''' Uses only the first corner, which is placed on a circle around CentrePoint whose radius is
    ''' that corner's distance plus the stored offset.
    ''' </summary>
    Public Sub InitialiseGeometryAsCircle(ByVal CentrePoint As Point3d)

        'Initialise arrays
        Me.m_arrMyPoints = Enumerable.Repeat(New Point3d(), 2).ToArray()
        Me.m_arrMyVerts = Enumerable.Repeat(New VertexInfo(), 2).ToArray()
        Dim vec1 As Vector3d = GetVectorBetweenPoints(CentrePoint, m_lstOffsetCornerPoints(0))
        Dim vec2 As Vector3d = vec1.CrossProduct(Vector3d.kZAxis)
        ' By the vector triple product, when vec1 lies in the XY plane this normal points along
        ' negative Z.
        Dim vecCirc As Vector3d = vec1.CrossProduct(vec2)

        ' Example: a corner 100 from the centre with an offset of 20 gives radius 120, and the
        ' second point is placed 240 from the first.
        Dim dRadOffset As Double = CentrePoint.DistanceTo(m_lstOffsetCornerPoints(0)) + m_dOffSet

        'Create start and end point with offset
        Me.m_arrMyPoints(0) = GetPointInDirection(m_lstOffsetCornerPoints(0), vec1, m_dOffSet)
        ' The second point is moved twice the radius from the first point, along the inverse of
        ' vec1.
        Me.m_arrMyPoints(1) = GetPointInDirection(Me.m_arrMyPoints(0), GetVectorInverse(vec1, False), dRadOffset * 2)
        'Create VerticeInfo
        Me.m_arrMyVerts(0) = New VertexInfo(dRadOffset, CentrePoint, vecCirc)
        ' Both vertices share the same centre, radius and normal, so both polyline segments take
        ' their arc data from one circle.
        Me.m_arrMyVerts(1) = New VertexInfo(dRadOffset, CentrePoint, vecCirc)
        If Me.m_arrMyPoints.Count > 0 Then
            Me.m_bFoundPoints = True
        End If
    End Sub

    ''' <summary>
    ''' Returns False without creating anything unless an initialise method has set the found flag.
    ''' AsCircle is passed straight into the Polyline3d constructor.
    ''' </summary>
    Public Function Create(ByRef arrCOI As List(Of CreatedObjectInformation), ByRef CreatedPolyBeam As PolyBeam, ByVal Role As String, ByRef RoleNo As Integer, Optional AsCircle As Boolean = False) As Boolean
        Create = False
        If Me.m_bFoundPoints Then
            Dim NewPoly As Polyline3d = Nothing
            NewPoly = New Polyline3d(Me.m_arrMyPoints, Me.m_arrMyVerts, AsCircle, True)

            ' The polybeam is marked as contour-centred and non-structural, then registered
            ' through FinalizeObjectAsCreatedObjectInformation, whose result becomes the return
            ' value.
            CreatedPolyBeam = New PolyBeam(Me.m_sProfileName, NewPoly, Vector3d.kZAxis)
            If Not IsNothing(CreatedPolyBeam) Then
                CreatedPolyBeam.Role = Role
                CreatedPolyBeam.RefAxis = Beam.eRefAxis.kContourCenter
                CreatedPolyBeam.StructuralMember = eBoolean.kFalse
                Create = FinalizeObjectAsCreatedObjectInformation(CreatedPolyBeam, arrCOI, Role, RoleNo)
            End If
        End If
    End Function
    ''' <summary>
    ''' Create as stright beams.
    ''' Add welds.
    ''' Should go to shorten end until weld points.
    ''' Currently does not shorten end.
    ''' </summary>
    Public Function Create(ByRef arrCOI As List(Of CreatedObjectInformation), ByRef CreatedElements As List(Of FilerObject), ByVal Role As String, ByRef RoleNo As Integer, WeldType As Integer, WeldSize As Double, ByVal WeldNo As Integer) As Boolean

        Dim arrBentLegs As New List(Of FilerObject)
        ' Expected number of rounded corners, used by the final count check. With 6 points from 4
        ' corners, this is 6/2-1 = 2.
        Dim iBendCount As Integer = Convert.ToInt32((Me.m_arrMyPoints.Count / 2) - 1)
        If Me.m_dBendRadius > 0 Then
            ' With rounded corners the points come in pairs, each pair being one straight leg. The
            ' pairs are the first corner with the first tangent point, then each second tangent
            ' point with the next first tangent point, and finally the last tangent point with the
            ' last corner.
            For iCounter = 0 To Me.m_arrMyPoints.Count - 1 Step 2
                Dim MyBeam1 As New StraightBeam(Me.m_sProfileName, Me.m_arrMyPoints(iCounter), Me.m_arrMyPoints(iCounter + 1), Vector3d.kZAxis)
                'Corner straight beams
                MyBeam1.RefAxis = Beam.eRefAxis.kContourCenter
                If FinalizeObjectAsCreatedObjectInformation(MyBeam1, arrCOI, Role, RoleNo) Then
                    CreatedElements.Add(MyBeam1)
                    If iCounter > 0 Then
                        ' The bent beam is made only when no corner shortening was set. Otherwise
                        ' the tangent points sit at the shortening distance rather than where the
                        ' arc touches the legs.
                        If Me.m_dCornerShortening = 0 Then
                            'Get vertice info which contains centre point and radius
                            Dim pMiddle As Point3d = GetMidPointBetween(Me.m_arrMyPoints(iCounter - 1), Me.m_arrMyPoints(iCounter))
                            Dim vOffsetFromCentre As Vector3d = pMiddle.Subtract(Me.m_arrMyVerts(iCounter - 1).Center)
                            Dim pLeadCenterWeldPoint As Point3d = GetPointInDirection(Me.m_arrMyVerts(iCounter - 1).Center, vOffsetFromCentre, Me.m_dBendRadius)
                            'bend radius Beams
                            Dim myBend As New BentBeam(Me.m_sProfileName, Me.m_arrMyVerts(iCounter - 1).Normal, Me.m_arrMyPoints(iCounter), pLeadCenterWeldPoint, Me.m_arrMyPoints(iCounter - 1))
                            myBend.RefAxis = Beam.eRefAxis.kContourCenter
                            If FinalizeObjectAsCreatedObjectInformation(myBend, arrCOI, Role, RoleNo) Then
                                arrBentLegs.Add(MyBeam1)
                                ' The previous leg is welded to the bend at the first tangent
                                ' point, and the leg just added is welded at the second. These
                                ' indices rely on that leg having just been appended to
                                ' CreatedElements.
                                CreateWeldAt(arrCOI, WeldType, WeldSize, CreatedElements(CreatedElements.Count - 2), myBend, Me.m_arrMyPoints(iCounter - 1), Vector3d.kXAxis, Vector3d.kYAxis, WeldNo)
                                CreateWeldAt(arrCOI, WeldType, WeldSize, CreatedElements(CreatedElements.Count - 1), myBend, Me.m_arrMyPoints(iCounter), Vector3d.kXAxis, Vector3d.kYAxis, WeldNo)
                                ' After each bend, the expected count is replaced by the number of
                                ' bends actually made, so the final check fails unless every bend
                                ' succeeds. When no bend is attempted, as with a corner
                                ' shortening, the expected count stands.
                                iBendCount = arrBentLegs.Count
                            End If
                        End If
                    End If
                End If
            Next
        Else
            'All straight beams.
            iBendCount = 0
            For iCounter As Integer = 0 To Me.m_arrMyPoints.Count - 2
                Dim MyBeam1 As New StraightBeam(Me.m_sProfileName, Me.m_arrMyPoints(iCounter), Me.m_arrMyPoints(iCounter + 1), Vector3d.kZAxis)
                MyBeam1.Role = Role
                MyBeam1.RefAxis = Beam.eRefAxis.kContourCenter
                If FinalizeObjectAsCreatedObjectInformation(MyBeam1, arrCOI, Role, RoleNo) Then
                    ' Shortenings need at least three points. The first beam is cut only at its
                    ' end, the last only at its start, and middle beams at both. Each cut uses the
                    ' corner point and a normal from GetBisectingPerpendicularVector, built from
                    ' that corner and its two neighbours.
                    If (Me.m_arrMyPoints.Count - 2) > 0 Then
                        Select Case iCounter
                            Case 0
                                Dim LShort As New BeamShortening()
                                MyBeam1.AddFeature(LShort)
                                LShort.Set(Me.m_arrMyPoints(iCounter + 1), GetBisectingPerpendicularVector(Me.m_arrMyPoints(iCounter + 1), Me.m_arrMyPoints(iCounter), Me.m_arrMyPoints(iCounter + 2)), Beam.eEnd.kEnd)
                                FinalizeObjectAsCreatedObjectInformation(LShort, arrCOI, "Feature", m_FeatureCount)
                            Case Me.m_arrMyPoints.Count - 2
                                'last corner
                                Dim LShort As New BeamShortening()
                                MyBeam1.AddFeature(LShort)
                                LShort.Set(Me.m_arrMyPoints(iCounter), GetBisectingPerpendicularVector(Me.m_arrMyPoints(iCounter), Me.m_arrMyPoints(iCounter + 1), Me.m_arrMyPoints(iCounter - 1)), Beam.eEnd.kStart)
                                FinalizeObjectAsCreatedObjectInformation(LShort, arrCOI, "Feature", m_FeatureCount)
                            Case Else
                                'all the in between points
                                Dim LShort As New BeamShortening()
                                MyBeam1.AddFeature(LShort)
                                LShort.Set(Me.m_arrMyPoints(iCounter), GetBisectingPerpendicularVector(Me.m_arrMyPoints(iCounter), Me.m_arrMyPoints(iCounter + 1), Me.m_arrMyPoints(iCounter - 1)), Beam.eEnd.kStart)
                                FinalizeObjectAsCreatedObjectInformation(LShort, arrCOI, "Feature", m_FeatureCount)
                                Dim LShort2 As New BeamShortening()
                                MyBeam1.AddFeature(LShort2)
                                LShort2.Set(Me.m_arrMyPoints(iCounter + 1), GetBisectingPerpendicularVector(Me.m_arrMyPoints(iCounter + 1), Me.m_arrMyPoints(iCounter), Me.m_arrMyPoints(iCounter + 2)), Beam.eEnd.kEnd)
                                FinalizeObjectAsCreatedObjectInformation(LShort2, arrCOI, "Feature", m_FeatureCount)
                        End Select
                    End If
                    MyBeam1.ReprMode = 1
                    MyBeam1.StructuralMember = eBoolean.kFalse
                    CreatedElements.Add(MyBeam1)
                End If
                If iCounter > 0 Then
                    ' Each beam from the second one on is welded at its start point to the element
                    ' added before it.
                    CreateWeldAt(arrCOI, WeldType, WeldSize, CreatedElements(CreatedElements.Count - 2), MyBeam1, Me.m_arrMyPoints(iCounter), Vector3d.kXAxis, Vector3d.kYAxis, WeldNo)
                End If
            Next
        End If
        ' Succeeds when legs plus bends equal the segment count. For example, 4 rounded corners
        ' give 6 points, and 3 legs + 2 bends = 5 = 6 - 1; 4 sharp corners give 3 beams + 0 = 3.
        ' The check assumes CreatedElements starts empty.
        If CreatedElements.Count + iBendCount = Me.m_arrMyPoints.Count - 1 Then
            Create = True
        End If
    End Function
    ''' <summary>
    ''' Create straight no notching.
    ''' For temporaily structural.
    ''' </summary>
    Public Function Create(ByRef arrCOI As List(Of CreatedObjectInformation), ByRef CreatedElements As List(Of FilerObject), ByVal Role As String, ByRef RoleNo As Integer, Optional ByVal EndExtension As Double = 0) As Boolean

        ' Same expected bend count as the weld overload. No bends are created here, so it only
        ' balances the final check.
        Dim iBendCount As Integer = Convert.ToInt32((Me.m_arrMyPoints.Count / 2) - 1)
        ' Beams are created only for rounded-corner geometry; with no bend radius, nothing is
        ' added.
        If Me.m_dBendRadius > 0 Then
            For iCounter = 0 To Me.m_arrMyPoints.Count - 1 Step 2
                Dim vDir As Vector3d = GetVectorBetweenPoints(Me.m_arrMyPoints(iCounter + 1), Me.m_arrMyPoints(iCounter))
                ' The two ends of each leg are moved by EndExtension in opposite senses along the
                ' leg, so both ends change length by the same amount.
                Dim p1 As Point3d = GetPointInDirection(Me.m_arrMyPoints(iCounter), vDir, EndExtension)
                Dim p2 As Point3d = GetPointInDirection(Me.m_arrMyPoints(iCounter + 1), vDir, -EndExtension)
                Dim MyBeam1 As New StraightBeam(Me.m_sProfileName, p1, p2, Vector3d.kZAxis)
                'Corner straight beams
                MyBeam1.RefAxis = Beam.eRefAxis.kContourCenter
                MyBeam1.StructuralMember = eBoolean.kFalse
                If FinalizeObjectAsCreatedObjectInformation(MyBeam1, arrCOI, Role, RoleNo) Then
                    CreatedElements.Add(MyBeam1)
                End If
            Next
        End If
        ' Passes when every straight leg was registered: for 6 points, 3 legs + 2 = 5.
        If CreatedElements.Count + iBendCount = Me.m_arrMyPoints.Count - 1 Then
            Create = True
        End If
    End Function
End Class
