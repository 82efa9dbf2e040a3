Imports Autodesk.AdvanceSteel.CADLink

''' <summary>
''' The shared modules as the rules call them. The cage's origin is the base plate's underside
''' (z = -25), its top at z = 0, as GetLowestZPoint gives it for the example's column and plate.
''' </summary>
Public Class SharedModulesTests
    ''' <summary>
    ''' Every cage and fixture test uses this bar. The diameter expectations below, 36 from
    ''' (%D+4)*1.5 and the M20 block names, hold for its diameter of 20.
    ''' </summary>
    Private Const Bar As String = "NZS_Round#@§@#RMS20"

    ''' <summary>Sets up and builds a cage in the order the rules do (HDBoltCageIJ.vb:427-462).</summary>
    Private Shared Function Cage(Type As eHDCreateType, Shape As eCageShape, NX As Integer, NY As Integer, DX As Double, DY As Double,
                                 Optional Arranger As eCageBoltArranger = eCageBoltArranger.None, Optional IgnoreInner As Boolean = False,
                                 Optional RotationDeg As Double = 0, Optional XOffset As Double = 0) As HDCreator
        Dim column As New StraightBeam("HEA#@§@#HEA200", New Point3d(0, 0, 0), New Point3d(0, 0, 3000), Vector3d.kYAxis)
        ' The cage origin is the plate's underside at z = -25, and with Proj_USBP the projection
        ' is measured from there.
        Dim c As New HDCreator(Type, eHDProjectionType.Proj_USBP, New Point3d(0, 0, -25))
        ' The insert vectors come from the column's start coordinate system, so the grid's X and Y
        ' follow the column axes.
        c.SetInsertVectors(column.PhysCSStart)
        c.BasePlateThickness = 25
        c.Rotation_Rad = Geometry.DegreesToRadians(RotationDeg)
        c.SetOffset(XOffset, 0)
        c.LegExtension = 150
        c.Radius = 40
        ' DX and DY are the pitches between bolts. For the circular shape, DX acts as the radius
        ' and NX as the bolt count, as the circular test shows.
        c.SetSpacing(DX, DY, NX, NY)
        c.ProjectionFromUBP = 60
        ' Bar tops end at -25 + 60 = 35, and every bar's lowest point at -25 - 330 = -355, which
        ' the tests below assert.
        c.EmbedmentFromUBP = 330
        c.BarProfile = Bar
        c.IgnoreInnerBolts = IgnoreInner
        c.SetCageShape = Shape
        c.CageBoltArranger = Arranger
        ' Create fills p_CreatedBolts; the list passed in starts empty.
        Assert.True(c.Create(New List(Of PolyBeam)))
        Return c
    End Function

    Private Shared Function Near(A As Point3d, X As Double, Y As Double, Z As Double) As Boolean
        ' Points within 0.001 of each other count as equal.
        Return A.DistanceTo(New Point3d(X, Y, Z)) < 0.001
    End Function

    Private Shared Function Ends(C As Curve3d) As Point3d()
        Dim s As New Point3d, e As New Point3d
        ' The ByRef arguments receive the ends. The Boolean results are ignored, so a curve
        ' without an end would leave a default point.
        C.HasStartPoint(s)
        C.HasEndPoint(e)
        Return {s, e}
    End Function

    ''' <summary>Each bar's leg crosses the plate's top at z=0 and its underside at z=-25 where the bar stands.</summary>
    Private Shared Sub AssertLegsCrossThePlate(Group As BoltGroup, Legs As Integer)
        Assert.Equal(Legs, Group.GetUpperPoints().Count)
        Assert.Equal(Legs, Group.GetLowerPoints().Count)
        For i = 0 To Legs - 1
            Dim up = Group.GetUpperPoints()(i), dn = Group.GetLowerPoints()(i)
            ' Each upper point is its lower point raised to the top, z = 0, and each lower point
            ' lies at the underside, -25.
            Assert.True(Near(up, dn.X, dn.Y, 0) AndAlso Near(dn, up.X, up.Y, -25))
        Next
    End Sub

    <Theory>
    <InlineData(eHDCreateType.I_Type, False, 9)>
    <InlineData(eHDCreateType.J_Type, True, 8)>
    Public Sub RectangularBarsStandOnTheGridAndSkipInnerOnesWhenAsked(Type As eHDCreateType, IgnoreInner As Boolean, Count As Integer)
        Dim c = Cage(Type, eCageShape.CageRectangular, 3, 3, 100, 200, IgnoreInner:=IgnoreInner)
        Assert.Equal(Count, c.p_CreatedBolts.Count)
        ' The 3 x 3 grid at pitches 100 and 200 is centred on the column. IgnoreInner drops only
        ' the centre bolt, leaving 8.
        Dim expected = From x In {-100, 0, 100} From y In {-200, 0, 200} Where Not (IgnoreInner AndAlso x = 0 AndAlso y = 0) Select x, y
        For Each p In expected
            ' Single fails on a missing or doubled bolt, so each grid position must be used
            ' exactly once.
            Dim g = c.p_CreatedBolts.Single(Function(b) Near(b.WeldPoint, p.x, p.y, -25))
            AssertLegsCrossThePlate(g, 1)
            ' The bar's first curve starts above its bolt, at the top height 35.
            Assert.True(Near(Ends(g.Curves.First())(0), p.x, p.y, 35))
            Assert.Equal(-355, Math.Round(g.Curves.SelectMany(AddressOf Ends).Min(Function(q) q.Z), 3))
        Next
    End Sub

    <Fact>
    Public Sub UCageMakesOneBarPerPairOfBoltsWithTwoLegsThroughThePlate()
        Dim c = Cage(eHDCreateType.U_Type, eCageShape.CageRectangular, 2, 4, 300, 100)
        ' NX 2 pairs the bolts across X, so 2 x 4 bolts make 4 U bars, one per Y row.
        Assert.Equal(4, c.p_CreatedBolts.Count)
        For i = 0 To 3
            Dim g = c.p_CreatedBolts(i)
            ' Rows are DY 100 apart and centred on the axis, at y = -150, -50, 50 and 150 in
            ' creation order. The weld sits midway between the legs, at x = 0.
            Assert.True(Near(g.WeldPoint, 0, -150 + 100 * i, -25))
            AssertLegsCrossThePlate(g, 2)
            ' The legs stand at ±DX/2 = ±150.
            Assert.Equal({-150.0, 150.0}, g.GetUpperPoints().Select(Function(p) Math.Round(p.X, 3)).OrderBy(Function(x) x))
            Assert.Equal(-355, Math.Round(g.Curves.SelectMany(AddressOf Ends).Min(Function(p) p.Z), 3))
        Next
    End Sub

    <Fact>
    Public Sub CircularCageSetsBoltsRoundTheCentreAtTheRadius()
        Dim c = Cage(eHDCreateType.I_Type, eCageShape.CageCircular, 6, 0, 200, 0)
        Assert.Equal(6, c.p_CreatedBolts.Count)
        For i = 0 To 5
            ' Bolts step 360/6 = 60° from the +X axis, at the radius DX = 200; NY and DY are 0
            ' here.
            Dim a = i * Math.PI / 3
            Assert.True(Near(c.p_CreatedBolts(i).WeldPoint, 200 * Math.Cos(a), 200 * Math.Sin(a), -25))
            AssertLegsCrossThePlate(c.p_CreatedBolts(i), 1)
        Next
    End Sub

    <Fact>
    Public Sub TriangularCagePutsTheApexOnYAndTheBaseBoltsEitherSide()
        Dim c = Cage(eHDCreateType.I_Type, eCageShape.CageTriangular, 2, 2, 400, 300)
        ' The apex is at y = +DY/2 = 150 and the base bolts at x = ±DX/2 = ±200, y = -150. The
        ' order is apex, +X, then -X.
        Assert.Equal(3, c.p_CreatedBolts.Count)
        Assert.True(Near(c.p_CreatedBolts(0).WeldPoint, 0, 150, -25))
        Assert.True(Near(c.p_CreatedBolts(1).WeldPoint, 200, -150, -25))
        Assert.True(Near(c.p_CreatedBolts(2).WeldPoint, -200, -150, -25))
        AssertLegsCrossThePlate(c.p_CreatedBolts(2), 1)
    End Sub

    ''' <summary>The hook (the J bar's last straight) runs away from the cage centre along AX/AY.</summary>
    <Theory>
    <InlineData(eCageBoltArranger.Out_Horizontal, 0, 1)>
    <InlineData(eCageBoltArranger.Out_Vertical, 1, 0)>
    <InlineData(eCageBoltArranger.Corners, 1, 1)>
    Public Sub ArrangerTurnsEachJHookOutwards(Arranger As eCageBoltArranger, AX As Double, AY As Double)
        Dim c = Cage(eHDCreateType.J_Type, eCageShape.CageRectangular, 2, 2, 300, 200, Arranger)
        For Each g In c.p_CreatedBolts
            ' The hook runs from its start at the bar's bottom to the bar's final end.
            Dim hook = Ends(g.Curves.Last())
            Dim dir As Vector3d = hook(1).Subtract(hook(0)).Normalize()
            ' The weld point's signs give the outward quadrant, and AX and AY pick which
            ' components count, so Corners gives a diagonal.
            Dim want As Vector3d = New Vector3d(AX * Math.Sign(g.WeldPoint.X), AY * Math.Sign(g.WeldPoint.Y), 0).Normalize()
            ' dir + want * -1 is dir - want, so a near-zero length means the hook runs in the
            ' wanted direction.
            Assert.True((dir + want * -1).Length < 0.001, $"hook at {g.WeldPoint.X},{g.WeldPoint.Y} runs {dir.X},{dir.Y},{dir.Z}")
            Assert.Equal(-355, Math.Round(hook(0).Z, 3))
        Next
    End Sub

    <Fact>
    Public Sub PointsAtOffsetCutEveryBarOfATurnedAndShiftedCageAtThatLevel()
        ' Turning by 90° makes the 300 x 200 grid x = ±100, y = ±150. The X offset of 50 then
        ' appears in Y, so the grid spans y = -100 to 200.
        Dim c = Cage(eHDCreateType.J_Type, eCageShape.CageRectangular, 2, 2, 300, 200, eCageBoltArranger.Left, RotationDeg:=90, XOffset:=50)
        Dim centre As Point3d = Nothing
        ' The offset -100 is taken from the underside -25, giving -125. The centre comes back
        ' through the ByRef argument.
        Dim pts = c.GetPointsAtOffset(-100, centre)
        Assert.True(Near(centre, 0, 50, -125))
        Assert.Equal(4, pts.Count)
        For Each p In {(100, -100), (-100, -100), (100, 200), (-100, 200)}
            Assert.Single(pts, Function(q) Near(q, p.Item1, p.Item2, -125))
        Next
    End Sub

    <Theory>
    <InlineData("1X100,2*50", "100,50,50")>
    <InlineData("2@75,3x10", "75,75,10,10,10")>
    <InlineData("100,abc,2@zz,1@2@3", "100")>
    <InlineData(Nothing, "")>
    Public Sub SpacingsExpandMasksAndDropEmptyOrBadEntries(Text As String, Expected As String)
        ' A count written with X, x, * or @ repeats the value. Entries that do not parse,
        ' including the chained 1@2@3, are dropped, and Nothing gives an empty list.
        Assert.Equal(Expected, String.Join(",", Strings.GetSpacings(Text)))
    End Sub

    <Theory>
    <InlineData("250", 250)>
    <InlineData("(%D+4)*1.5", 36)>
    Public Sub TokenValuesAreNumbersOrDiameterFormulas(Text As String, Expected As Double)
        ' %D takes the bar's diameter 20: (20 + 4) × 1.5 = 36.
        Assert.Equal(Expected, Strings.EvaluateTokenValues(Text, Bar))
    End Sub

    ''' <summary>A fractional H1 goes into formulas and block names in the same form in any locale.</summary>
    <Fact>
    Public Sub DiameterFormulasReadAFractionalDiameterInACommaLocale()
        Dim culture = Globalization.CultureInfo.CurrentCulture
        ' de-DE uses a comma as the decimal separator, so a culture-bound parse of 33.7 would go
        ' wrong.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' 33.7 × 2 = 67.4, compared to 6 decimal places.
            Assert.Equal(67.4, Strings.GetDiameterFromFormula("%D*2", "AS-NZS CHS - CF C250#@§@#CHS 33.7x4.0"), 6)
            Assert.Equal("NUT_M33.7", Strings.GetDiameterFromToken("NUT_M%D", "AS-NZS CHS - CF C250#@§@#CHS 33.7x4.0"))
        Finally
            ' The culture is restored in Finally, so later tests run in the original culture even
            ' when an assertion throws.
            Globalization.CultureInfo.CurrentCulture = culture
        End Try
    End Sub

    <Theory>
    <InlineData(0, 0)>
    <InlineData(1, 20)>
    Public Sub NutsWasherHeightAddsTheFixtureStack(Fixture As Integer, Expected As Double)
        ' Fixture 0 adds nothing, while fixture 1 adds a 20 stack read from the plate-fixture, nut
        ' and washer tables.
        Assert.Equal(Expected, GetNutsWasherHeight(Fixture, GetDatabaseData("RULE_HDBoltCage_PlateFixture"), GetDatabaseData("RULE_HDBoltCage_Nut"), GetDatabaseData("RULE_HDBoltCage_Washer")))
    End Sub

    <Theory>
    <InlineData(eHDProjectionType.Proj_TON, 90)>
    <InlineData(eHDProjectionType.Proj_USBP, 50)>
    <InlineData(eHDProjectionType.Proj_TOBP, 90)>
    <InlineData(eHDProjectionType.Proj_TOC, 20)>
    <InlineData(eHDProjectionType.Proj_FO_Welded, 0)>
    <InlineData(eHDProjectionType.eNoBasePlateLowerNutFixing, 0)>
    Public Sub ProjectionFromUnderside(Type As eHDProjectionType, Expected As Double)
        ' The expected values combine the three inputs. TON and TOBP give 90 = 50 + 40, USBP gives
        ' 50, TOC gives 20 = 50 - 30, and the welded and no-base-plate cases give 0.
        Assert.Equal(Expected, GetProjectionFromUBP(Type, 50, 40, 30))
    End Sub

    <Fact>
    Public Sub RayThroughThePlateHitsTopAndUndersideInOrder()
        Dim host = New Host("HDBoltCageIJ")
        Dim ray As New IntersectionRay(host.BasePlate, Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.kNormal, 500, 500)
        Dim count As Integer
        ' A vertical ray through the plate centre meets its two faces.
        Assert.True(ray.IntersectWith(New Point3d(0, 0, 0), New Vector3d(0, 0, 1), count))
        Assert.Equal(2, count)
        ' Hits are kept lowest first: the first and lowest is the underside at -25, and the last
        ' is the top at 0.
        Assert.True(Near(ray.GetLowestZPoint, 0, 0, -25) AndAlso Near(ray.GetFirst, 0, 0, -25) AndAlso Near(ray.GetLast, 0, 0, 0))
        ' A second ray keeps only its own hits, and one that misses has no last hit.
        Assert.True(ray.IntersectWith(New Point3d(100, 100, 0), New Vector3d(0, 0, 1), count))
        Assert.Equal(2, count)
        ' The second ray's hits replace the first ray's, so they lie at x = y = 100.
        Assert.True(Near(ray.GetLowestZPoint, 100, 100, -25) AndAlso Near(ray.GetFirst, 100, 100, -25))
        ' A ray outside the 400 x 400 plate returns False, resets the count to 0 and leaves no
        ' last hit.
        Assert.False(ray.IntersectWith(New Point3d(1000, 0, 0), New Vector3d(0, 0, 1), count))
        Assert.Equal(0, count)
        Assert.Null(ray.GetLast)
    End Sub

    ''' <summary>Outer straights lie within 1 of the farthest from the bolt in plan; inner ones are the rest.</summary>
    <Theory>
    <InlineData(1, "100")>
    <InlineData(2, "50")>
    Public Sub StraightsSplitIntoOuterAndInner(Which As Integer, Expected As String)
        ' Both segments cross y = 0, one 100 and the other 50 from the origin in plan. The first
        ' also drops 50 in z, which the plan distance disregards.
        Dim curves As New List(Of Curve3d) From {New LineSeg3d(New Point3d(100, -10, 0), New Point3d(100, 10, -50)), New LineSeg3d(New Point3d(50, -10, 0), New Point3d(50, 10, 0))}
        Dim found = Geometry.GetStraightsFromList(curves, New Point3d(0, 0, 0), CType(Which, Geometry.WhichStraights))
        ' Type 1 returns the outer straight at x = 100, and type 2 the inner one at x = 50.
        Assert.Equal(Expected, String.Join(",", found.Select(Function(c) Ends(c)(0).X)))
    End Sub

    ''' <summary>A U as wide as two radii has one half turn between its legs: line, arc, line.</summary>
    <Fact>
    Public Sub UBarTwoRadiiWideTurnsOnceBetweenItsLegs()
        ' Projection 50 from the base point at -25 puts the leg tops at z = 25. A width extension
        ' of 100 equals two radii of 50, so no straight lies between the legs' turn.
        Dim bolt As New PolylineFunc.BoltValues With {.Projection = 50, .Embedment = 300, .Radius = 50, .Width_Extension = 100}
        Dim curves As Curve3d() = Nothing
        PolylineFunc.GetU(New Point3d(0, 0, -25), bolt, Vector3d.kXAxis, Vector3d.kZAxis, False).GetCurves(curves)
        Assert.Equal("AdLine AdArc AdLine", String.Join(" ", curves.Select(Function(c) c.GetType().ToString())))
        ' The U ends on its second leg's top, at x = -50 and z = -25 + 50 = 25.
        Assert.True(Near(Ends(curves.Last())(1), -50, 0, 25))
    End Sub

    <Fact>
    Public Sub StraightTieBarsRunTangentOutsideTheBoltsAtTheirLevel()
        Dim coi As New List(Of CreatedObjectInformation), n As Integer = 0
        Dim pts As New List(Of Point3d) From {New Point3d(-100, -100, -125), New Point3d(-100, 100, -125), New Point3d(100, 100, -125), New Point3d(100, -100, -125)}
        ' The four points form a 200 x 200 square at -125, and one straight tie is made for each
        ' side.
        Dim bars = CreateTieBars("NZS_Round#@§@#RMS10", pts, 15, -15, True, True, 10, coi, n)
        Assert.Equal(4, bars.Count)
        ' Each tie gets its own transfer id, numbered on from n.
        Assert.Equal(4, coi.Select(Function(i) i.JointTransferId).Distinct().Count())
        For Each b As StraightBeam In bars
            Dim s = b.GetPointAtStart(), e = b.GetPointAtEnd()
            ' The ties stay at the level of the points they surround.
            Assert.True(s.Z = -125 AndAlso e.Z = -125)
            ' On the offset line 115 out, each leg shortened by the bend radius 15 and extended by 10 at both ends.
            Assert.True((Math.Abs(s.X) = 115 AndAlso e.X = s.X AndAlso Math.Abs(s.Y) = 110 AndAlso e.Y = -s.Y) OrElse
                        (Math.Abs(s.Y) = 115 AndAlso e.Y = s.Y AndAlso Math.Abs(s.X) = 110 AndAlso e.X = -s.X), $"{s.X},{s.Y} to {e.X},{e.Y}")
        Next
    End Sub

    ''' <summary>The ring's two vertices both lie on the arc of radius d + o that their VertexInfos describe.</summary>
    <Fact>
    Public Sub RingTieBarLiesOnTheOffsetCircleRoundTheCentre()
        Dim coi As New List(Of CreatedObjectInformation), n As Integer = 0
        Dim centre As New Point3d(0, 0, -125)
        ' Both points lie about 150 from the centre, since 75² + 129.9² ≈ 150².
        Dim pts As New List(Of Point3d) From {New Point3d(150, 0, -125), New Point3d(-75, 129.9, -125)}
        ' An offset of 18 on radius 150 gives a ring radius of 168.
        Dim ring = CType(CreateTieBars("NZS_Round#@§@#RMS12", pts, 18, 18, True, False, 0, coi, n, True, centre).Single(), PolyBeam)
        Dim curves As Curve3d() = Nothing
        ring.Polyline.GetCurves(curves)
        Assert.Equal(2, curves.Length)
        ' The ring is two half-circle arcs, from (168, 0) to (-168, 0) and back, starting in the
        ' first point's direction.
        Assert.True(Near(Ends(curves(0))(0), 168, 0, -125) AndAlso Near(Ends(curves(0))(1), -168, 0, -125) AndAlso Near(Ends(curves(1))(1), 168, 0, -125))
        Assert.All(curves, Sub(c) Assert.Equal(Curve3d.EntityType.AdArc, c.GetType()))
    End Sub

    Private Shared Function Holes(Points As Point3d()) As HoleData
        ' Round holes of diameter 26, with a 1 x 1 arranger so each drill point gets one hole.
        Return New HoleData With {.Diameter = 26, .HoleType = Autodesk.AdvanceSteel.Contours.Hole.eHoleType.kRound, .DrillPoints = Points.ToList(),
                                  .HoleArranger = New Autodesk.AdvanceSteel.Arrangement.RectangularArranger(New Matrix2d(), 0.0, 0.0, 1, 1)}
    End Function

    ''' <summary>A plate's holes sit at the drill points, with the given diameter.</summary>
    Private Shared Sub AssertHolesAt(P As Plate, Points As Point3d())
        Dim found = P.Features.OfType(Of ConnectionHolePlate)().ToList()
        Assert.Equal(Points.Length, found.Count)
        For i = 0 To Points.Length - 1
            ' Holes are checked in drill-point order, so the plate must keep that order.
            Assert.True(Near(Host.At(found(i).CS), Points(i).X, Points(i).Y, Points(i).Z) AndAlso found(i).Hole.Diameter = 26)
        Next
    End Sub

    <Theory>
    <InlineData(eCageShape.CageRectangular, 0, "200,150 -200,150 -200,-150 200,-150", 0)>
    <InlineData(eCageShape.CageRectangular, 100, "200,150 -200,150 -200,-150 200,-150", 1)>
    <InlineData(eCageShape.CageCircular, 100, "200,200 -200,200 -200,-200 200,-200", 5)>
    <InlineData(eCageShape.CageTriangular, 100, "200,-150 -200,-150 0,150", 0)>
    Public Sub RefPlateAtPointHasItsShapeFeaturesAndHoles(Shape As eCageShape, PolygonOffset As Double, Corners As String, Features As Integer)
        Dim coi As New List(Of CreatedObjectInformation), parts As New List(Of FilerObject), n As Integer = 0
        ' Three drill points in the plate's plane at -225.
        Dim drill = {New Point3d(-150, -100, -225), New Point3d(150, -100, -225), New Point3d(0, 100, -225)}
        ' A 400 x 300 plate, 10 thick, centred at (0, 0, -225) with its axes along X and Y.
        Assert.True(CreateRefPlateAtPoint(coi, 400, 300, 10, New Point3d(0, 0, -225), Vector3d.kXAxis, Vector3d.kYAxis, PolygonOffset, PolygonOffset, Holes(drill), parts, n, Shape))
        Dim p = CType(parts.Single(), Plate)
        ' n counts the plates made, starting from 0.
        Assert.Equal(1, n)
        ' The rectangle's corners are ±200, ±150 from its 400 x 300 size, and the circular shape
        ' uses 400 both ways. The triangle has its base at y = -150 and its apex at (0, 150).
        Assert.Equal(Corners, String.Join(" ", p.Corners.Select(Function(c) $"{c.X},{c.Y}")))
        Assert.All(p.Corners, Sub(c) Assert.Equal(-225, c.Z))
        ' Features other than holes: none for the plain rectangle, 1 with a polygon offset of 100,
        ' 5 for the circle and none for the triangle.
        Assert.Equal(Features, p.Features.Where(Function(f) TypeOf f IsNot ConnectionHolePlate).Count())
        AssertHolesAt(p, drill)
    End Sub

    <Fact>
    Public Sub RefPlateBetweenPointsSpansTheOuterPointsPlusTheOffsets()
        Dim coi As New List(Of CreatedObjectInformation), parts As New List(Of FilerObject), n As Integer = 0
        Dim drill = {New Point3d(-150, 0, -225), New Point3d(0, 0, -225), New Point3d(150, 0, -225)}
        ' The outer drill points are at ±150. An offset of 50 along the run gives x = ±200, and 30
        ' gives y = ±30 either side.
        Assert.True(CreateRefPlateBetweenPoints(coi, 10, Vector3d.kZAxis, 50, 30, 1, Holes(drill), parts, n))
        Dim p = CType(parts.Single(), Plate)
        Assert.Equal(1, n)
        Assert.True(p.Thickness = 10 AndAlso p.Portioning = 1)
        ' The corners lie in the drill points' plane at -225.
        Assert.All(p.Corners, Sub(c) Assert.True(Math.Abs(c.X) = 200 AndAlso Math.Abs(c.Y) = 30 AndAlso c.Z = -225))
        AssertHolesAt(p, drill)
    End Sub

    ''' <summary>Fixture 2 stacks washer 12 (4), nut 501 (16) and lock nut 502 from each point along the side's Z.</summary>
    <Theory>
    <InlineData(0, 1)>
    <InlineData(1, -1)>
    Public Sub NutsAndWashersStackFromEachPoint(Direction As Integer, Sense As Integer)
        ' idx starts at 3, so the ids show that it is read and advanced rather than restarted.
        Dim coi As New List(Of CreatedObjectInformation), parts As New List(Of FilerObject), idx As Integer = 3
        Dim pts As New List(Of Point3d) From {New Point3d(100, 0, -25), New Point3d(-100, 0, -25)}
        ' Fixture 2 stacks up (+Z) with Direction 0 and down (-Z) with Direction 1.
        CreateNutsWasher(Bar, 2, Direction, pts, New Matrix3d(), GetDatabaseData("RULE_HDBoltCage_PlateFixture"), GetDatabaseData("RULE_HDBoltCage_Nut"), GetDatabaseData("RULE_HDBoltCage_Washer"), coi, idx, parts)
        ' Three layers, washer, nut and lock nut, raise idx by 3.
        Assert.Equal(6, idx)
        Dim stack = {(0, "WASHER_M20"), (4, "NUT_M20"), (20, "NUT_LOCK_M20")}
        For k = 0 To 2
            For i = 0 To 1
                ' Parts come layer by layer, each layer covering both points in turn.
                Dim part = CType(parts(2 * k + i), SpecialPart)
                Dim at As New Point3d, x As New Vector3d, y As New Vector3d, z As New Vector3d
                part.InsertMatrix.GetCoordSystem(at, x, y, z)
                ' Layer k sits 0, 4 or 20 from its point in the stacking sense, and the part's Z
                ' axis points the same way.
                Assert.True(Near(at, pts(i).X, 0, -25 + Sense * stack(k).Item1) AndAlso z.Z = Sense)
                ' The block must be the one looked up by the M20 name.
                Assert.Equal(AcadToolFunctions.GetBlockName(stack(k).Item2).OldIdPtr, part.Block.Handle)
                ' Each layer shares one id across both points, from Nut#3 to Nut#5.
                Assert.Equal("Nut#" & (3 + k), coi(2 * k + i).JointTransferId)
            Next
        Next
    End Sub

    ''' <summary>A U bar from four corners: each inner corner becomes an arc of the radius, tangent to both legs.</summary>
    <Theory>
    <InlineData(20, "AdLine AdArc AdLine AdArc AdLine", "5.858 94.142")>
    <InlineData(0, "AdLine AdLine AdLine", "0 100")>
    Public Sub HDBoltBuildsABarFromCornerPoints(Radius As Double, Kinds As String, CutXs As String)
        ' Corners of a U 100 wide and 300 deep, with its legs running down from z = 0.
        Dim corners As New List(Of Point3d) From {New Point3d(0, 0, 0), New Point3d(0, 0, -300), New Point3d(100, 0, -300), New Point3d(100, 0, 0)}
        Dim bolt As New HDBolt(eHDBolt.Bolt_U, Bar, corners, Radius)
        ' InitialiseGeometry is called before Create and must return True.
        Assert.True(bolt.InitialiseGeometry())
        Dim coi As New List(Of CreatedObjectInformation), no As Integer = 0, roleNo As Integer = 0
        Dim rod = bolt.Create(no, coi, "Anchor_Bolt", roleNo)
        ' roleNo 0 gives the suffix #0 after the role name.
        Assert.Equal("Anchor_Bolt#0", coi.Single().JointTransferId)
        Assert.Same(rod, coi.Single().CreatedObject)
        Dim curves As Curve3d() = Nothing
        rod.Polyline.GetCurves(curves)
        Assert.Equal(Kinds, String.Join(" ", curves.Select(Function(c) c.GetType().ToString())))
        Assert.True(Near(Ends(curves.First())(0), 0, 0, 0) AndAlso Near(Ends(curves.Last())(1), 100, 0, 0))
        ' The corner arcs of radius 20 have their centres at z = -280. This plane passes their 45°
        ' points, z ≈ -294.142, where x = 20 - 14.142 = 5.858 and 100 - 5.858 = 94.142. With
        ' radius 0 the corners stay sharp and the plane cuts the legs at x = 0 and 100.
        Dim cut = Geometry.GetPointsAtPlane(New Plane(New Point3d(0, 0, -280 - 20 * Math.Sqrt(0.5)), Vector3d.kZAxis), curves.ToList())
        Assert.Equal(CutXs, String.Join(" ", cut.Select(Function(p) Math.Round(p.X, 3)).OrderBy(Function(x) x)))
    End Sub
End Class
