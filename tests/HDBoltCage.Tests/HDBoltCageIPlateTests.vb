''' <summary>
''' The I-bar rules with plates: HDBoltCageIPlate (4 bars on a 260 x 300 grid), HDBoltCageIPlateCircular
''' (6 bars on a 150 radius) and HDBoltCageIPlateTri (3 bars), from their defaults tables.
''' </summary>
Public Class HDBoltCageIPlateTests
    ''' <summary>
    ''' The expected positions are listed in creation order, rounded by XY to whole units, so 129.9
    ''' is compared as 130.
    ''' </summary>
    <Theory>
    <InlineData("HDBoltCageIPlate", "-130,-150 -130,150 130,-150 130,150")>
    <InlineData("HDBoltCageIPlateCircular", "150,0 75,130 -75,130 -150,0 -75,-130 75,-130")>
    <InlineData("HDBoltCageIPlateTri", "0,150 130,-150 -130,-150")>
    Public Sub InsertAndBuildHangsTheCageBelowThePlate(RuleClass As String, Positions As String)
        Dim host = New Host(RuleClass).Insert()
        host.Build()
        Dim bars = host.Created(Of PolyBeam)("Anchor_Bolt")
        Assert.Equal(Positions, String.Join(" ", bars.Select(Function(b) XY(b.GetPointAtStart()))))
        For Each bar In bars
            ' Upright from 60 over the underside down through 40 grout and 400 embedment.
            Assert.Equal(XY(bar.GetPointAtStart()), XY(bar.GetPointAtEnd()))
            Assert.Equal(35, bar.GetPointAtStart().Z, 6)
            ' Start 35 is -25 + 60, and end -465 is -25 - 40 - 400.
            Assert.Equal(-465, bar.GetPointAtEnd().Z, 6)
            ' Washer and nut on the plate, a nut under it, a washer plate 250 under the plate.
            Assert.Equal("4+ 0+ -25-", Nuts(host, bar))
            Assert.Single(host.Created(Of Plate)("ReinforPlate"), Function(p) XY(Centre(p)) = XY(bar.GetPointAtStart()) AndAlso Centre(p).Z = -275)
            ' The bar's own weld sits at the bar on the underside and joins the bar with its three
            ' fixtures.
            Dim weld = host.Created(Of WeldPoint)("Weld").Single(Function(w) w.Joined.Contains(bar))
            Assert.Equal(XY(bar.GetPointAtStart()) & ",-25", XY(weld.Point) & "," & Lvl(weld.Point.Z))
            Assert.Equal(4, weld.Joined.Count)
        Next
    End Sub

    <Theory>
    <InlineData("HDBoltCageIPlate", 4)>
    <InlineData("HDBoltCageIPlateCircular", 6)>
    <InlineData("HDBoltCageIPlateTri", 3)>
    Public Sub EditsBuildTieBarsWasherPlatesAndCasingsAtTheirLevels(RuleClass As String, Count As Integer)
        ' TieBarCenters 100,50 puts ties 100 and then another 50 below the underside (-125, -175).
        ' WasherPlateCenters 100,150 puts plates at -125 and -275.
        Dim host = Edited(RuleClass, "TieBarType=1", "TieBarCenters=100,50", "WasherPlateCenters=100,150", "WasherPlateFixAbove=3",
                          "WasherPlateFixBelow=3", "BarCase=1", "PlateFixAbove=0", "PlateFixBelow=0")
        host.Build()
        Assert.Equal(Count, host.Created(Of StraightBeam)("ReinforBeam").Where(Function(t) Lvl(t.GetPointAtStart().Z) = -125).Count)
        Assert.Equal(Count, host.Created(Of StraightBeam)("ReinforBeam").Where(Function(t) Lvl(t.GetPointAtStart().Z) = -175).Count)
        Dim casings = host.Created(Of StraightBeam)("AnchorBeam")
        Assert.Equal(Count, casings.Count)
        For Each bar In host.Created(Of PolyBeam)("Anchor_Bolt")
            ' Washer plates 100 and 250 under the plate with a nut on and under each, casing from
            ' the lower plate's top up to the grout.
            Assert.Equal("-120+ -125- -270+ -275-", Nuts(host, bar))
            Assert.Equal("-125 -275", String.Join(" ", host.Created(Of Plate)("ReinforPlate").Where(Function(p) XY(Centre(p)) = XY(bar.GetPointAtStart())).Select(Function(p) Centre(p).Z)))
            Dim casing = casings.Single(Function(c) XY(c.GetPointAtStart()) = XY(bar.GetPointAtStart()))
            ' The casing runs from the lower plate's top at -270 up to -65, which is 40 of grout
            ' under the underside at -25.
            Assert.Equal("-270 -65", Lvl(casing.GetPointAtStart().Z) & " " & Lvl(casing.GetPointAtEnd().Z))
        Next
        ' With tie bars one weld joins the whole cage, casings included.
        Assert.Single(host.Created(Of WeldPoint)("Weld"))
        ' The casings must be in that single weld too, not welded on their own.
        Assert.True(casings.All(Function(c) host.Created(Of WeldPoint)("Weld")(0).Joined.Contains(c)))

        host.Edit("WasherPlates=0")
        host.Build()
        Assert.Empty(host.Created(Of Plate)("ReinforPlate"))
        Assert.Empty(host.Created(Of StraightBeam)("AnchorBeam"))
        ' With washer plates off, only the tie bars remain, one per bar at each of the two levels.
        Assert.Equal(2 * Count, host.Created(Of StraightBeam)("ReinforBeam").Count)
    End Sub

    <Theory>
    <InlineData("HDBoltCageIPlate", 4)>
    <InlineData("HDBoltCageIPlateCircular", 6)>
    <InlineData("HDBoltCageIPlateTri", 3)>
    Public Sub OriginFourStopsTheBarsAtThePlateAndWeldsThemToIt(RuleClass As String, Count As Integer)
        Dim host = Edited(RuleClass, "ProjectionOrigin=4")
        host.Build()
        Dim bars = host.Created(Of PolyBeam)("Anchor_Bolt")
        Assert.Equal(Count, bars.Count)
        Assert.All(bars, Sub(b) Assert.Equal(-25, b.GetPointAtStart().Z, 6))
        Dim weld = Assert.Single(host.Created(Of WeldPoint)("Weld"))
        Assert.Equal(9, weld.WeldType)
        ' The weld to the base plate is 6 thick.
        Assert.Equal(6.0, weld.Thickness)
        Assert.True(weld.Joined.Contains(host.BasePlate))
        Assert.True(bars.All(Function(b) weld.Joined.Contains(b)))
    End Sub

    ''' <summary>
    ''' LowPlateType keys 1..4 give PlateType 0 (one plate), 1 (split plates), 2 (one plate with a
    ''' contour) and 3 (fixtures only), each 250 under the plate with a nut on top and one under.
    ''' </summary>
    <Theory>
    <InlineData("HDBoltCageIPlate", 1, "-275", 4, 0, "-265+ -275-")>
    <InlineData("HDBoltCageIPlate", 2, "-275 -275 -275 -275", 8, 0, "-265+ -285-")>
    <InlineData("HDBoltCageIPlate", 3, "-275", 4, 1, "-263+ -275-")>
    <InlineData("HDBoltCageIPlate", 4, "", 0, 0, "-275+ -275-")>
    <InlineData("HDBoltCageIPlateTri", 1, "-275", 3, 0, "-265+ -275-")>
    <InlineData("HDBoltCageIPlateTri", 2, "-285 -275 -265", 6, 0, "-255+ -265+ -275- -285-")>
    <InlineData("HDBoltCageIPlateTri", 3, "-275", 3, 1, "-263+ -275-")>
    <InlineData("HDBoltCageIPlateTri", 4, "", 0, 0, "-275+ -275-")>
    Public Sub LowPlatesFollowThePlateType(RuleClass As String, LowPlateType As Integer, PlateLevels As String, Holes As Integer, Contours As Integer, NutLevels As String)
        ' Washer plates are switched off, so ReinforPlate holds only the low plates.
        Dim host = Edited(RuleClass, "LowPlateType=" & LowPlateType, "LowPlateFixAbove=3", "LowPlateFixBelow=3", "WasherPlates=0", "PlateFixAbove=0", "PlateFixBelow=0")
        host.Build()
        ' Order sorts the numeric levels ascending, so the Tri split plates read -285 -275 -265.
        Assert.Equal(PlateLevels, String.Join(" ", host.Created(Of Plate)("ReinforPlate").Select(Function(p) Centre(p).Z).Order()))
        Assert.Equal(Holes, host.Created(Of ConnectionHolePlate)("Hole").Count)
        Assert.Equal(Contours, host.Created(Of PlateFeatContour)("Feature").Count)
        ' Nut levels from all bars are merged, de-duplicated and sorted ordinally as text, e.g.
        ' "-255+" before "-265+" before "-275-".
        Assert.Equal(NutLevels, String.Join(" ", host.Created(Of PolyBeam)("Anchor_Bolt").SelectMany(Function(b) Nuts(host, b).Split(" "c)).Distinct().OrderBy(Function(s) s, StringComparer.Ordinal)))
    End Sub

    ''' <summary>Inserted, then edited twice: the first Load of a rule resets a few values.</summary>
    Private Shared Function Edited(RuleClass As String, ParamArray KeyValues As String()) As Host
        Dim host = New Host(RuleClass).Insert()
        host.Edit(KeyValues)
        ' The second Edit applies the keys again after the first Load has reset some of them, so
        ' every key takes effect.
        host.Edit(KeyValues)
        Return host
    End Function

    ''' <summary>A bar's nuts and washers: level, then + stacking up or - stacking down.</summary>
    Private Shared Function Nuts(Host As Host, Bar As PolyBeam) As String
        ' GetCoordSystem fills these four locals in place.
        Dim o As New Point3d, x As New Vector3d, y As New Vector3d, z As New Vector3d
        ' Only fixtures whose rounded XY matches the bar's top are kept.
        Return String.Join(" ", Host.Created(Of SpecialPart)("Nut").Where(Function(n) XY(Host.At(n.InsertMatrix)) = XY(Bar.GetPointAtStart())).Select(
            Function(n)
                n.InsertMatrix.GetCoordSystem(o, x, y, z)
                ' A part whose local Z points up stacks upward and is tagged "+"; otherwise it is
                ' tagged "-".
                Return $"{Lvl(o.Z)}{If(z.Z > 0, "+", "-")}"
            End Function).OrderByDescending(Function(s) Double.Parse(s.TrimEnd("+"c, "-"c), Globalization.CultureInfo.InvariantCulture)))
    End Function

    Private Shared Function Lvl(Z As Double) As Double
        ' Adding 0 turns a rounded -0 into 0, so a level such as -0.0001 prints as "0", not "-0".
        Return Math.Round(Z, 3) + 0
    End Function

    Private Shared Function XY(P As Point3d) As String
        ' Rounding to whole units, with the same -0 guard, lets 129.9 and 130 compare equal as
        ' text.
        Return $"{Math.Round(P.X) + 0},{Math.Round(P.Y) + 0}"
    End Function

    Private Shared Function Centre(P As Plate) As Point3d
        ' The centre is the mean of the corners, with Z rounded by Lvl so plate levels compare
        ' exactly.
        Return New Point3d(P.Corners.Average(Function(c) c.X), P.Corners.Average(Function(c) c.Y), Lvl(P.Corners.Average(Function(c) c.Z)))
    End Function
End Class
