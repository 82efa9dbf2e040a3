' Builds Advance Steel model objects: welds between parts, reinforcement plates with optional
' cut-out contours and drilled holes, stacked nut and washer special parts, and straight beams.
' Each creator constructs its object and sets its properties. It then passes the object to
' FinaliseObjects.FinalizeObjectAsCreatedObjectInformation with a role name and index, which
' records it in the caller's CreatedObjectInformation list. Plates, special parts and beams are
' also collected in a caller-supplied list of parts, so the caller can use them as the objects
' that CreateWeldAt joins. GetPlatePointsWCS supplies the corner polygon that
' CreateRefPlateAtPoint extrudes into a plate.
Imports HDBoltCage.Common
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DotNetRoots
Imports ASTypeApp = Autodesk.AdvanceSteel.ConstructionTypes
Imports ASDotNet = Autodesk.AdvanceSteel.DotNetRoots
Imports Autodesk.AdvanceSteel.CADAccess
Imports ASCADDB = Autodesk.AdvanceSteel.DotNetRoots.CADDatabaseAccess
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Contours
Imports Autodesk.AdvanceSteel.Geometry
Imports ASGeo = Autodesk.AdvanceSteel.Geometry

Module Create

    ''' <summary>
    ''' Places an upper-seam weld of the given type and size at WeldPoint, oriented by the X and Y
    ''' vectors, joining exactly two objects. WeldNo is passed by reference straight to the
    ''' finaliser, so any change it makes reaches the caller.
    ''' </summary>
    Public Sub CreateWeldAt(ByRef CreatedEntityCollection As List(Of ASTypeApp.CreatedObjectInformation), _
                                    ByVal WeldType As Int32, ByVal WeldSize As Double, _
                                    ByVal WeldObjectOne As FilerObject, ByVal WeldObjectTwo As FilerObject, _
                                    ByVal WeldPoint As Point3d, _
                                    ByVal WeldXVector As Vector3d, ByVal WeldYVector As Vector3d, _
                                    ByRef WeldNo As Int32)
        Dim Weld As New WeldPoint(WeldPoint, WeldXVector, WeldYVector)
        Weld.Role = "Weld"
        Weld.SetWeldType(WeldPattern.eSeamPosition.kUpperSeam, WeldType)
        Weld.Thickness = WeldSize
        ' In VB the bound 1 gives a two-element array, indices 0 and 1, one slot per welded
        ' object.
        Dim arrFiler(1) As FilerObject
        arrFiler(0) = WeldObjectOne
        arrFiler(1) = WeldObjectTwo
        FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(Weld, CreatedEntityCollection, "Weld", WeldNo, arrFiler)
    End Sub
    ''' <summary>
    ''' Same as the two-object overload, but the caller supplies the array of objects to join, so
    ''' any number can be welded at one point.
    ''' </summary>
    Public Sub CreateWeldAt(ByRef CreatedEntityCollection As List(Of ASTypeApp.CreatedObjectInformation), _
                                    ByVal WeldType As Int32, ByVal WeldSize As Double, _
                                    ByVal WeldObjects As FilerObject(), _
                                    ByVal WeldPoint As Point3d, _
                                    ByVal WeldXVector As Vector3d, ByVal WeldYVector As Vector3d, _
                                    ByRef WeldNo As Int32)
        Dim Weld As New WeldPoint(WeldPoint, WeldXVector, WeldYVector)
        Weld.Role = "Weld"
        Weld.SetWeldType(WeldPattern.eSeamPosition.kUpperSeam, WeldType)
        Weld.Thickness = WeldSize
        FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(Weld, CreatedEntityCollection, "Weld", WeldNo, WeldObjects)
    End Sub
    ''' <summary>
    ''' Returns the finaliser's result for the plate; when that is False no chamfers, contours or
    ''' holes are added. The plate is added to CreatedToWeldParts before finalisation, so it is in
    ''' that list even if finalisation fails.
    ''' </summary>
    Public Function CreateRefPlateAtPoint(ByRef arrCOI As List(Of Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation), _
                             ByVal Length As Double, ByVal Width As Double, ByVal Thickness As Double, _
                             ByVal InsPoint As Point3d, ByVal XDir As Vector3d, ByVal YDir As Vector3d, _
                             ByVal XPolygonOffset As Double, ByVal YPolygonOffset As Double, _
                             ByVal HoleDrillingData As Common.HoleData, _
                             ByRef CreatedToWeldParts As List(Of FilerObject), _
                             ByRef RoleIndex As Int32, Optional ByVal PlateShape As Enums.eCageShape = Enums.eCageShape.CageRectangular) As Boolean

        CreateRefPlateAtPoint = False

        Dim iCount As Int32 = 0

        ' Corner points are centred on InsPoint in the XDir/YDir plane; for the circular shape
        ' they form a Length-by-Length square.
        Dim arrPoints As Point3d() = GetPlatePointsWCS(InsPoint, Length, Width, XDir, YDir, PlateShape)
        Dim iPoints As Int32 = 0

        Dim shpPlate As New Plate(New Plane(InsPoint, XDir, YDir), arrPoints, Thickness)

        If Not IsNothing(shpPlate) Then
            ' Portioning is fixed at 1 here, whereas CreateRefPlateBetweenPoints takes it from its
            ' ZPositioning argument.
            shpPlate.Portioning = 1
            CreatedToWeldParts.Add(shpPlate)
            CreateRefPlateAtPoint = FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(shpPlate, arrCOI, "ReinforPlate", RoleIndex)
            If CreateRefPlateAtPoint = True Then
                Select Case PlateShape
                    Case Enums.eCageShape.CageCircular
                        'For Circular Plate, Chamfer Corners (4 corners)
                        For iPoints = 0 To arrPoints.Count - 1
                            ' Each corner of the square gets a chamfer on contour 0 at vertex
                            ' iPoints, sized at half the side length; a 200 plate gets 100
                            ' chamfers. The vertex number is also used as the feature's role
                            ' index, 0 to 3.
                            Dim chamfer As New PlateFeatVertFillet(CShort(0), CShort(iPoints), Length / 2)
                            chamfer.FilletType = FilerObject.eFilletTypes.kChamfer
                            If Not IsNothing(chamfer) Then
                                FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(chamfer, arrCOI, "Feature", iPoints)
                                shpPlate.AddFeature(chamfer)
                            End If
                        Next
                End Select

                ' An inner contour is cut only for a positive XPolygonOffset; the triangular case
                ' matches but adds nothing.
                If XPolygonOffset > 0 Then
                    Select Case PlateShape
                        Case Enums.eCageShape.CageTriangular
                        Case Enums.eCageShape.CageCircular
                            'Add Contour 
                            Dim matContourPos As New ASGeo.Matrix2d
                            ' The contour's 2D coordinate system has its origin at (-Length/2,
                            ' -Width/2) in the plate's own coordinates, with unit X and Y axes.
                            matContourPos = matContourPos.SetCoordSystem(New ASGeo.Point2d(-Length / 2, -Width / 2), _
                                                               New ASGeo.Vector2d(1, 0), _
                                                               New ASGeo.Vector2d(0, 1))
                            ' The contour takes a single size of (Length - XPolygonOffset)/2;
                            ' Length 300 with offset 100 gives 100. YPolygonOffset and Width are
                            ' not used for this size.
                            Dim shpPlateContour As New PlateFeatContour(matContourPos, ((Length - XPolygonOffset) / 2))
                            shpPlateContour.ReprMode = 1
                            ' After the chamfer loop finishes, a VB For variable holds one past
                            ' its last value, 4 for the four corners, so this feature's index is
                            ' 5.
                            FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(shpPlateContour, arrCOI, "Feature", iPoints + 1)
                            shpPlate.AddFeature(shpPlateContour)

                        Case Enums.eCageShape.CageRectangular
                            Dim matContourPos As New ASGeo.Matrix2d
                            matContourPos = matContourPos.SetCoordSystem(New ASGeo.Point2d(-Length / 2, -Width / 2), _
                                                               New ASGeo.Vector2d(1, 0), _
                                                               New ASGeo.Vector2d(0, 1))
                            ' The rectangular contour is (Length - XPolygonOffset) by (Width -
                            ' YPolygonOffset); a 300 by 200 plate with offsets 100 and 50 gives
                            ' 200 by 150. No chamfer loop ran for this shape, so iPoints is 0 and
                            ' the feature index is 1.
                            Dim shpPlateContour As New PlateFeatContour(matContourPos, (Length - XPolygonOffset), (Width - YPolygonOffset))
                            shpPlateContour.ReprMode = 1
                            FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(shpPlateContour, arrCOI, "Feature", iPoints + 1)
                            shpPlate.AddFeature(shpPlateContour)

                    End Select
                End If

                ' One hole feature is made per drill point: the plate's definition-plane
                ' coordinate system is copied with its origin moved to that point. iCount numbers
                ' the holes 0, 1, 2 and so on, and an empty DrillPoints list adds no holes.
                For Each P1 As Point3d In HoleDrillingData.DrillPoints
                    Dim mAt3 As Matrix3d = New Matrix3d(Geometry.SetMatrixOrigin(shpPlate.GetDefinitionPlaneCS(), P1))

                    Dim holePlate As New ConnectionHolePlate(shpPlate, mAt3)
                    holePlate.Arranger = HoleDrillingData.HoleArranger
                    holePlate.SetHoleType(HoleDrillingData.HoleType)
                    Dim shpHole As New Hole(HoleDrillingData.Diameter)
                    holePlate.Hole = shpHole

                    holePlate.ReprMode = 1
                    FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(holePlate, arrCOI, "Hole", iCount)
                    shpPlate.AddFeature(holePlate)
                    iCount = iCount + 1
                Next
                ' Representation mode is set only after all features are attached, and only when
                ' the plate was finalised.
                shpPlate.ReprMode = 1
            End If
        End If
    End Function
    ''' <summary>
    ''' Builds a rectangular plate whose long axis runs between the first and last drill points,
    ''' then drills a hole at every drill point. First and Last throw on an empty DrillPoints list,
    ''' and a single point gives a zero-length axis.
    ''' </summary>
    Public Function CreateRefPlateBetweenPoints(ByRef arrCOI As List(Of Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation), _
                             ByVal Thickness As Double, ByVal RefDir As Vector3d, _
                             ByVal XPolygonOffset As Double, ByVal YPolygonOffset As Double, ByVal ZPositioning As Int32, _
                             ByVal HoleDrillingData As Common.HoleData, _
                             ByRef CreatedToWeldParts As List(Of FilerObject), _
                             ByRef RoleIndex As Int32) As Boolean

        CreateRefPlateBetweenPoints = False

        Dim iCount As Int32 = 0
        Dim pnt0 As Point3d = HoleDrillingData.DrillPoints.First
        Dim pnt1 As Point3d = HoleDrillingData.DrillPoints.Last
        ' The plate overhangs each end point by XPolygonOffset; points 400 apart with an offset of
        ' 50 give a length of 500.
        Dim length As Double = pnt0.DistanceTo(pnt1) + XPolygonOffset + XPolygonOffset
        ' YPolygonOffset acts as half the width, so 60 gives a plate 120 wide.
        Dim Width As Double = YPolygonOffset * 2
        Dim XDir As Vector3d = Geometry.GetVectorBetweenPoints(pnt1, pnt0)
        ' YDir is perpendicular to both the point-to-point axis and RefDir; a RefDir parallel to
        ' that axis makes the cross product a zero vector.
        Dim YDir As Vector3d = XDir.CrossProduct(RefDir)
        Dim InsPoint As Point3d = Geometry.GetMidPointBetween(pnt0, pnt1)

        ' This constructor takes a centre point and a length and width, so the plate is centred on
        ' the midpoint of the two drill points.
        Dim shpPlate As New Plate(New Plane(InsPoint, XDir, YDir), InsPoint, length, Width)

        If Not IsNothing(shpPlate) Then
            shpPlate.Thickness = Thickness
            shpPlate.Portioning = ZPositioning
            CreatedToWeldParts.Add(shpPlate)
            CreateRefPlateBetweenPoints = FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(shpPlate, arrCOI, "ReinforPlate", RoleIndex)
            If CreateRefPlateBetweenPoints = True Then

                For Each P1 As Point3d In HoleDrillingData.DrillPoints
                    Dim mAt3 As Matrix3d = New Matrix3d(Geometry.SetMatrixOrigin(shpPlate.GetDefinitionPlaneCS(), P1))

                    Dim holePlate As New ConnectionHolePlate(shpPlate, mAt3)
                    holePlate.Arranger = HoleDrillingData.HoleArranger
                    holePlate.SetHoleType(HoleDrillingData.HoleType)
                    Dim shpHole As New Hole(HoleDrillingData.Diameter)
                    holePlate.Hole = shpHole

                    ' iCount is never advanced in this loop, so each hole is finalised with index
                    ' 0.
                    FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(holePlate, arrCOI, "Hole", iCount)
                    shpPlate.AddFeature(holePlate)
                Next

            End If
        End If
    End Function

    ''' <summary>
    ''' Stacks nuts and washers along the bolt axis at each point in CreatePoints. The PlateFixings
    ''' row whose Key equals PlateFixture lists the component keys in stacking order. Keys of 500
    ''' and above are looked up in NutData, lower keys in WasherData. Each component is placed at
    ''' LoadedLength, the sum of the Offset values of the components before it. With a washer of
    ''' offset 5 followed by a nut of offset 20, they sit at 0 and 5, and a third component would
    ''' sit at 25.
    ''' </summary>
    Public Sub CreateNutsWasher(ByVal BoltProfile As String, ByVal PlateFixture As Int32, ByVal Direction As Int32, ByVal CreatePoints As List(Of Point3d), ByVal HDInsertMatrix As Matrix3d, _
                         ByVal PlateFixings As DataTable, ByVal NutData As DataTable, ByVal WasherData As DataTable, _
                         ByRef arrCOI As List(Of Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation), _
                         ByRef CreateIndex As Int32, ByRef SpecWeldedParts As List(Of FilerObject))

        Dim FixtureKeys As List(Of Integer)
        Dim myRows = From myRow In PlateFixings.AsEnumerable() _
                 Where myRow.Field(Of Int32)("Key") = PlateFixture Select myRow
        ' SubKeys is a comma-separated list of integers; First throws when no fixture row matches,
        ' and Integer.Parse throws on a non-numeric entry.
        FixtureKeys = myRows.First()("SubKeys").ToString.Split(","c).Select(Function(s) Integer.Parse(s)).ToList

        Dim LoadedLength As Double = 0

        For Each FixtureKey As Int32 In FixtureKeys
            Dim ProfileName As String = ""
            Dim OffsetLength As Double = 0

            If FixtureKey >= 500 Then
                Dim myNuts = From myRowN In NutData.AsEnumerable() _
                     Where myRowN.Field(Of Int32)("Key") = FixtureKey Select myRowN
                Dim foundRow1 As DataRow = myNuts.First()
                ' The profile name is derived from the row's SymbolsBlockName together with the
                ' bolt profile.
                ProfileName = Strings.GetDiameterFromToken(foundRow1("SymbolsBlockName").ToString, BoltProfile)
                OffsetLength = Convert.ToDouble(foundRow1("Offset"))
            Else
                Dim myWashers = From myRowN In WasherData.AsEnumerable() _
                     Where myRowN.Field(Of Int32)("Key") = FixtureKey Select myRowN
                Dim foundRow1 As DataRow = myWashers.First()
                ProfileName = Strings.GetDiameterFromToken(foundRow1("SymbolsBlockName").ToString, BoltProfile)
                OffsetLength = Convert.ToDouble(foundRow1("Offset"))

            End If

            For Each entry As Point3d In CreatePoints
                ' A copy of the insert matrix is reoriented for each point, so HDInsertMatrix
                ' itself is never changed.
                Dim DrillMatrix As Matrix3d = New Matrix3d(HDInsertMatrix)
                Dim vecDir As Vector3d
                ' A positive Direction stacks along the reversed Z axis of the insert matrix; zero
                ' or negative stacks along Z as given.
                If Direction > 0 Then
                    vecDir = GetVectorInverse(Geometry.GetMatrixComponent(HDInsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False)
                Else
                    vecDir = GetMatrixComponent(HDInsertMatrix, norvalin_eMatrixVectors.norvalin_ZVector)
                End If
                ' The origin is the point moved LoadedLength along the stacking direction. X and Y
                ' come from the insert matrix and Z is the stacking direction.
                DrillMatrix.SetCoordSystem(GetPointInDirection(entry, vecDir, LoadedLength), _
                                                    GetMatrixComponent(HDInsertMatrix, norvalin_eMatrixVectors.norvalin_XVector), GetMatrixComponent(HDInsertMatrix, norvalin_eMatrixVectors.norvalin_YVector), vecDir)

                Dim SPPart As SpecialPart = SpecialParts.CreateSpecialPart(ProfileName, DrillMatrix)
                SpecWeldedParts.Add(SPPart)

                ' Washers are also recorded under the role "Nut"; CreateIndex grows once per
                ' component, so one component at every point shares the same index.
                FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(SPPart, arrCOI, "Nut", CreateIndex)
            Next
            LoadedLength = LoadedLength + OffsetLength
            CreateIndex = CreateIndex + 1
        Next
    End Sub

    ''' <summary>
    ''' Creates a straight beam of the given profile from StartPoint to EndPoint, using Direction
    ''' for its orientation. Unlike the plates, the beam joins SpecWeldedParts only when
    ''' finalisation succeeds.
    ''' </summary>
    Public Sub CreateBeam2Points(ByVal BeamProfile As String, ByVal Direction As Vector3d, ByVal StartPoint As Point3d, ByVal EndPoint As Point3d, _
                                 ByRef arrCOI As List(Of Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation), ByVal CreateRole As String, _
                                        ByRef CreateIndex As Int32, ByRef SpecWeldedParts As List(Of FilerObject))

        Dim sbBeam As New StraightBeam(BeamProfile, StartPoint, EndPoint, Direction)
        If Not IsNothing(sbBeam) Then
            sbBeam.Role = CreateRole
            If FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(sbBeam, arrCOI, CreateRole, CreateIndex) = True Then
                SpecWeldedParts.Add(sbBeam)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the plate outline corners in world coordinates around Origin, using the X and Y
    ''' vectors as the plate axes. A shape value not handled below returns Nothing.
    ''' </summary>
    Public Function GetPlatePointsWCS(ByVal Origin As Point3d, ByVal Length As Double, ByVal width As Double, ByVal XVector As Vector3d, ByVal YVector As Vector3d, ByVal PlateShape As Enums.eCageShape) As Point3d()
        Dim arrPlanePoints As Point3d() = Nothing
        Select Case PlateShape
            Case Enums.eCageShape.CageRectangular
                ReDim arrPlanePoints(3)
                ' The rectangle starts at the (+Length/2, +Width/2) corner and goes round through
                ' -X, -Y and +X. Origin (0,0) with 200 by 100 gives (100,50), (-100,50),
                ' (-100,-50) and (100,-50).
                arrPlanePoints(0) = GetPointInDirection(GetPointInDirection(Origin, XVector, Length / 2), YVector, width / 2)
                arrPlanePoints(1) = GetPointInDirection(arrPlanePoints(0), XVector, -Length)
                arrPlanePoints(2) = GetPointInDirection(arrPlanePoints(1), YVector, -width)
                arrPlanePoints(3) = GetPointInDirection(arrPlanePoints(2), XVector, Length)
            Case Enums.eCageShape.CageTriangular
                ReDim arrPlanePoints(2)
                ' The triangle's base runs along the -Width/2 side from +Length/2 to -Length/2,
                ' and its apex is centred at +Width/2.
                arrPlanePoints(0) = GetPointInDirection(GetPointInDirection(Origin, XVector, Length / 2), YVector, -width / 2)
                arrPlanePoints(1) = GetPointInDirection(arrPlanePoints(0), XVector, -Length)
                arrPlanePoints(2) = GetPointInDirection(GetPointInDirection(arrPlanePoints(1), YVector, width), XVector, Length / 2)
            Case Enums.eCageShape.CageCircular
                ReDim arrPlanePoints(3)
                ' The circular shape uses Length for both sides and ignores width, giving a square
                ' that CreateRefPlateAtPoint then chamfers.
                arrPlanePoints(0) = GetPointInDirection(GetPointInDirection(Origin, XVector, Length / 2), YVector, Length / 2)
                arrPlanePoints(1) = GetPointInDirection(arrPlanePoints(0), XVector, -Length)
                arrPlanePoints(2) = GetPointInDirection(arrPlanePoints(1), YVector, -Length)
                arrPlanePoints(3) = GetPointInDirection(arrPlanePoints(2), XVector, Length)

        End Select
        Return arrPlanePoints

    End Function
End Module
