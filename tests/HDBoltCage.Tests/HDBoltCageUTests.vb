''' <summary>
''' Checks the two U-bar cage rules end to end. Each test inserts a rule on the example column and
''' base plate through Host, may change saved keys with Edit, then builds. It reads the parts back
''' by the role before the # in their transfer ids. Edit goes through Save and Load, so an edited
''' key reaches the parts only on the next Build, which is why tests that build first build again
''' after editing. Heights are measured from the plate's underside at z = -25; its top is at z = 0.
''' </summary>
Public Class HDBoltCageUTests
    ''' <summary>
    ''' Rounded to 3 decimals so exact comparisons such as = -25 hold despite floating-point error
    ''' in the insert matrix.
    ''' </summary>
    Private Shared Function Z(s As SpecialPart) As Double
        Return Math.Round(Host.At(s.InsertMatrix).Z, 3)
    End Function

    <Fact>
    Public Sub UInsertAndBuildHangsTwoUBarsAcrossThePlate()
        Dim host = New Host("HDBoltCageU").Insert()
        host.Build()
        ' Row HEA200/25: DX 260, DY 300, 2 x 2, projection 60, embedment 400 + grout 40.
        Dim bars = host.Created(Of PolyBeam)("Anchor_Bolt")
        ' The two bars sit half of DY 300 either side of the column axis, in creation order.
        Assert.Equal({-150.0, 150.0}, bars.Select(Function(b) b.GetPointAtStart().Y))
        For Each bar In bars
            ' Each bar starts at +DX/2 = 130 and ends at -130. Its top is the underside -25 plus
            ' projection 60, giving 35.
            Assert.Equal({130.0, 35.0}, {bar.GetPointAtStart().X, bar.GetPointAtStart().Z})
            Assert.Equal({-130.0, 35.0}, {bar.GetPointAtEnd().X, bar.GetPointAtEnd().Z})
        Next
        ' Above: washer + nut on each leg; below: a nut on each leg.
        Dim nuts = host.Created(Of SpecialPart)("Nut")
        ' Two bars with two legs each give 4 legs. A washer plus a nut on each makes 8 parts at or
        ' above z = 0, all filed under the Nut role.
        Assert.Equal(8, nuts.Where(Function(n) Z(n) >= 0).Count())
        Assert.Equal(4, nuts.Where(Function(n) Z(n) = -25).Count())
        Dim welds = host.Created(Of WeldPoint)("Weld")
        Assert.Equal({-150.0, 150.0}, welds.Select(Function(w) w.Point.Y))
        ' One weld per bar, joining the bar and its 6 washers and nuts: 1 + 6 = 7.
        Assert.All(welds, Sub(w) Assert.Equal(7, w.Joined.Count))
    End Sub

    <Fact>
    Public Sub UCircularInsertAndBuildHangsUBarsAroundTheCircle()
        Dim host = New Host("HDBoltCageUCircular").Insert()
        host.Build()
        ' Row HEA200/25: 6 bars, centres at 150, legs 120 apart.
        Dim bars = host.Created(Of PolyBeam)("Anchor_Bolt")
        Assert.Equal(6, bars.Count)
        For Each bar In bars
            ' Legs lie along the radius, 60 either side of the 150 centre: 210 at the start, 90 at
            ' the end.
            Assert.Equal({210.0, 90.0}, {Host.Radial(bar.GetPointAtStart()), Host.Radial(bar.GetPointAtEnd())})
            Assert.Equal(35, bar.GetPointAtStart().Z, 3)
        Next
        Dim nuts = host.Created(Of SpecialPart)("Nut")
        ' 6 bars give 12 legs, so 24 parts above the plate and 12 nuts at its underside.
        Assert.Equal(24, nuts.Where(Function(n) Z(n) >= 0).Count())
        Assert.Equal(12, nuts.Where(Function(n) Z(n) = -25).Count())
        Dim welds = host.Created(Of WeldPoint)("Weld")
        Assert.Equal(6, welds.Count)
        ' Each bar's weld sits on the 150 centre circle at the plate's underside.
        Assert.All(welds, Sub(w) Assert.Equal({150.0, -25.0}, {Host.Radial(w.Point), w.Point.Z}))
    End Sub

    ' TieBarCenters 1X100,2*50: levels 100, 150 and 200 under the plate's underside.
    <Theory>
    <InlineData(1, 12, 142)>
    <InlineData(2, 12, 130)>
    <InlineData(3, 3, 130)>
    Public Sub UTieBarsAtEachLevelAndOneWeld(TieBarType As Integer, Count As Integer, StartX As Double)
        Dim host = New Host("HDBoltCageU").Insert()
        host.Build()
        host.Edit("TieBarType=" & TieBarType)
        host.Build()
        Dim ties = host.Created(Of Beam)("ReinforBeam")
        Assert.Equal(Count, ties.Count)
        ' The levels are taken from the underside: -25 - 100 = -125, -25 - 150 = -175, -25 - 200 =
        ' -225.
        Assert.Equal({-125.0, -175.0, -225.0}, ties.Select(Function(t) Math.Round(t.GetPointAtStart().Z, 3)).Distinct())
        Assert.Equal(StartX, ties(0).GetPointAtStart().X, 3)
        ' Rebuilding after the edit still gives 2 bars, so the second Build replaces the first
        ' one's parts rather than adding to them.
        Assert.Equal(2, host.Created(Of PolyBeam)("Anchor_Bolt").Count)
        Dim weld = Assert.Single(host.Created(Of WeldPoint)("Weld"))
        ' With ties present there is a single weld. It joins 2 bars, 12 washers and nuts (8 above,
        ' 4 below) and every tie.
        Assert.Equal(2 + 12 + Count, weld.Joined.Count)
    End Sub

    <Theory>
    <InlineData(1, 12, 222.7)>
    <InlineData(2, 12, 210.8)>
    <InlineData(3, 1, 210.8)>
    <InlineData(4, 1, 228)>
    Public Sub UCircularTieBarsAndOneWeld(TieBarType As Integer, Count As Integer, StartRadius As Double)
        Dim host = New Host("HDBoltCageUCircular").Insert()
        ' Both keys are set before the only Build. A single centre of 100 gives one level at -25 -
        ' 100 = -125.
        host.Edit("TieBarType=" & TieBarType, "TieBarCenters=100")
        host.Build()
        Dim ties = host.Created(Of Beam)("ReinforBeam")
        Assert.Equal(Count, ties.Count)
        Assert.All(ties, Sub(t) Assert.Equal(-125, t.GetPointAtStart().Z, 3))
        Assert.Equal(StartRadius, Host.Radial(ties(0).GetPointAtStart()))
        Assert.Single(host.Created(Of WeldPoint)("Weld"))
    End Sub

    <Fact>
    Public Sub UCircularIgnoreInnerTurnsTheBars()
        Dim host = New Host("HDBoltCageUCircular").Insert()
        host.Edit("IgnoreInner=1")
        host.Build()
        ' Legs 60 either side of the centre at 150, across the radius.
        For Each bar In host.Created(Of PolyBeam)("Anchor_Bolt")
            ' With the legs across the radius, each lies √(150² + 60²) = √26100 ≈ 161.6 from the
            ' axis.
            Assert.Equal({161.6, 161.6}, {Host.Radial(bar.GetPointAtStart()), Host.Radial(bar.GetPointAtEnd())})
        Next
    End Sub

    ' LowPlateCenters 1*250: one level 250 under the underside. Keys 1..4 are plate types 0..3.
    ' Four bars give 8 points: plates between bolts take a group of 6 and the 2 left over.
    <Theory>
    <InlineData(1, 1, 12, -265, -275, 6)>
    <InlineData(2, 8, 24, -265, -285, 6)>
    <InlineData(2, 4, 12, -265, -285, 4)>
    <InlineData(3, 1, 12, -263, -275, 6)>
    <InlineData(4, 0, 0, -275, -275, 6)>
    Public Sub UCircularLowPlatesWithHolesAndFixtures(LowPlateType As Integer, PlateCount As Integer, HoleCount As Integer, AboveZ As Double, BelowZ As Double, CentersNX As Integer)
        Dim host = New Host("HDBoltCageUCircular").Insert()
        ' Base-plate fixtures are turned off, so every nut counted belongs to the low plate's
        ' fixture 3 above and below it.
        host.Edit("LowPlateType=" & LowPlateType, "PlateFixAbove=0", "PlateFixBelow=0", "LowPlateFixAbove=3", "LowPlateFixBelow=3", "CentersNX=" & CentersNX)
        host.Build()
        Dim plates = host.Created(Of Plate)("ReinforPlate")
        Assert.Equal(PlateCount, plates.Count)
        ' The one level is 250 below the underside: -25 - 250 = -275 for every plate corner and
        ' hole.
        Assert.All(plates, Sub(p) Assert.All(p.Corners, Sub(c) Assert.Equal(-275, c.Z, 3)))
        Dim holes = host.Created(Of ConnectionHolePlate)("Hole")
        Assert.Equal(HoleCount, holes.Count)
        Assert.All(holes, Sub(h) Assert.Equal(-275, Host.At(h.CS).Z, 3))
        Dim nuts = host.Joint.CreatedObjects.Where(Function(c) c.JointTransferId.StartsWith("Nut#"))
        ' Nut#0 is the stack above the low plate and Nut#1 the one below. Plate type 3 (key 4)
        ' makes no plate, and both stacks sit at -275.
        Assert.All(nuts.Where(Function(c) c.JointTransferId = "Nut#0"), Sub(c) Assert.Equal(AboveZ, Z(CType(c.CreatedObject, SpecialPart)), 3))
        Assert.All(nuts.Where(Function(c) c.JointTransferId = "Nut#1"), Sub(c) Assert.Equal(BelowZ, Z(CType(c.CreatedObject, SpecialPart)), 3))
        ' Four nuts per bar: 24 for CentersNX 6 and 16 for 4.
        Assert.Equal(4 * CentersNX, nuts.Count())
    End Sub

    <Theory>
    <InlineData("HDBoltCageU", 3, 80)>
    <InlineData("HDBoltCageU", 4, -25)>
    <InlineData("HDBoltCageUCircular", 3, 80)>
    <InlineData("HDBoltCageUCircular", 4, -25)>
    Public Sub ProjectionOriginSetsBarTopAndWeld(RuleClass As String, Origin As Integer, TopZ As Double)
        Dim host = New Host(RuleClass).Insert()
        host.Edit("ProjectionOrigin=" & Origin)
        ' Origin 3 puts the bar top at 0 + 60 + 20 = 80. Origin 4 leaves it at the underside, -25.
        host.Build()
        ' Origin 3 adds the washer + nut stack (4 + 16) to plate and projection; 4 stops at the plate.
        Assert.All(host.Created(Of PolyBeam)("Anchor_Bolt"), Sub(b) Assert.Equal(TopZ, b.GetPointAtStart().Z, 3))
        Dim welds = host.Created(Of WeldPoint)("Weld")
        ' Only origin 4 gives a weld that joins the base plate with type 9, and only then is there
        ' exactly one weld.
        Assert.Equal(Origin = 4, welds.Any(Function(w) w.Joined.Contains(host.BasePlate) AndAlso w.WeldType = 9))
        Assert.Equal(Origin = 4, welds.Count = 1)
    End Sub
End Class
