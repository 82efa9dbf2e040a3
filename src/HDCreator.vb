' Builds a cage of bars as Advance Steel PolyBeam objects, laid out around an origin in a local
' X/Y/Z frame: a rectangular grid of I, J, flat-J, round-J or U bars, a ring, or a three-bar
' triangle. A caller sets up one HDCreator in a fixed order: frame vectors, offset, counts and
' spacings, base plate thickness, cage shape, then arranger. The order matters because each step
' reads state the earlier ones leave behind. SetCageShape sizes a grid of per-bar direction
' vectors and CageBoltArranger fills it. Create then dispatches to a cage builder, which walks the
' layout, asks a per-type bar builder for a polyline from the imported geometry helpers, and
' records each bar as a BoltGroup. Those groups feed the point queries, which cut the bars' curves
' with planes normal to the Z vector.
Imports Autodesk.AdvanceSteel.Geometry
Imports HDBoltCage.Enums
Imports HDBoltCage.Geometry
Imports BoltValues = HDBoltCage.PolylineFunc.BoltValues

''' <summary>
''' One instance holds one cage's settings and keeps everything it creates. The bar list, the curve
''' list and the rotation-vector list are only ever appended to, so a second Create on the same
''' instance keeps the first run's bars in every later query.
''' </summary>
Public Class HDCreator
    ''' <summary>
    ''' How a BoltConfig row's Radius is read: a number, or a %D formula.
    ''' </summary>
    Public Enum eRadiusType
        Constant = 0
        FromFormula = 1
    End Enum
    ''' <summary>
    ''' Filled by the cage builders with one BoltGroup per bar, in creation order. The curve
    ''' gathering behind the point queries and the plane step at the end of Create walk every entry.
    ''' </summary>
    Public p_CreatedBolts As New List(Of BoltGroup)

    ''' <summary>
    ''' Decides which branch Create takes and which bar builder each cage builder calls.
    ''' </summary>
    Private m_eCreateType As eHDCreateType
    ''' <summary>
    ''' Receives the curves of every bar polyline, appended by each bar builder on every Create.
    ''' </summary>
    Private m_lBoltCurves As New List(Of Curve3d)
    Private m_eProjType As eHDProjectionType

    ''' <summary>
    ''' Moved by SetOffset and overwritten by Rotation_Rad. The cage builders, the base plate planes
    ''' and the point queries each measure from its value at the moment they run.
    ''' </summary>
    Private m_ptOrigin As Point3d
    Private m_matInsertMatrix As Matrix3d
    Private m_vXvector As Vector3d
    Private m_vYvector As Vector3d
    Private m_vZvector As Vector3d
    Private m_dRotationRad As Double
    ''' <summary>
    ''' One direction per ring bar, in creation order, read back through the default property
    ''' CirRotationVec.
    ''' </summary>
    Private m_lstRotationVectors As New List(Of Vector3d)
    Private m_eCageShape As eCageShape = eCageShape.CageRectangular
    Private m_eCageArranger As eCageBoltArranger = eCageBoltArranger.None

    ''' <summary>
    ''' Jagged grid of per-bar directions that SetCageShape sizes and CageBoltArranger fills. A cage
    ''' builder reads entry (row, item) for the bar at the same layout position. Rectangular cages
    ''' have XCount rows of YCount entries, rings one row of XCount, and triangles a row of one and
    ''' a row of two.
    ''' </summary>
    Private m_ArrangerAngles As New List(Of List(Of Vector3d))

    ''' <summary>
    ''' Built only by the BasePlateThickness setter and Nothing until then. GetUpperPoints,
    ''' GetLowerPoints and the plane step in Create use whatever they hold.
    ''' </summary>
    Private m_pTopOfBP As Plane
    Private m_pBtmOfBP As Plane
    Private m_bIgnoreInnerBolts As Boolean = False
    Private m_bFlipCircularBoltVector As Boolean = False
    Private m_dXOffset As Double
    Private m_dYOffset As Double
    Private m_dXSpace As Double
    Private m_iXCount As Int32
    Private m_dYSpace As Double
    Private m_iYCount As Int32
    Private m_dRadius As Double
    Private m_dLegExtension As Double
    Private m_dProjection As Double
    ''' <summary>
    ''' Set through ProjectionOnFlatJ and used only as the J return of flat J bars.
    ''' </summary>
    Private m_dProjection3 As Double
    Private m_dGroutThickness As Double
    Private m_dEmbedment As Double
    Private m_dBasePlateThickness As Double
    Private m_sBarProfile As String
    Private m_sBarMaterial As String
    Private m_sThreadNoteGeneral As String
    Private m_sThreadNoteInter As String
#Region "Constructor Function"
    ''' <summary>
    ''' Stores the type and origin only. No frame vectors exist yet, so a SetInsertVectors call must
    ''' come before any member that reads the X, Y or Z vector fields.
    ''' </summary>
    Public Sub New(ByVal HDType As eHDCreateType, ByVal HDProjType As eHDProjectionType, ByVal OriginPoint As Point3d)
        m_eCreateType = HDType
        m_eProjType = HDProjType
        m_ptOrigin = OriginPoint
    End Sub

    ''' <summary>
    ''' Builds the insert matrix on the current origin from the given vectors but leaves the three
    ''' vector fields as they are. Those fields take values from this matrix only when Rotation_Rad
    ''' later calls GetCoordSystem.
    ''' </summary>
    Public Sub SetInsertVectors(ByVal XVector As Vector3d, ByVal YVector As Vector3d, ByVal PlanViewCageVector As Vector3d)
        m_matInsertMatrix = New Autodesk.AdvanceSteel.Geometry.Matrix3d
        m_matInsertMatrix.SetCoordSystem(m_ptOrigin, XVector, YVector, PlanViewCageVector)
    End Sub

    ''' <summary>
    ''' Takes the cage's X direction from the beam matrix's Z component and its Y direction from the
    ''' Y component. It then derives Z as X cross Y, so Z is normal to the plane the bars are laid
    ''' out in, and rebuilds the insert matrix on the current origin.
    ''' </summary>
    Public Sub SetInsertVectors(ByVal BeamInsertMat As Matrix3d)
        m_vXvector = GetMatrixComponent(BeamInsertMat, norvalin_eMatrixVectors.norvalin_ZVector)
        m_vYvector = GetMatrixComponent(BeamInsertMat, norvalin_eMatrixVectors.norvalin_YVector)
        m_vZvector = m_vXvector.CrossProduct(m_vYvector)
        m_matInsertMatrix = New Autodesk.AdvanceSteel.Geometry.Matrix3d
        m_matInsertMatrix.SetCoordSystem(m_ptOrigin, m_vXvector, m_vYvector, m_vZvector)
    End Sub

    ''' <summary>
    ''' Shifts the origin along the frame's X vector, then along its Y vector, so the vectors must
    ''' be set first. Offsets add up over repeated calls. The insert matrix is not rebuilt, so
    ''' InsertMatrix and HDCageOrigin keep the origin the matrix was built with. Because
    ''' Rotation_Rad reloads the origin from that matrix, the order of this call and Rotation_Rad
    ''' changes where the cage ends up.
    ''' </summary>
    Public Sub SetOffset(ByVal XOffset As Double, ByVal YOffset As Double)
        m_dXOffset = XOffset
        m_dYOffset = YOffset
        m_ptOrigin = GetPointInDirection(m_ptOrigin, m_vXvector, m_dXOffset)
        m_ptOrigin = GetPointInDirection(m_ptOrigin, m_vYvector, m_dYOffset)
    End Sub
    ''' <summary>
    ''' The counts and spacings are read by SetCageShape, the cage builders and GetCageSize, so this
    ''' call must come before SetCageShape. On a ring, XSpacing is the distance from the centre to
    ''' each bar and XCount the number of bars. On a triangle, the counts only scale the corner
    ''' offsets.
    ''' </summary>
    Public Sub SetSpacing(ByVal XSpacing As Double, ByVal YSpacing As Double, ByVal XCount As Int32, ByVal YCount As Int32)
        m_dXSpace = XSpacing
        m_dYSpace = YSpacing
        m_iXCount = XCount
        m_iYCount = YCount
    End Sub

    ''' <summary>
    ''' Becomes the Note of every bar the builders create.
    ''' </summary>
    Public WriteOnly Property SetItemNote As String
        Set(ByVal value As String)
            m_sThreadNoteGeneral = value
        End Set
    End Property

    ''' <summary>
    ''' The setter fixes both planes from the origin and Z vector as they are at that moment. The
    ''' bottom plane passes through the origin and the top plane lies the thickness further along Z,
    ''' both with Z as normal. Later offset or rotation changes do not move them, so set this once
    ''' the frame and offset are final.
    ''' </summary>
    Public Property BasePlateThickness As Double
        Get
            Return m_dBasePlateThickness
        End Get
        Set(ByVal value As Double)
            m_dBasePlateThickness = value
            m_pTopOfBP = New Plane(GetPointInDirection(m_ptOrigin, m_vZvector, m_dBasePlateThickness), m_vZvector)
            m_pBtmOfBP = New Plane(m_ptOrigin, m_vZvector)
        End Set
    End Property

    ''' <summary>
    ''' Turns the insert matrix about its own Z component by the value in radians. It then reads the
    ''' origin and all three frame vectors back from the rotated matrix, replacing whatever
    ''' SetInsertVectors or SetOffset left in those fields. Each call rotates the already rotated
    ''' matrix again.
    ''' </summary>
    Public WriteOnly Property Rotation_Rad As Double
        Set(ByVal value As Double)
            m_dRotationRad = value

            m_matInsertMatrix = RotateAroundAxisByValue(m_matInsertMatrix, GetMatrixComponent(m_matInsertMatrix, norvalin_eMatrixVectors.norvalin_ZVector), m_dRotationRad)
            m_matInsertMatrix.GetCoordSystem(m_ptOrigin, m_vXvector, m_vYvector, m_vZvector)
        End Set
    End Property

    ''' <summary>
    ''' Appends rows of zero vectors to the direction grid, shaped for the chosen layout. Rows are
    ''' added to any already present, so this setter should run once per instance, after SetSpacing.
    ''' Example: a rectangular cage with XCount 3 and YCount 4 gets three rows of four entries.
    ''' </summary>
    Public WriteOnly Property SetCageShape As eCageShape
        Set(ByVal value As eCageShape)
            m_eCageShape = value
            Select Case m_eCageShape
                Case eCageShape.CageRectangular
                    Dim AngleList As List(Of Vector3d) = Nothing
                    ' A new list is started when the inner index is 0, so each outer pass yields
                    ' one row. With YCount 0 no list is made, and the row added is whatever the
                    ' local last held (Nothing on the first pass).
                    For ii = 0 To (m_iXCount - 1)
                        For jj = 0 To (m_iYCount - 1)
                            If jj = 0 Then
                                AngleList = New List(Of Vector3d)
                                AngleList.Add(New Vector3d())
                            Else
                                AngleList.Add(New Vector3d())
                            End If
                        Next
                        m_ArrangerAngles.Add(AngleList)
                    Next

                Case eCageShape.CageCircular
                    Dim AngleList As List(Of Vector3d) = Nothing
                    ' The exit test is already true after the first pass, so exactly one row of
                    ' XCount entries is built, one per ring bar.
                    Dim jj = 0
                    Do
                        For ii = 0 To (m_iXCount - 1)
                            If ii = 0 Then
                                AngleList = New List(Of Vector3d)
                                AngleList.Add(New Vector3d())
                            Else
                                AngleList.Add(New Vector3d())
                            End If
                        Next
                        m_ArrangerAngles.Add(AngleList)
                        jj += 1
                    Loop Until jj > 0

                ' A triangle always gets a row of one entry for the apex bar and a row of two for
                ' the base bars, whatever the counts. This matches the three bars CreateIJCageTri
                ' places.
                Case eCageShape.CageTriangular
                    Dim AngleList As List(Of Vector3d) = Nothing

                    AngleList = New List(Of Vector3d)
                    AngleList.Add(New Vector3d())
                    m_ArrangerAngles.Add(AngleList)

                    AngleList = Nothing
                    AngleList = New List(Of Vector3d)
                    AngleList.Add(New Vector3d())
                    AngleList.Add(New Vector3d())
                    m_ArrangerAngles.Add(AngleList)
            End Select

        End Set
    End Property

    ''' <summary>
    ''' Read only by CreateIJCage. Ring, triangle and U-row cages place every bar.
    ''' </summary>
    Public Property IgnoreInnerBolts As Boolean
        Get
            Return m_bIgnoreInnerBolts
        End Get
        Set(ByVal value As Boolean)
            m_bIgnoreInnerBolts = value
        End Set
    End Property
    ''' <summary>
    ''' Used as the width extension of all three J bar kinds.
    ''' </summary>
    Public Property LegExtension As Double
        Get
            Return m_dLegExtension
        End Get
        Set(ByVal value As Double)
            m_dLegExtension = value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged as the projection of every bar builder.
    ''' </summary>
    Public Property ProjectionFromUBP As Double
        Get
            Return m_dProjection
        End Get
        Set(ByVal value As Double)
            m_dProjection = value
        End Set
    End Property

    Public Property ProjectionOnFlatJ As Double
        Get
            Return m_dProjection3
        End Get
        Set(ByVal value As Double)
            m_dProjection3 = value
        End Set
    End Property

    Public Property GroutThickness As Double
        Get
            Return m_dGroutThickness
        End Get
        Set(ByVal value As Double)
            m_dGroutThickness = value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged as the radius of every bar builder.
    ''' </summary>
    Public Property Radius As Double
        Get
            Return m_dRadius
        End Get
        Set(ByVal value As Double)
            m_dRadius = value
        End Set
    End Property
    Public Property EmbedmentFromUBP As Double
        Get
            Return m_dEmbedment
        End Get
        Set(ByVal value As Double)
            m_dEmbedment = value
        End Set
    End Property
    Public Property BarProfile As String
        Get
            Return m_sBarProfile
        End Get
        Set(ByVal value As String)
            m_sBarProfile = value
        End Set
    End Property

    Public WriteOnly Property Material As String
        Set(ByVal value As String)
            m_sBarMaterial = value
        End Set
    End Property


    ''' <summary>
    ''' Passed to GetU and every J polyline builder for any shape. For a ring of plain J bars it
    ''' also switches CreatedBoltGroupCurves between outer straights only and all curves.
    ''' </summary>
    Public Property FlipCircularBoltVector As Boolean
        Get
            Return m_bFlipCircularBoltVector
        End Get
        Set(ByVal value As Boolean)
            m_bFlipCircularBoltVector = value
        End Set
    End Property

    ''' <summary>
    ''' Overwrites the direction grid according to shape and arranger, so SetCageShape and the frame
    ''' vectors must already be set. Rectangles and triangles map the same arranger names to
    ''' different vectors: Left is the negated X vector for a rectangle but X itself for a triangle.
    ''' </summary>
    Public Property CageBoltArranger As eCageBoltArranger
        Set(ByVal value As eCageBoltArranger)
            m_eCageArranger = value
            Select Case m_eCageShape
                Case eCageShape.CageRectangular
                    Select Case m_eCageArranger
                        ' None leaves the zero vectors in place. CreateIJCage then passes Nothing
                        ' instead, and each bar falls back to the X vector.
                        Case eCageBoltArranger.None

                        Case eCageBoltArranger.Left
                            AdjustArrangerListBySingleVector(GetVectorInverse(m_vXvector, False))
                        Case eCageBoltArranger.Right
                            AdjustArrangerListBySingleVector(m_vXvector)

                        Case eCageBoltArranger.Out_Horizontal
                            AdjustArrangerListBySingleVectorOppA(m_vYvector)
                        Case eCageBoltArranger.Out_Vertical
                            AdjustArrangerListBySingleVectorOppB(m_vXvector)

                        Case eCageBoltArranger.Out_Horizontal_Opp
                            AdjustArrangerListBySingleVectorOppA(GetVectorInverse(m_vYvector, False))
                        Case eCageBoltArranger.Out_Vertical_Opp
                            AdjustArrangerListBySingleVectorOppB(GetVectorInverse(m_vXvector, False))

                        ' Both outward arrangers hand the helper the Y vector and the negated X
                        ' vector; only the Top flag differs.
                        Case eCageBoltArranger.Outwards_Top
                            AdjustArrangerListByVectorSide(m_vYvector, GetVectorInverse(m_vXvector, False), True)
                        Case eCageBoltArranger.Outwards_Side

                            AdjustArrangerListByVectorSide(m_vYvector, GetVectorInverse(m_vXvector, False), False)
                        Case eCageBoltArranger.Corners
                            AdjustArrangerListByCorners(m_vYvector, GetVectorInverse(m_vXvector, False))
                    End Select

                Case eCageShape.CageCircular

                    ' Divides the full turn evenly and rotates the X vector about Z once per bar.
                    ' For XCount 4 the step is 90 degrees, giving X, then X turned by 90, 180 and
                    ' 270 degrees. Every arranger value, None included, takes this path. Since
                    ' CreateIJCageCirc places each bar along its entry, the setter must be called
                    ' for a ring, or the bars are placed along the zero vectors left by
                    ' SetCageShape.
                    Dim StepAngle As Double = DegreesToRadians(360 / m_iXCount)
                    For ii = 0 To (m_iXCount - 1)
                        Dim BoltDirection As Vector3d = New Vector3d(m_vXvector).RotateBy(ii * StepAngle, m_vZvector)
                        m_ArrangerAngles.Item(0).Item(ii) = BoltDirection

                    Next

                Case eCageShape.CageTriangular
                    Select Case m_eCageArranger
                        Case eCageBoltArranger.None

                        Case eCageBoltArranger.Left
                            AdjustArrangerListBySingleVector(m_vXvector)
                        Case eCageBoltArranger.Right
                            AdjustArrangerListBySingleVector(GetVectorInverse(m_vXvector, False))

                        Case eCageBoltArranger.Out_Horizontal
                            AdjustArrangerListBySingleVectorOppA(m_vXvector)
                        Case eCageBoltArranger.Out_Vertical
                            AdjustArrangerListBySingleVectorOppB(m_vYvector)

                        Case eCageBoltArranger.Out_Horizontal_Opp
                            AdjustArrangerListBySingleVectorOppA(GetVectorInverse(m_vXvector, False))
                        Case eCageBoltArranger.Out_Vertical_Opp
                            AdjustArrangerListBySingleVectorOppB(GetVectorInverse(m_vYvector, False))

                        ' For a triangle, both outward arrangers give the same directions.
                        Case eCageBoltArranger.Outwards_Top
                            AdjustArrangerListByVectorSideTri(m_vYvector, m_vXvector)
                        Case eCageBoltArranger.Outwards_Side

                            AdjustArrangerListByVectorSideTri(m_vYvector, m_vXvector)
                        Case eCageBoltArranger.Corners
                            AdjustArrangerListByCornersTri(m_vXvector, GetVectorInverse(m_vYvector, False))
                    End Select

            End Select
        End Set
        Get
            Return m_eCageArranger
        End Get
    End Property


    ''' <summary>
    ''' Every entry gets its own copy of the one direction.
    ''' </summary>
    Private Sub AdjustArrangerListBySingleVector(ByVal Direction As Vector3d)
        For ii = 0 To m_ArrangerAngles.Count - 1
            For jj = 0 To m_ArrangerAngles.Item(ii).Count - 1
                m_ArrangerAngles.Item(ii).Item(jj) = New Vector3d(Direction)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Splits within each row: entries whose index is below half the row length get the direction,
    ''' the rest its inverse. The halving is floating-point, so an odd row puts its middle entry in
    ''' the first half. With four entries, 0 and 1 get the direction; with three, 0 and 1 still do,
    ''' since 1 is below 1.5. Rectangular rows run along Y, so each column of the grid is split at
    ''' its Y middle.
    ''' </summary>
    Private Sub AdjustArrangerListBySingleVectorOppA(ByVal Direction As Vector3d)
        For ii = 0 To m_ArrangerAngles.Count - 1
            For jj = 0 To m_ArrangerAngles.Item(ii).Count - 1
                If jj < (m_ArrangerAngles.Item(ii).Count / 2) Then
                    m_ArrangerAngles.Item(ii).Item(jj) = Direction
                Else
                    m_ArrangerAngles.Item(ii).Item(jj) = GetVectorInverse(Direction, False)
                End If

            Next
        Next
    End Sub

    ''' <summary>
    ''' Splits by row instead: rows whose index is below half the row count get the direction in
    ''' every entry, and later rows get the inverse. With three rows, rows 0 and 1 get the direction
    ''' and row 2 the inverse. For a triangle, the apex row gets the direction and the base row the
    ''' inverse.
    ''' </summary>
    Private Sub AdjustArrangerListBySingleVectorOppB(ByVal Direction As Vector3d)
        For ii = 0 To m_ArrangerAngles.Count - 1
            For jj = 0 To m_ArrangerAngles.Item(ii).Count - 1
                If ii < (m_ArrangerAngles.Count / 2) Then
                    m_ArrangerAngles.Item(ii).Item(jj) = Direction
                Else
                    m_ArrangerAngles.Item(ii).Item(jj) = GetVectorInverse(Direction, False)
                End If

            Next
        Next
    End Sub

    ''' <summary>
    ''' With Top set, the first and last entry of every row get Direction1 and its inverse. Entries
    ''' between them get the inverse of Direction2 in the first half of the rows and Direction2 in
    ''' the second half. Without Top, the whole first row gets the inverse of Direction2, the whole
    ''' last row Direction2, and middle rows split at their own midpoint between Direction1 and its
    ''' inverse. CageBoltArranger passes Y and the negated X, and CreateIJCage lays rows along +X
    ''' and entries along +Y, so each vector points from its bar toward the grid interior.
    ''' </summary>
    Private Sub AdjustArrangerListByVectorSide(ByVal Direction1 As Vector3d, ByVal Direction2 As Vector3d, ByVal Top As Boolean)
        Select Case Top
            Case True
                For iif As Integer = 0 To m_ArrangerAngles.Count - 1
                    Dim IFcount = m_ArrangerAngles.Item(iif).Count
                    For jj = 0 To IFcount - 1
                        Select Case iif
                            Case 0
                                ' Select Case takes the first match, so a row of one entry gets
                                ' Direction1 rather than its inverse, and a single-row grid is
                                ' handled by the first-row case.
                                Select Case jj
                                    Case 0
                                        m_ArrangerAngles.Item(iif).Item(jj) = Direction1
                                    Case IFcount - 1
                                        m_ArrangerAngles.Item(iif).Item(jj) = GetVectorInverse(Direction1, False)
                                    Case Else
                                        m_ArrangerAngles.Item(iif).Item(jj) = GetVectorInverse(Direction2, False)
                                End Select

                            Case m_ArrangerAngles.Count - 1
                                Select Case jj
                                    Case 0
                                        m_ArrangerAngles.Item(iif).Item(jj) = Direction1
                                    Case IFcount - 1
                                        m_ArrangerAngles.Item(iif).Item(jj) = GetVectorInverse(Direction1, False)
                                    Case Else
                                        m_ArrangerAngles.Item(iif).Item(jj) = Direction2
                                End Select
                            Case Else
                                If iif < m_ArrangerAngles.Count / 2 Then
                                    Select Case jj
                                        Case 0
                                            m_ArrangerAngles.Item(iif).Item(jj) = Direction1
                                        Case IFcount - 1
                                            m_ArrangerAngles.Item(iif).Item(jj) = GetVectorInverse(Direction1, False)
                                        Case Else
                                            m_ArrangerAngles.Item(iif).Item(jj) = GetVectorInverse(Direction2, False)
                                    End Select

                                Else
                                    Select Case jj
                                        Case 0
                                            m_ArrangerAngles.Item(iif).Item(jj) = Direction1
                                        Case IFcount - 1
                                            m_ArrangerAngles.Item(iif).Item(jj) = GetVectorInverse(Direction1, False)
                                        Case Else
                                            m_ArrangerAngles.Item(iif).Item(jj) = Direction2
                                    End Select
                                End If
                        End Select
                    Next
                Next
            Case False
                For iif As Integer = 0 To m_ArrangerAngles.Count - 1
                    Dim IFcount = m_ArrangerAngles.Item(iif).Count
                    For jj = 0 To IFcount - 1
                        Select Case iif
                            Case 0
                                m_ArrangerAngles.Item(iif).Item(jj) = GetVectorInverse(Direction2, False)
                            Case m_ArrangerAngles.Count - 1
                                m_ArrangerAngles.Item(iif).Item(jj) = Direction2
                            Case Else
                                If jj < IFcount / 2 Then
                                    m_ArrangerAngles.Item(iif).Item(jj) = Direction1
                                Else
                                    m_ArrangerAngles.Item(iif).Item(jj) = GetVectorInverse(Direction1, False)
                                End If
                        End Select
                    Next
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Gives the apex bar the inverse of Direction1, and the two base bars the inverse of
    ''' Direction2 and Direction2 itself. With Y and X passed in, and CreateIJCageTri putting the
    ''' apex on +Y and the first base bar on +X, each of the three bars points back across the
    ''' triangle.
    ''' </summary>
    Private Sub AdjustArrangerListByVectorSideTri(ByVal Direction1 As Vector3d, ByVal Direction2 As Vector3d)
        m_ArrangerAngles.Item(0).Item(0) = GetVectorInverse(Direction1, False)
        m_ArrangerAngles.Item(1).Item(0) = GetVectorInverse(Direction2, False)
        m_ArrangerAngles.Item(1).Item(1) = Direction2
    End Sub

    ''' <summary>
    ''' Lays out the same edge pattern as the Top variant of AdjustArrangerListByVectorSide, but
    ''' handles the four corner bars differently. Each corner gets Direction1 turned about
    ''' Direction1 cross Direction2: by -45 and -135 degrees in the first row, and by 45 and 135 in
    ''' the last. Since that axis is normal to both directions, every corner vector ends up 45
    ''' degrees off the frame axes.
    ''' </summary>
    Private Sub AdjustArrangerListByCorners(ByVal Direction1 As Vector3d, ByVal Direction2 As Vector3d)
        Dim CornerVector3d As Vector3d = Direction1.CrossProduct(Direction2)
        For iif As Integer = 0 To m_ArrangerAngles.Count - 1
            Dim IFcount = m_ArrangerAngles.Item(iif).Count
            For jj = 0 To IFcount - 1
                Select Case iif
                    Case 0
                        Select Case jj
                            Case 0
                                m_ArrangerAngles.Item(iif).Item(jj) = New Vector3d(Direction1).RotateBy(DegreesToRadians(-45), CornerVector3d)
                            Case IFcount - 1
                                m_ArrangerAngles.Item(iif).Item(jj) = New Vector3d(Direction1).RotateBy(DegreesToRadians(-135), CornerVector3d)
                            Case Else
                                m_ArrangerAngles.Item(iif).Item(jj) = GetVectorInverse(Direction2, False)
                        End Select

                    Case m_ArrangerAngles.Count - 1
                        Select Case jj
                            Case 0
                                m_ArrangerAngles.Item(iif).Item(jj) = New Vector3d(Direction1).RotateBy(DegreesToRadians(45), CornerVector3d)
                            Case IFcount - 1
                                m_ArrangerAngles.Item(iif).Item(jj) = New Vector3d(Direction1).RotateBy(DegreesToRadians(135), CornerVector3d)
                            Case Else
                                m_ArrangerAngles.Item(iif).Item(jj) = Direction2
                        End Select
                    Case Else
                        If iif < m_ArrangerAngles.Count / 2 Then


                            Select Case jj
                                Case 0
                                    m_ArrangerAngles.Item(iif).Item(jj) = Direction1
                                Case IFcount - 1
                                    m_ArrangerAngles.Item(iif).Item(jj) = GetVectorInverse(Direction1, False)
                                Case Else
                                    m_ArrangerAngles.Item(iif).Item(jj) = GetVectorInverse(Direction2, False)
                            End Select

                        Else
                            Select Case jj
                                Case 0
                                    m_ArrangerAngles.Item(iif).Item(jj) = Direction1
                                Case IFcount - 1
                                    m_ArrangerAngles.Item(iif).Item(jj) = GetVectorInverse(Direction1, False)
                                Case Else
                                    m_ArrangerAngles.Item(iif).Item(jj) = Direction2
                            End Select

                        End If
                End Select
            Next
        Next
    End Sub

    ''' <summary>
    ''' The apex bar gets Direction2 unchanged. The two base bars get Direction1 turned by -135 and
    ''' -45 degrees about Direction1 cross Direction2. With X and the negated Y passed in, the apex
    ''' points along the negated Y and the base bars point 45 degrees off the frame axes.
    ''' </summary>
    Private Sub AdjustArrangerListByCornersTri(ByVal Direction1 As Vector3d, ByVal Direction2 As Vector3d)
        Dim CornerVector3d As Vector3d = Direction1.CrossProduct(Direction2)
        m_ArrangerAngles.Item(0).Item(0) = Direction2
        m_ArrangerAngles.Item(1).Item(0) = New Vector3d(Direction1).RotateBy(DegreesToRadians(-135), CornerVector3d)
        m_ArrangerAngles.Item(1).Item(1) = New Vector3d(Direction1).RotateBy(DegreesToRadians(-45), CornerVector3d)

    End Sub

#End Region
    Public ReadOnly Property InsertMatrix() As Matrix3d
        Get
            Return m_matInsertMatrix
        End Get
    End Property
    ''' <summary>
    ''' Read from the insert matrix rather than the origin field, so it differs from the point the
    ''' bars were laid out around whenever SetOffset has moved that field.
    ''' </summary>
    Public ReadOnly Property HDCageOrigin As Point3d
        Get
            Return Geometry.GetMatrixOrigin(m_matInsertMatrix)
        End Get
    End Property
    ''' <summary>
    ''' Returns the direction of the ring bar at that creation index. Only CreateIJCageCirc fills
    ''' this list, so for other shapes, or before Create, any index is out of range and List raises
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property CirRotationVec(Index As Int32) As Vector3d

        Get
            Return m_lstRotationVectors.Item(Index)
        End Get
    End Property
    ''' <summary>
    ''' Gathers the curves of every created bar for plane intersection. A ring of plain J bars that
    ''' are not flipped contributes only the straights GetStraightsFromList marks as outer relative
    ''' to CenterPoint. Every other shape and type, and flipped ring J bars, contribute all their
    ''' curves, so CenterPoint matters only in that one case.
    ''' </summary>
    Private ReadOnly Property CreatedBoltGroupCurves(ByVal CenterPoint As Point3d) As List(Of Curve3d)
        Get
            Dim BoltCurves As New List(Of Curve3d)
            For Each Bolt In p_CreatedBolts
                Select Case m_eCageShape
                    Case eCageShape.CageRectangular
                        BoltCurves.AddRange(Bolt.Curves)
                    Case eCageShape.CageTriangular
                        BoltCurves.AddRange(Bolt.Curves)

                    Case eCageShape.CageCircular
                        Select Case m_eCreateType
                            Case eHDCreateType.J_Type
                                Select Case m_bFlipCircularBoltVector
                                    Case True
                                        BoltCurves.AddRange(Bolt.Curves)
                                    Case Else
                                        BoltCurves.AddRange(GetStraightsFromList(Bolt.Curves, CenterPoint, WhichStraights.OuterStraights))
                                End Select

                            Case Else
                                BoltCurves.AddRange(Bolt.Curves)
                        End Select

                End Select
            Next

            Return BoltCurves
        End Get
    End Property
    ''' <summary>
    ''' Moves the origin Offset along Z, hands that point back through CenterPoint, and intersects
    ''' the bar curves with the plane through it normal to Z. That point is also the centre for the
    ''' ring filter. Example: an Offset of 0 cuts at the same height as the bottom-of-plate plane.
    ''' </summary>
    Public Function GetPointsAtOffset(ByVal Offset As Double, ByRef CenterPoint As Point3d) As List(Of Point3d)
        CenterPoint = GetPointInDirection(m_ptOrigin, m_vZvector, Offset)
        GetPointsAtOffset = GetPointsAtPlane(New Plane(CenterPoint, m_vZvector), CreatedBoltGroupCurves(CenterPoint))
    End Function

#Region "Output Functions"
    ''' <summary>
    ''' Intersects all bar curves with the top-of-plate plane, using the origin as centre for the
    ''' ring filter. BasePlateThickness must have been set, or the plane is Nothing.
    ''' </summary>
    Public Function GetUpperPoints() As List(Of Point3d)
        GetUpperPoints = GetPointsAtPlane(m_pTopOfBP, CreatedBoltGroupCurves(m_ptOrigin))
    End Function

    Public Function GetLowerPoints() As List(Of Point3d)
        GetLowerPoints = GetPointsAtPlane(m_pBtmOfBP, CreatedBoltGroupCurves(m_ptOrigin))
    End Function
#End Region
    ''' <summary>
    ''' Rectangular extents run centre to centre between the end bars: XCount 3 at 100 spacing gives
    ''' 2 times 100, which is 200, and a count of 1 gives 0. A ring reports twice the X spacing in
    ''' both directions, because CreateIJCageCirc places every bar that far from the centre. A
    ''' triangle reports the raw spacings.
    ''' </summary>
    Public Function GetCageSize(ByVal Direction As eCageDirection) As Double
        GetCageSize = 0.0
        Select Case m_eCageShape
            Case eCageShape.CageRectangular
                Select Case Direction
                    Case eCageDirection.CageDirection_X
                        GetCageSize = (m_iXCount - 1) * m_dXSpace
                    Case eCageDirection.CageDirection_Y
                        GetCageSize = (m_iYCount - 1) * m_dYSpace
                End Select
            Case eCageShape.CageCircular
                Select Case Direction
                    Case eCageDirection.CageDirection_X
                        GetCageSize = 2 * m_dXSpace
                    Case eCageDirection.CageDirection_Y
                        GetCageSize = 2 * m_dXSpace
                End Select
            Case eCageShape.CageTriangular
                Select Case Direction
                    Case eCageDirection.CageDirection_X
                        GetCageSize = m_dXSpace
                    Case eCageDirection.CageDirection_Y
                        GetCageSize = m_dYSpace
                End Select
        End Select
    End Function

    ''' <summary>
    ''' Dispatches on shape, then on bar type. Pairs with no branch, such as a rectangular XU, XI or
    ''' XJ cage or a triangular U cage, leave the result False. A rectangular U cage goes to
    ''' CreateUCage, while a ring of U bars goes through the ring builder. After any branch, every
    ''' BoltGroup in the bar list, including those from earlier calls, gets the base plate planes,
    ''' which are Nothing unless BasePlateThickness was set. The caller's list must exist, since the
    ''' builders add to it.
    ''' </summary>
    Public Function Create(ByRef CreatedBolts As List(Of Autodesk.AdvanceSteel.Modelling.PolyBeam)) As Boolean
        Create = False
        Select Case m_eCageShape
            Case eCageShape.CageRectangular
                Select Case m_eCreateType
                    Case eHDCreateType.XU_Type


                    Case eHDCreateType.XI_Type

                    Case eHDCreateType.XJ_Type

                    Case eHDCreateType.I_Type

                        Create = CreateIJCage(CreatedBolts)


                    Case eHDCreateType.J_Type

                        Create = CreateIJCage(CreatedBolts)

                    Case eHDCreateType.J_FlatType

                        Create = CreateIJCage(CreatedBolts)
                    Case eHDCreateType.J_RoundType

                        Create = CreateIJCage(CreatedBolts)

                    Case eHDCreateType.U_Type
                        Create = CreateUCage(CreatedBolts)

                End Select


            Case eCageShape.CageCircular
                Select Case m_eCreateType

                    Case eHDCreateType.I_Type

                        Create = CreateIJCageCirc(CreatedBolts)


                    Case eHDCreateType.J_Type

                        Create = CreateIJCageCirc(CreatedBolts)

                    Case eHDCreateType.J_FlatType

                        Create = CreateIJCageCirc(CreatedBolts)
                    Case eHDCreateType.J_RoundType

                        Create = CreateIJCageCirc(CreatedBolts)

                    Case eHDCreateType.U_Type
                        Create = CreateIJCageCirc(CreatedBolts)

                End Select
            Case eCageShape.CageTriangular
                Select Case m_eCreateType

                    Case eHDCreateType.I_Type

                        Create = CreateIJCageTri(CreatedBolts)


                    Case eHDCreateType.J_Type

                        Create = CreateIJCageTri(CreatedBolts)

                    Case eHDCreateType.J_FlatType

                        Create = CreateIJCageTri(CreatedBolts)
                    Case eHDCreateType.J_RoundType

                        Create = CreateIJCageTri(CreatedBolts)
                    Case eHDCreateType.U_Type

                End Select
        End Select
        For Each BoltGrp In p_CreatedBolts
            BoltGrp.SetTopAndBtmPlanesOfBasePlate(m_pTopOfBP, m_pBtmOfBP)
        Next
    End Function

#Region "U Type"


    ''' <summary>
    ''' Builds one straight row of U bars along Y, centred on the origin. For U_Type each bar spans
    ''' two grid positions, so a 2 by 4 grid gives 4 bars; CInt rounds a half value, left by an odd
    ''' product, to the nearest even whole number. The XU rule keeps two positions across one side:
    ''' X 2 and Y 5 gives 2 times 2 over 2, which is 2 bars, and X 4 and Y 3 gives 3 bars.
    ''' </summary>
    Private Function CreateUCage(ByRef CreatedBolts As List(Of Autodesk.AdvanceSteel.Modelling.PolyBeam)) As Boolean
        Dim QuantityOfBolts As Double = 0.0
        Select Case m_eCreateType
            Case eHDCreateType.U_Type
                QuantityOfBolts = (m_iXCount * m_iYCount) / 2

            Case eHDCreateType.XU_Type
                Select Case m_iXCount
                    Case 1, 2
                        Select Case m_iYCount
                            Case 2
                                QuantityOfBolts = (m_iXCount * m_iYCount) / 2
                            Case Is > 2
                                QuantityOfBolts = (m_iXCount * (m_iYCount - (m_iYCount - 2))) / 2
                        End Select
                    Case Is > 2
                        QuantityOfBolts = (m_iYCount * (m_iXCount - (m_iXCount - 2))) / 2
                End Select


            Case eHDCreateType.XI_Type

            Case eHDCreateType.XJ_Type

        End Select
        ' Steps back half the row length along -Y so the row is centred. Four bars at 100 spacing
        ' start at -150 and sit at -150, -50, 50 and 150 along Y.
        Dim StartPoint As Point3d = GetPointInDirection(m_ptOrigin, GetVectorInverse(m_vYvector, False), ((QuantityOfBolts - 1) * m_dYSpace) / 2)
        For ii = 0 To CInt(QuantityOfBolts) - 1
            Dim BoltOrigin As Point3d = GetPointInDirection(StartPoint, m_vYvector, m_dYSpace * ii)
            Dim Curves() As Curve3d = Nothing
            ' No direction is passed, so each U bar is built along the X vector.
            Dim bm As Autodesk.AdvanceSteel.Modelling.PolyBeam = CreateUBolt(BoltOrigin, Curves)
            p_CreatedBolts.Add(New BoltGroup(bm, BoltOrigin, Curves.ToList))
            CreatedBolts.Add(bm)
        Next
        Return (CreatedBolts.Count > 0)
    End Function

#End Region
#Region "I/J Type"
    ''' <summary>
    ''' Places an XCount by YCount grid centred on the origin, with the row index along X and the
    ''' entry index along Y, matching the layout of the direction grid.
    ''' </summary>
    Private Function CreateIJCage(ByRef CreatedBolts As List(Of Autodesk.AdvanceSteel.Modelling.PolyBeam)) As Boolean

        ' Half the grid span on each axis. Three columns at 100 give 100, so the grid starts 100
        ' back along -X and the bars sit at -100, 0 and 100.
        Dim XOff As Double = ((m_iXCount - 1) * m_dXSpace) / 2
        Dim YOff As Double = ((m_iYCount - 1) * m_dYSpace) / 2
        Dim ignoreX As Boolean = False
        Dim ignoreY As Boolean = False
        Dim GridStartPoint As Point3d = GetPointInDirection(GetPointInDirection(m_ptOrigin, GetVectorInverse(m_vXvector, False), XOff), GetVectorInverse(m_vYvector, False), YOff)
        For ii = 0 To (m_iXCount - 1)
            ' A bar counts as interior only when it is in neither the first nor the last column
            ' and neither the first nor the last row. With IgnoreInnerBolts on, only those bars
            ' are skipped, so a 4 by 4 grid keeps its 12 perimeter bars.
            ignoreX = (ii > 0 And ii < m_iXCount - 1)
            Dim XDistance As Double = ii * m_dXSpace
            For jj = 0 To (m_iYCount - 1)
                ignoreY = (jj > 0 And jj < m_iYCount - 1)
                Dim YDistance As Double = jj * m_dYSpace
                Dim FinalPoint As Point3d = GetPointInDirection(GetPointInDirection(GridStartPoint, m_vXvector, XDistance), m_vYvector, YDistance)
                If Not (ignoreX And ignoreY) Or Not m_bIgnoreInnerBolts Then
                    Dim Bolt As Autodesk.AdvanceSteel.Modelling.PolyBeam = Nothing
                    Dim Curves() As Curve3d = Nothing
                    Select Case m_eCreateType
                        Case eHDCreateType.I_Type
                            Bolt = CreateIBolt(FinalPoint, Curves)
                        Case eHDCreateType.J_Type
                            Bolt = CreateJBolt(FinalPoint, Curves, If(m_eCageArranger > eCageBoltArranger.None, m_ArrangerAngles.Item(ii).Item(jj), Nothing))

                        Case eHDCreateType.J_FlatType
                            Bolt = CreateJFlatBolt(FinalPoint, Curves, If(m_eCageArranger > eCageBoltArranger.None, m_ArrangerAngles.Item(ii).Item(jj), Nothing))

                        Case eHDCreateType.J_RoundType
                            Bolt = CreateJRoundBolt(FinalPoint, Curves, If(m_eCageArranger > eCageBoltArranger.None, m_ArrangerAngles.Item(ii).Item(jj), Nothing))
                    End Select
                    p_CreatedBolts.Add(New BoltGroup(Bolt, FinalPoint, Curves.ToList))
                    CreatedBolts.Add(Bolt)
                End If
            Next
        Next

        Return (CreatedBolts.Count > 0)
    End Function
    ''' <summary>
    ''' Places XCount bars on a ring of radius XSpace around the origin, since the zero offsets
    ''' leave the centre on the origin. Each bar sits along its entry in the first row of the
    ''' direction grid, and that same vector is passed to the bar builder. Example: XCount 4 and
    ''' XSpace 150 put bars 150 along X and along X turned by 90, 180 and 270 degrees. Each
    ''' direction is also appended to the rotation list in bar order.
    ''' </summary>
    Private Function CreateIJCageCirc(ByRef CreatedBolts As List(Of Autodesk.AdvanceSteel.Modelling.PolyBeam)) As Boolean

        Dim XOff As Double = 0.0
        Dim YOff As Double = 0.0
        Dim CageCentre As Point3d = GetPointInDirection(GetPointInDirection(m_ptOrigin, GetVectorInverse(m_vXvector, False), XOff), GetVectorInverse(m_vYvector, False), YOff)
        For ii = 0 To (m_iXCount - 1)
            Dim ArrowRotationVector As Vector3d = m_ArrangerAngles.Item(0).Item(ii)
            Dim FinalPoint As Point3d = GetPointInDirection(CageCentre, ArrowRotationVector, m_dXSpace)
            m_lstRotationVectors.Add(ArrowRotationVector)

            Dim Bolt As Autodesk.AdvanceSteel.Modelling.PolyBeam = Nothing
            Dim Curves() As Curve3d = Nothing
            Select Case m_eCreateType
                Case eHDCreateType.I_Type
                    Bolt = CreateIBolt(FinalPoint, Curves, ArrowRotationVector)
                Case eHDCreateType.J_Type
                    Bolt = CreateJBolt(FinalPoint, Curves, ArrowRotationVector)

                Case eHDCreateType.J_FlatType
                    Bolt = CreateJFlatBolt(FinalPoint, Curves, ArrowRotationVector)

                Case eHDCreateType.J_RoundType
                    Bolt = CreateJRoundBolt(FinalPoint, Curves, ArrowRotationVector)

                Case eHDCreateType.U_Type
                    Bolt = CreateUBolt(FinalPoint, Curves, ArrowRotationVector)
            End Select
            p_CreatedBolts.Add(New BoltGroup(Bolt, FinalPoint, Curves.ToList))
            CreatedBolts.Add(Bolt)
        Next

        Return (CreatedBolts.Count > 0)
    End Function
    ''' <summary>
    ''' Places exactly three bars, using the counts only to size the triangle. The apex sits YOff
    ''' along +Y, and the two base bars sit at plus and minus XOff along X and YOff along -Y.
    ''' Example: counts 2 and 2 with spacings 300 and 200 give XOff 150 and YOff 100, so the bars
    ''' are at (0, 100), (150, -100) and (-150, -100) in the frame.
    ''' </summary>
    Private Function CreateIJCageTri(ByRef CreatedBolts As List(Of Autodesk.AdvanceSteel.Modelling.PolyBeam)) As Boolean

        Dim XOff As Double = ((m_iXCount - 1) * m_dXSpace) / 2
        Dim YOff As Double = ((m_iYCount - 1) * m_dYSpace) / 2
        Dim CageCentre As Point3d = m_ptOrigin

        Dim FinalPoint As Point3d = GetPointInDirection(GetPointInDirection(CageCentre, m_vXvector, 0), m_vYvector, YOff)

        Dim ArrowRotationVector As Vector3d = m_ArrangerAngles.Item(0).Item(0)
        Dim Bolt As Autodesk.AdvanceSteel.Modelling.PolyBeam = Nothing
        Dim Curves() As Curve3d = Nothing
        Select Case m_eCreateType
            Case eHDCreateType.I_Type
                Bolt = CreateIBolt(FinalPoint, Curves, ArrowRotationVector)
            Case eHDCreateType.J_Type
                Bolt = CreateJBolt(FinalPoint, Curves, ArrowRotationVector)

            Case eHDCreateType.J_FlatType
                Bolt = CreateJFlatBolt(FinalPoint, Curves, ArrowRotationVector)

            Case eHDCreateType.J_RoundType
                Bolt = CreateJRoundBolt(FinalPoint, Curves, ArrowRotationVector)

        End Select
        p_CreatedBolts.Add(New BoltGroup(Bolt, FinalPoint, Curves.ToList))
        CreatedBolts.Add(Bolt)
        Bolt = Nothing

        FinalPoint = GetPointInDirection(GetPointInDirection(CageCentre, m_vXvector, XOff), m_vYvector, -YOff)
        ArrowRotationVector = m_ArrangerAngles.Item(1).Item(0)
        ' The curve array is cleared before each placement so the next builder fills a fresh one
        ' through its ByRef parameter.
        Curves = Nothing
        Select Case m_eCreateType
            Case eHDCreateType.I_Type
                Bolt = CreateIBolt(FinalPoint, Curves, ArrowRotationVector)
            Case eHDCreateType.J_Type
                Bolt = CreateJBolt(FinalPoint, Curves, ArrowRotationVector)

            Case eHDCreateType.J_FlatType
                Bolt = CreateJFlatBolt(FinalPoint, Curves, ArrowRotationVector)

            Case eHDCreateType.J_RoundType
                Bolt = CreateJRoundBolt(FinalPoint, Curves, ArrowRotationVector)

        End Select
        p_CreatedBolts.Add(New BoltGroup(Bolt, FinalPoint, Curves.ToList))
        CreatedBolts.Add(Bolt)
        Bolt = Nothing

        FinalPoint = GetPointInDirection(GetPointInDirection(CageCentre, m_vXvector, -XOff), m_vYvector, -YOff)
        ArrowRotationVector = m_ArrangerAngles.Item(1).Item(1)
        Curves = Nothing
        Select Case m_eCreateType
            Case eHDCreateType.I_Type
                Bolt = CreateIBolt(FinalPoint, Curves, ArrowRotationVector)
            Case eHDCreateType.J_Type
                Bolt = CreateJBolt(FinalPoint, Curves, ArrowRotationVector)

            Case eHDCreateType.J_FlatType
                Bolt = CreateJFlatBolt(FinalPoint, Curves, ArrowRotationVector)

            Case eHDCreateType.J_RoundType
                Bolt = CreateJRoundBolt(FinalPoint, Curves, ArrowRotationVector)

        End Select
        p_CreatedBolts.Add(New BoltGroup(Bolt, FinalPoint, Curves.ToList))
        CreatedBolts.Add(Bolt)
        Bolt = Nothing

        Return (CreatedBolts.Count > 0)

    End Function

