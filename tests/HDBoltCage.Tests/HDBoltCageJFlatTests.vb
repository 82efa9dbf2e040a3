''' <summary>
''' The flat-J rules on a HEA200 column on a 25 base plate (underside at z=-25), from their HEA200
''' rows: bars 60 above the underside, 400 + 40 below it, foot Projection2 long, return
''' Projection3 (100) up, a washer and nut above the plate and a nut below it.
''' </summary>
Public Class HDBoltCageJFlatTests
    <Fact>
    Public Sub JFlatHangsFourFlatJBarsHookedAlongX()
        Dim host = New Host("HDBoltCageJFlat").Insert()
        host.Build()
        AssertCage(host, {(-130.0, -150.0), (-130.0, 150.0), (130.0, -150.0), (130.0, 150.0)},
                   {(20.0, -150.0), (20.0, 150.0), (280.0, -150.0), (280.0, 150.0)})
    End Sub

    <Fact>
    Public Sub JFlatCircularHangsSixBarsOnTheRingHookedInwards()
        Dim host = New Host("HDBoltCageJFlatCircular").Insert()
        host.Build()
        AssertCage(host, {(150.0, 0.0), (75.0, 129.9), (-75.0, 129.9), (-150.0, 0.0), (-75.0, -129.9), (75.0, -129.9)},
                   {(50.0, 0.0), (25.0, 43.3), (-25.0, 43.3), (-50.0, 0.0), (-25.0, -43.3), (25.0, -43.3)})
    End Sub

    <Fact>
    Public Sub JFlatTriHangsThreeBarsFromApexAndBase()
        Dim host = New Host("HDBoltCageJFlatTri").Insert()
        host.Build()
        AssertCage(host, {(0.0, 150.0), (130.0, -150.0), (-130.0, -150.0)},
                   {(-150.0, 150.0), (-20.0, -150.0), (-280.0, -150.0)})
    End Sub

    ''' <summary>Tie bars at -100, -150, -200 below the underside, one weld at the cage origin
    ''' over everything; Span is how far apart the first bar's ends are (the ring's: its diameter).</summary>
    <Theory>
    <InlineData("HDBoltCageJFlat", 1, 12, 324.0)>
    <InlineData("HDBoltCageJFlat", 2, 12, 300.0)>
    <InlineData("HDBoltCageJFlat", 3, 3, 25.5)>
    <InlineData("HDBoltCageJFlatCircular", 1, 18, 174.0)>
    <InlineData("HDBoltCageJFlatCircular", 2, 18, 150.0)>
    <InlineData("HDBoltCageJFlatCircular", 3, 3, 18.0)>
    <InlineData("HDBoltCageJFlatCircular", 4, 3, 336.0)>
    <InlineData("HDBoltCageJFlatTri", 1, 9, 351.0)>
    <InlineData("HDBoltCageJFlatTri", 2, 9, 327.0)>
    <InlineData("HDBoltCageJFlatTri", 3, 3, 33.0)>
    Public Sub TieBarsAtEachLevelAndOneWeld(RuleClass As String, TieBarType As Integer, Count As Integer, Span As Double)
        Dim host = New Host(RuleClass).Insert()
        host.Edit("TieBarType=" & TieBarType)
        host.Build()
        Dim ties = host.Created(Of Beam)("ReinforBeam")
        Assert.Equal(Count, ties.Count)
        Assert.Equal({-125.0, -175.0, -225.0}, ties.Select(Function(t) Math.Round(t.GetPointAtStart().Z, 6)).Distinct())
        Assert.Equal(Span, Math.Round(ties(0).GetPointAtStart().DistanceTo(ties(0).GetPointAtEnd()), 1))
        Dim weld = Assert.Single(host.Created(Of WeldPoint)("Weld"))
        Assert.Equal((0.0, 0.0, -25.0), XYZ(weld.Point))
        Assert.Subset(weld.Joined.ToHashSet(), ties.Cast(Of FilerObject).ToHashSet())
    End Sub

    ''' <summary>Low plates 250 below the underside (key: RULE_HDBoltCage_PlateConfig), holed at the
    ''' bars; their fixtures stand on the top and hang from the underside of the plates there.</summary>
    <Theory>
    <InlineData("HDBoltCageJFlat", 1, 1)>
    <InlineData("HDBoltCageJFlat", 2, 4)>
    <InlineData("HDBoltCageJFlat", 3, 1)>
    <InlineData("HDBoltCageJFlat", 4, 0)>
    <InlineData("HDBoltCageJFlatCircular", 0, 0)>
    <InlineData("HDBoltCageJFlatCircular", 1, 1)>
    <InlineData("HDBoltCageJFlatCircular", 3, 1)>
    <InlineData("HDBoltCageJFlatCircular", 4, 0)>
    <InlineData("HDBoltCageJFlatTri", 1, 1)>
    <InlineData("HDBoltCageJFlatTri", 2, 3)>
    <InlineData("HDBoltCageJFlatTri", 4, 0)>
    Public Sub LowPlatesWithFixturesOnThem(RuleClass As String, LowPlateType As Integer, PlateCount As Integer)
        Dim host = New Host(RuleClass).Insert()
        host.Edit("LowPlateType=" & LowPlateType, "LowPlateFixAbove=1", "LowPlateFixBelow=3")
        host.Build()
        Dim legs = host.Created(Of PolyBeam)("Anchor_Bolt").Select(Function(b) XY(b.GetPointAtStart())).ToList()
        Dim plates = host.Created(Of Plate)("ReinforPlate")
        Assert.Equal(PlateCount, plates.Count)
        Assert.All(host.Created(Of ConnectionHolePlate)("Hole"), Sub(h) Assert.Contains(XY(Host.At(h.CS)), legs))
        Dim nuts = host.Created(Of SpecialPart)("Nut").Where(Function(n) Host.At(n.InsertMatrix).Z < -100).ToList()
        Assert.Equal(If(LowPlateType = 0, 0, legs.Count * 3), nuts.Count)
        If LowPlateType = 0 Then Return
        For Each leg In legs
            ' The plates' faces crossed at this bar, or the level itself when there is no plate.
            Dim faces = plates.SelectMany(Function(p) FacesAt(p, leg)).DefaultIfEmpty(-275).ToList()
            Dim here = nuts.Where(Function(n) XY(Host.At(n.InsertMatrix)).Equals(leg)).ToList()
            Assert.Equal(faces.Max(), here.Where(Function(n) Stacking(n) > 0).Min(Function(n) Host.At(n.InsertMatrix).Z), 6)
            Assert.Equal(faces.Min(), here.Where(Function(n) Stacking(n) < 0).Max(Function(n) Host.At(n.InsertMatrix).Z), 6)
        Next
    End Sub

    ''' <summary>Origin 3 measures Projection1 from the top of the fixtures (washer 4 + nut 16);
    ''' origin 4 stops the bars at the underside and welds them to the base plate.</summary>
    <Theory>
    <InlineData("HDBoltCageJFlatCircular", 3, 80.0, 22, 6)>
    <InlineData("HDBoltCageJFlatCircular", 4, -25.0, 9, 1)>
    <InlineData("HDBoltCageJFlat", 4, -25.0, 9, 1)>
    <InlineData("HDBoltCageJFlatTri", 3, 80.0, 22, 3)>
    Public Sub ProjectionOriginSetsBarTopsAndWelds(RuleClass As String, Origin As Integer, Top As Double, WeldType As Integer, Welds As Integer)
        Dim host = New Host(RuleClass).Insert()
        host.Edit("ProjectionOrigin=" & Origin)
        host.Build()
        Assert.All(host.Created(Of PolyBeam)("Anchor_Bolt"), Sub(b) Assert.Equal(Top, b.GetPointAtStart().Z, 6))
        Dim w = host.Created(Of WeldPoint)("Weld")
        Assert.Equal(Welds, w.Count)
        Assert.All(w, Sub(x) Assert.Equal(WeldType, x.WeldType))
        Assert.Equal(Origin = 4, w(0).Joined.Contains(host.BasePlate))
    End Sub

    ''' <summary>Bar 0 of the ring at (150, 0): bend radius 40 (number) or 2 x 24 (formula), and the
    ''' foot turned out by IgnoreInner.</summary>
    <Theory>
    <InlineData("BoltConfig=1", 110.0, 50.0)>
    <InlineData("BoltConfig=2", 102.0, 50.0)>
    <InlineData("IgnoreInner=1", 198.0, 250.0)>
    Public Sub CircularBendAndHookSide(Edit As String, BendEndX As Double, FootX As Double)
        Dim host = New Host("HDBoltCageJFlatCircular").Insert()
        host.Edit(Edit)
        host.Build()
        Dim bar = host.Created(Of PolyBeam)("Anchor_Bolt")(0)
        Dim curves As Curve3d() = Nothing, bendEnd As New Point3d
        bar.Polyline.GetCurves(curves)
        curves(1).HasEndPoint(bendEnd)
        Assert.Equal((BendEndX, 0.0, -465.0), XYZ(bendEnd))
        Assert.Equal((FootX, 0.0, -365.0), XYZ(bar.GetPointAtEnd()))
    End Sub

    ''' <summary>Bars at the legs, from 60 above the underside to the feet 100 up from their bottom;
    ''' washer and nut above the plate, a nut below it, one weld per bar at the bar.</summary>
    Private Shared Sub AssertCage(host As Host, Legs As (Double, Double)(), Feet As (Double, Double)())
        Dim bars = host.Created(Of PolyBeam)("Anchor_Bolt")
        Assert.Equal(Legs, bars.Select(Function(b) XY(b.GetPointAtStart())))
        Assert.Equal(Feet, bars.Select(Function(b) XY(b.GetPointAtEnd())))
        Assert.All(bars, Sub(b) Assert.Equal((35.0, -365.0), (Math.Round(b.GetPointAtStart().Z, 6), Math.Round(b.GetPointAtEnd().Z, 6))))
        Dim nuts = host.Created(Of SpecialPart)("Nut").Select(Function(n) Host.At(n.InsertMatrix)).ToList()
        Assert.Equal(Legs.Length * 2, nuts.Where(Function(n) n.Z >= 0).Count())
        Assert.Equal(Legs.Length, nuts.Where(Function(n) n.Z <= -25).Count())
        Assert.All(nuts, Sub(n) Assert.Contains(XY(n), Legs))
        Dim welds = host.Created(Of WeldPoint)("Weld")
        Assert.Equal(Legs, welds.Select(Function(w) XY(w.Point)))
        Assert.All(welds, Sub(w) Assert.Equal(-25, w.Point.Z, 6))
        Assert.Equal(bars.Cast(Of FilerObject), welds.Select(Function(w) w.Joined(0)))
    End Sub

    Private Shared Function XY(P As Point3d) As (Double, Double)
        Return (Math.Round(P.X, 1) + 0.0, Math.Round(P.Y, 1) + 0.0)
    End Function

    Private Shared Function XYZ(P As Point3d) As (Double, Double, Double)
        Return (Math.Round(P.X, 1) + 0.0, Math.Round(P.Y, 1) + 0.0, Math.Round(P.Z, 1) + 0.0)
    End Function

    ''' <summary>Heights where a vertical line through At crosses the plate's faces.</summary>
    Private Shared Function FacesAt(P As Plate, At As (Double, Double)) As IEnumerable(Of Double)
        Dim ray As New HDBoltCage.IntersectionRay(P, 0, 100, 100)
        ray.IntersectWith(New Point3d(At.Item1, At.Item2, -275), Vector3d.kZAxis)
        Return ray.GetHitPointArray().Select(Function(h) h.Z)
    End Function

    Private Shared Function Stacking(N As SpecialPart) As Double
        Dim o As New Point3d, x As New Vector3d, y As New Vector3d, z As New Vector3d
        N.InsertMatrix.GetCoordSystem(o, x, y, z)
        Return z.Z
    End Function
End Class
