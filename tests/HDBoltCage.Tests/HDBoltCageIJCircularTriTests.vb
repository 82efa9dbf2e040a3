Public Class HDBoltCageIJCircularTriTests
    <Fact>
    Public Sub CircularInsertAndBuildPutsSixIBarsOnTheCircle()
        Dim host = New Host("HDBoltCageIJCircular").Insert()
        host.Build()
        Dim bars = host.Created(Of PolyBeam)("Anchor_Bolt")
        Assert.Equal(6, bars.Count)
        For Each bar In bars
            Assert.Equal(150, Host.Radial(bar.GetPointAtStart()))
            Assert.Equal(35, bar.GetPointAtStart().Z, 3)
            Assert.Equal(-465, bar.GetPointAtEnd().Z, 3)
        Next
        Dim nuts = host.Created(Of SpecialPart)("Nut").Select(Function(n) Host.At(n.InsertMatrix).Z).ToList()
        Assert.Equal(12, nuts.Where(Function(z) z >= 0).Count)
        Assert.Equal(6, nuts.Where(Function(z) z <= -25).Count)
        Assert.Equal(6, host.Created(Of WeldPoint)("Weld").Count)
    End Sub

    ''' <summary>The defaults need only the rule's own table: its HEA200 row puts the bars at 150, not the factory 200.</summary>
    <Fact>
    Public Sub CircularDefaultsComeFromItsOwnTableAlone()
        Dim other = Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstorRules.Instance.ReadTable("RULE_HDBoltCage_1")
        Dim tables = other.DataSet.Tables
        tables.Remove(other)
        Try
            Dim host = New Host("HDBoltCageIJCircular").Insert()
            host.Build()
            Assert.All(host.Created(Of PolyBeam)("Anchor_Bolt"), Sub(b) Assert.Equal(150, Host.Radial(b.GetPointAtStart())))
        Finally
            tables.Add(other)
        End Try
    End Sub

    <Fact>
    Public Sub TriInsertAndBuildPutsThreeBarsOnTheTriangle()
        Dim host = New Host("HDBoltCageIJTri").Insert()
        host.Build()
        Dim tops = host.Created(Of PolyBeam)("Anchor_Bolt").Select(Function(b) b.GetPointAtStart()).ToList()
        Assert.Equal({"0,150,35", "130,-150,35", "-130,-150,35"}, tops.Select(Function(p) $"{Math.Round(p.X)},{Math.Round(p.Y)},{Math.Round(p.Z)}"))
        Assert.Equal(9, host.Created(Of SpecialPart)("Nut").Count)
        Assert.Equal(3, host.Created(Of WeldPoint)("Weld").Count)
    End Sub

    ' J hooks turn with their place on the circle: inwards, or outwards when IgnoreInner flips them.
    <Theory>
    <InlineData(0, 48)>
    <InlineData(1, 252)>
    Public Sub CircularJBarsHookRadially(IgnoreInner As Integer, HookEnd As Double)
        Dim host = New Host("HDBoltCageIJCircular").Insert()
        host.Edit("BoltShapeType=2", "IgnoreInner=" & IgnoreInner)
        host.Build()
        For Each bar In host.Created(Of PolyBeam)("Anchor_Bolt")
            Assert.Equal(HookEnd, Host.Radial(bar.GetPointAtEnd()))
        Next
    End Sub

    ' Inward J hooks must not hide the legs from the tie-bar levels (outer straights are radial).
    <Fact>
    Public Sub CircularJBarsGetTieBarsAtEveryLevel()
        Dim host = New Host("HDBoltCageIJCircular").Insert()
        host.Edit("BoltShapeType=2", "TieBarType=2")
        host.Build()
        Dim bars = host.Created(Of StraightBeam)("ReinforBeam")
        Assert.Equal({-125.0, -175.0, -225.0}, bars.Select(Function(b) b.GetPointAtStart().Z).Distinct())
        Assert.Equal(18, bars.Count)
        Assert.Single(host.Created(Of WeldPoint)("Weld"))
    End Sub

    ' Types 1/2 give six legs per level, 3 one bent bar, 4 one ring round the bolts (radius 150 + 12 + 6).
    <Theory>
    <InlineData(1, 18, 171.6)>
    <InlineData(2, 18, 165.8)>
    <InlineData(3, 3, 165.8)>
    <InlineData(4, 3, 168)>
    Public Sub CircularTieBarsAtEachLevel(TieBarType As Integer, Count As Integer, StartRadius As Double)
        Dim host = New Host("HDBoltCageIJCircular").Insert()
        host.Edit("TieBarType=" & TieBarType)
        host.Build()
        Dim bars = host.Created(Of Beam)("ReinforBeam")
        Assert.Equal(Count, bars.Count)
        Assert.Equal({-125.0, -175.0, -225.0}, bars.Select(Function(b) b.GetPointAtStart().Z).Distinct())
        Assert.Equal(StartRadius, Host.Radial(bars(0).GetPointAtStart()))
        Assert.Equal(6 + 18 + Count, host.Created(Of WeldPoint)("Weld").Single().Joined.Count)
    End Sub

    ' LowPlateType keys 1, 3, 4 = PlateType 0 one plate, 2 one plate with contour, 3 fixtures only.
    <Theory>
    <InlineData("HDBoltCageIJCircular", 1, "-275")>
    <InlineData("HDBoltCageIJCircular", 3, "-275")>
    <InlineData("HDBoltCageIJCircular", 4, "")>
    <InlineData("HDBoltCageIJTri", 1, "-275")>
    <InlineData("HDBoltCageIJTri", 3, "-275")>
    <InlineData("HDBoltCageIJTri", 4, "")>
    Public Sub LowPlatesAndTheirFixtures(RuleClass As String, LowPlateType As Integer, Levels As String)
        Dim host = New Host(RuleClass).Insert()
        Dim bolts = If(RuleClass = "HDBoltCageIJTri", 3, 6)
        host.Edit("LowPlateType=" & LowPlateType, "LowPlateFixAbove=3", "LowPlateFixBelow=3")
        host.Build()
        Assert.Equal(Levels, String.Join(",", host.Created(Of Plate)("ReinforPlate").Select(Function(p) p.Corners(0).Z)))
        Assert.Equal(5 * bolts, host.Created(Of SpecialPart)("Nut").Count)
    End Sub

    ' Curved plates between neighbours step down a thickness in turn; with an odd count the closing
    ' plate drops two, and the fixtures sit on the top or under the bottom of each bolt's plates.
    <Theory>
    <InlineData(6, "-275,-285,-275,-285,-275,-285", "-265,-265,-265,-265,-265,-265,-285,-285,-285,-285,-285,-285")>
    <InlineData(5, "-275,-285,-275,-285,-295", "-265,-265,-265,-265,-275,-295,-285,-285,-285,-295")>
    Public Sub CircularCurvedPlatesStepDown(CentersNX As Integer, Levels As String, NutLevels As String)
        Dim host = New Host("HDBoltCageIJCircular").Insert()
        host.Edit("CentersNX=" & CentersNX, "LowPlateType=2", "LowPlateFixAbove=3", "LowPlateFixBelow=3")
        host.Build()
        Assert.Equal(Levels, String.Join(",", host.Created(Of Plate)("ReinforPlate").Select(Function(p) p.Corners(0).Z)))
        Assert.Equal(NutLevels, String.Join(",", host.Created(Of SpecialPart)("Nut").Skip(3 * CentersNX).Select(Function(n) Host.At(n.InsertMatrix).Z)))
    End Sub

    ' Three plates at three heights: each fixture sits on the top or under the bottom of its bolt's plates.
    <Fact>
    Public Sub TriThreePlatesStackTheirFixtures()
        Dim host = New Host("HDBoltCageIJTri").Insert()
        host.Edit("LowPlateType=2", "LowPlateFixAbove=3", "LowPlateFixBelow=3")
        host.Build()
        Assert.Equal({-275.0, -265, -285}, host.Created(Of Plate)("ReinforPlate").Select(Function(p) p.Corners(0).Z))
        Dim z = host.Created(Of SpecialPart)("Nut").Skip(9).Select(Function(n) Host.At(n.InsertMatrix).Z)
        Assert.Equal({-265.0, -255, -255, -285, -275, -285}, z)
    End Sub

    <Theory>
    <InlineData(1, 9)>
    <InlineData(2, 9)>
    <InlineData(3, 3)>
    Public Sub TriTieBarLoopAtEachLevel(TieBarType As Integer, Count As Integer)
        Dim host = New Host("HDBoltCageIJTri").Insert()
        host.Edit("TieBarType=" & TieBarType)
        host.Build()
        Dim bars = host.Created(Of Beam)("ReinforBeam")
        Assert.Equal(Count, bars.Count)
        Assert.Equal({-125.0, -175.0, -225.0}, bars.Select(Function(b) b.GetPointAtStart().Z).Distinct())
        Assert.Single(host.Created(Of WeldPoint)("Weld"))
    End Sub

    ' The arranger turns the triangle's J hooks: Left all to -X, Right all to +X.
    <Theory>
    <InlineData(0, -1)>
    <InlineData(1, 1)>
    Public Sub TriHooksFollowTheArranger(BoltArranger As Integer, Side As Integer)
        Dim host = New Host("HDBoltCageIJTri").Insert()
        host.Edit("BoltShapeType=2", "BoltArranger=" & BoltArranger)
        host.Build()
        For Each bar In host.Created(Of PolyBeam)("Anchor_Bolt")
            Assert.Equal(Side * 102, bar.GetPointAtEnd().X - bar.GetPointAtStart().X, 3)
        Next
    End Sub

    ' Origin 4: bars stop at the plate underside, one weld of type 9 takes in the base plate.
    <Theory>
    <InlineData("HDBoltCageIJCircular")>
    <InlineData("HDBoltCageIJTri")>
    Public Sub ProjectionOrigin4WeldsTheBarsToThePlate(RuleClass As String)
        Dim host = New Host(RuleClass).Insert()
        host.Edit("ProjectionOrigin=4")
        host.Build()
        Assert.All(host.Created(Of PolyBeam)("Anchor_Bolt"), Sub(b) Assert.Equal(-25, b.GetPointAtStart().Z, 3))
        Dim weld = host.Created(Of WeldPoint)("Weld").Single()
        Assert.Equal(9, weld.WeldType)
        Assert.Contains(host.BasePlate, weld.Joined)
    End Sub
End Class