#Region "U Magic Functions"
    ''' <summary>
    ''' Packs the bar dimensions into BoltValues with no J return. The U width comes from the Y
    ''' spacing on a ring and from the X spacing otherwise. GetU builds the polyline along the
    ''' chosen direction. Its curves go back through MyCurves and into the shared curve list, and
    ''' the PolyBeam is made from the bar profile, the polyline and the Y vector, then tagged with
    ''' material and note as a non-structural member.
    ''' </summary>
    Private Function CreateUBolt(ByVal OriginPoint As Point3d, ByRef MyCurves() As Curve3d, Optional ByVal RotationVec As Vector3d = Nothing) As Autodesk.AdvanceSteel.Modelling.PolyBeam
        Dim BoltProps As New BoltValues
        With BoltProps
            .Embedment = EmbedmentFromUBP
            .Radius = Radius
            .Projection = ProjectionFromUBP
            .Width_Extension = If(m_eCageShape = eCageShape.CageCircular, m_dYSpace, m_dXSpace)

            .JReturn = 0.0
        End With

        Dim bv3 As Vector3d = Nothing
        ' Nothing means the X vector; any passed vector is used as given.
        Select Case IsNothing(RotationVec)
            Case True
                bv3 = m_vXvector
            Case False
                bv3 = RotationVec
        End Select


        Dim MyPolyLine3D As Autodesk.AdvanceSteel.Geometry.Polyline3d = GetU(OriginPoint, BoltProps, bv3, m_vZvector, m_bFlipCircularBoltVector)
        ' GetCurves fills the caller's array through MyCurves, and the cage builders turn that
        ' array into the bar's BoltGroup curve list.
        MyPolyLine3D.GetCurves(MyCurves)
        m_lBoltCurves.AddRange(MyCurves)
        Dim bm As New Autodesk.AdvanceSteel.Modelling.PolyBeam(m_sBarProfile, MyPolyLine3D, m_vYvector)
        bm.Material = m_sBarMaterial
        bm.NoteUsedForNumbering = 1
        bm.Note = m_sThreadNoteGeneral
        bm.StructuralMember = False
        Return bm
    End Function

    ''' <summary>
    ''' Same build as CreateUBolt, but through GetI, which takes no flip flag, and with the X
    ''' spacing as width extension for every shape.
    ''' </summary>
    Private Function CreateIBolt(ByVal OriginPoint As Point3d, ByRef MyCurves() As Curve3d, Optional ByVal RotationVec As Vector3d = Nothing) As Autodesk.AdvanceSteel.Modelling.PolyBeam
        Dim BoltProps As New BoltValues
        With BoltProps
            .Embedment = EmbedmentFromUBP
            .Radius = Radius
            .Projection = ProjectionFromUBP
            .Width_Extension = m_dXSpace

            .JReturn = 0.0
        End With
        Dim bv3 As Vector3d = Nothing
        Select Case IsNothing(RotationVec)
            Case True
                bv3 = m_vXvector
            Case False
                bv3 = RotationVec
        End Select
        Dim MyPolyLine3D As Autodesk.AdvanceSteel.Geometry.Polyline3d = GetI(OriginPoint, BoltProps, bv3, m_vZvector)
        MyPolyLine3D.GetCurves(MyCurves)
        m_lBoltCurves.AddRange(MyCurves)
        Dim bm As New Autodesk.AdvanceSteel.Modelling.PolyBeam(m_sBarProfile, MyPolyLine3D, m_vYvector)
        bm.Note = m_sThreadNoteGeneral
        bm.NoteUsedForNumbering = 1
        bm.Material = m_sBarMaterial
        bm.StructuralMember = False
        Return bm
    End Function

    ''' <summary>
    ''' J bars take LegExtension as width extension, a zero J return, and the flip flag. For ring J
    ''' bars, that flag also decides in CreatedBoltGroupCurves whether only the outer straights are
    ''' cut.
    ''' </summary>
    Private Function CreateJBolt(ByVal OriginPoint As Point3d, ByRef MyCurves() As Curve3d, Optional ByVal RotationVec As Vector3d = Nothing) As Autodesk.AdvanceSteel.Modelling.PolyBeam
        Dim BoltProps As New BoltValues
        With BoltProps
            .Embedment = EmbedmentFromUBP
            .Radius = Radius
            .Projection = ProjectionFromUBP
            .Width_Extension = m_dLegExtension

            .JReturn = 0.0
        End With
        Dim bv3 As Vector3d = Nothing
        Select Case IsNothing(RotationVec)
            Case True
                bv3 = m_vXvector
            Case False
                bv3 = RotationVec
        End Select
        Dim MyPolyLine3D As Autodesk.AdvanceSteel.Geometry.Polyline3d = GetJ(OriginPoint, BoltProps, bv3, m_vZvector, m_bFlipCircularBoltVector)
        MyPolyLine3D.GetCurves(MyCurves)
        m_lBoltCurves.AddRange(MyCurves)
        Dim bm As New Autodesk.AdvanceSteel.Modelling.PolyBeam(m_sBarProfile, MyPolyLine3D, m_vYvector)
        bm.Note = m_sThreadNoteGeneral
        bm.NoteUsedForNumbering = 1
        bm.Material = m_sBarMaterial
        bm.StructuralMember = False
        Return bm
    End Function

    ''' <summary>
    ''' Differs from CreateJBolt only in building through GetJFlat and taking its J return from
    ''' ProjectionOnFlatJ.
    ''' </summary>
    Private Function CreateJFlatBolt(ByVal OriginPoint As Point3d, ByRef MyCurves() As Curve3d, Optional ByVal RotationVec As Vector3d = Nothing) As Autodesk.AdvanceSteel.Modelling.PolyBeam
        Dim BoltProps As New BoltValues
        With BoltProps
            .Embedment = EmbedmentFromUBP
            .Radius = Radius
            .Projection = ProjectionFromUBP
            .Width_Extension = m_dLegExtension
            .JReturn = m_dProjection3
        End With
        Dim bv3 As Vector3d = Nothing
        Select Case IsNothing(RotationVec)
            Case True
                bv3 = m_vXvector
            Case False
                bv3 = RotationVec
        End Select
        Dim MyPolyLine3D As Autodesk.AdvanceSteel.Geometry.Polyline3d = GetJFlat(OriginPoint, BoltProps, bv3, m_vZvector, m_bFlipCircularBoltVector)
        MyPolyLine3D.GetCurves(MyCurves)
        m_lBoltCurves.AddRange(MyCurves)
        Dim bm As New Autodesk.AdvanceSteel.Modelling.PolyBeam(m_sBarProfile, MyPolyLine3D, m_vYvector)
        bm.Note = m_sThreadNoteGeneral
        bm.NoteUsedForNumbering = 1
        bm.Material = m_sBarMaterial
        bm.StructuralMember = False
        Return bm
    End Function

    ''' <summary>
    ''' The J return is not assigned here, so it keeps the value a new BoltValues starts with.
    ''' GetJRound builds the polyline with the same direction fallback and flip flag as the other J
    ''' bars.
    ''' </summary>
    Private Function CreateJRoundBolt(ByVal OriginPoint As Point3d, ByRef MyCurves() As Curve3d, Optional ByVal RotationVec As Vector3d = Nothing) As Autodesk.AdvanceSteel.Modelling.PolyBeam
        Dim BoltProps As New BoltValues
        With BoltProps
            .Embedment = EmbedmentFromUBP
            .Radius = Radius
            .Projection = ProjectionFromUBP
            .Width_Extension = m_dLegExtension
        End With
        Dim bv3 As Vector3d = Nothing
        Select Case IsNothing(RotationVec)
            Case True
                bv3 = m_vXvector
            Case False
                bv3 = RotationVec
        End Select
        Dim MyPolyLine3D As Autodesk.AdvanceSteel.Geometry.Polyline3d = GetJRound(OriginPoint, BoltProps, bv3, m_vZvector, m_bFlipCircularBoltVector)
        MyPolyLine3D.GetCurves(MyCurves)
        m_lBoltCurves.AddRange(MyCurves)
        Dim bm As New Autodesk.AdvanceSteel.Modelling.PolyBeam(m_sBarProfile, MyPolyLine3D, m_vYvector)
        bm.Note = m_sThreadNoteGeneral
        bm.NoteUsedForNumbering = 1
        bm.Material = m_sBarMaterial
        bm.StructuralMember = False
        Return bm
    End Function
#End Region
#End Region
End Class
