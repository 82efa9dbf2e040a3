Imports System.IO
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess

''' <summary>
''' Each test builds its own Host, but they share the AstorRules tables and
''' HDBoltCage.Common.JOINTNAME, so anything a test changes in them must be put back.
''' </summary>
Public Class HDBoltCageIJTests
    <Fact>
    Public Sub InsertAndBuildHangsTheCageBelowThePlate()
        Dim host = New Host("HDBoltCageIJ").Insert()
        host.Build()
        ' The HEA200 row: 2 x 2 bars at 260 x 300, from above the plate down into the foundation.
        Dim bars = host.Created(Of PolyBeam)("Anchor_Bolt")
        ' Bars come out with X varying slowest: both Y rows at X = -130, then both at X = 130.
        Assert.Equal({"-130,-150", "-130,150", "130,-150", "130,150"}, bars.Select(Function(b) $"{b.GetPointAtStart().X},{b.GetPointAtStart().Y}"))
        Assert.All(bars, Sub(b) Assert.True(b.GetPointAtStart().Z > 0 AndAlso b.GetPointAtEnd().Z < -400))
        ' Washer and nut on top of the plate, a nut under it, for each bar.
        Dim nuts = host.Created(Of SpecialPart)("Nut").Select(Function(n) Host.At(n.InsertMatrix).Z).ToList()
        ' Eight parts at or above z = 0 means a washer and a nut on each of the four bars.
        Assert.Equal(8, nuts.Where(Function(z) z >= 0).Count)
        ' The underside nut sits exactly at z = -25, the base plate's underside.
        Assert.Equal(4, nuts.Where(Function(z) z = -25).Count)
        ' No tie bars: each bar group gets its own weld over the bar and its fixtures.
        Dim welds = host.Created(Of WeldPoint)("Weld")
        ' The four parts in each weld are the bar, its washer and its two nuts.
        Assert.Equal(4, welds.Count)
        Assert.All(welds, Sub(w) Assert.Equal(4, w.Joined.Count))
    End Sub

    <Fact>
    Public Sub EditsRebuildTheCage()
        Dim host = New Host("HDBoltCageIJ").Insert()
        host.Build()
        ' Each key is written as "Name=Value". Three centres along X with the default two rows
        ' give the six bars checked next.
        host.Edit("CentersNX=3", "TieBarType=1")
        host.Build()
        Assert.Equal(6, host.Created(Of PolyBeam)("Anchor_Bolt").Count)
        ' The tie-bar levels are the underside at -25 less 100, 150 and 200.
        Assert.Equal({-125.0, -175.0, -225.0}, host.Created(Of StraightBeam)("ReinforBeam").Select(Function(t) t.GetPointAtStart().Z).Distinct())
        ' The rebuild must replace the first build's objects, not add to them, so no transfer id
        ' runs past the six bars.
        Assert.DoesNotContain(host.Joint.CreatedObjects, Function(c) c.JointTransferId = "Anchor_Bolt#6")
    End Sub

    <Fact>
    Public Sub SelectQueryForBasePlateReturnsColumnThenPlate()
        Dim host As New Host("HDBoltCageIJ")
        ' ScriptedUI answers the picks in the order given, column first, then base plate.
        Dim ui As IUI = New ScriptedUI(host.Column, host.BasePlate)
        Assert.Equal(New FilerObject() {host.Column, host.BasePlate}, HDBoltCage.Common.SelectQueryForBasePlate(ui))
        ui = New ScriptedUI(host.Column)
        ' With only the column scripted, the second pick has no answer and the query throws.
        Assert.Throws(Of InvalidOperationException)(Function() HDBoltCage.Common.SelectQueryForBasePlate(ui))
    End Sub

    ''' <summary>A matching row, else the Default row, else the factory values, each with its message.</summary>
    <Theory>
    <InlineData("HEA#@§@#HEA200", False, "190069", "60")>
    <InlineData("IPE#@§@#IPE300", False, "190070", "50")>
    <InlineData("HEA#@§@#HEA200", True, "190071", "50")>
    Public Sub DefaultsComeFromTheMatchingRowOrFallBack(Profile As String, WithoutTable As Boolean, Message As String, Projection1 As String)
        ' The tables live in the shared singleton. Removing this one makes the rule see no table
        ' and fall back to its factory values.
        Dim table = AstorRules.Instance.ReadTable("RULE_HDBoltCage_2")
        Dim tables = table.DataSet.Tables
        If WithoutTable Then tables.Remove(table)
        Dim printed As New StringWriter
        ' PrintMessage writes to Console in the stub, so capturing Console shows which message the
        ' rule chose.
        Console.SetOut(printed)
        Try
            Dim host = New Host("HDBoltCageIJ", Profile).Insert()
            Dim saved = host.Edit()
            ' The stub's string table returns each id as text, so the captured output begins with
            ' the message id itself, e.g. "190071" for the factory fallback.
            Assert.StartsWith(Message, printed.ToString())
            Assert.Equal(Projection1, saved.Items("Projection1").ToString())
        Finally
            ' Standard output is reopened with AutoFlush, so later tests still print through
            ' Console.
            Console.SetOut(New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
            ' Adding the table back in Finally keeps the shared DataSet intact for other tests,
            ' even when an assertion fails.
            If WithoutTable Then tables.Add(table)
        End Try
    End Sub

    <Fact>
    Public Sub LoadingAnOldRuleSwitchesOffCasingAndWasherPlates()
        Dim host = New Host("HDBoltCageIJ").Insert()
        HDBoltCage.Common.JOINTNAME = "HDBoltCageU"
        Dim old = host.Edit("BarCase=1", "WasherPlates=1", "TieBarType=4")
        ' Data saved at version 1 keeps its values, whichever rule loaded last.
        Assert.Equal("1", host.Edit().Items("BarCase").ToString())
        ' Version 0 marks the saved data as old, so the next Load resets BarCase and WasherPlates
        ' to 0 and TieBarType 4 to 3.
        old.Version = 0
        host.Rule.Load(old)
        Dim saved = host.Edit()
        Assert.Equal({"0", "0", "3"}, {saved.Items("BarCase").ToString(), saved.Items("WasherPlates").ToString(), saved.Items("TieBarType").ToString()})
    End Sub

    ''' <summary>Types 1 and 2 make straight bars at each level, type 3 one bent loop per level.</summary>
    <Theory>
    <InlineData(1, 12, 0)>
    <InlineData(3, 0, 3)>
    Public Sub TieBarsAtEachLevelWithOneWeldOverAll(TieBarType As Integer, Straights As Integer, Loops As Integer)
        Dim host = New Host("HDBoltCageIJ").Insert()
        host.Edit("TieBarType=" & TieBarType)
        host.Build()
        ' Type 1 gives 12 straight bars, four at each of the three levels; type 3 gives 3 polybeam
        ' loops, one per level.
        Assert.Equal(Straights, host.Created(Of FilerObject)("ReinforBeam").OfType(Of StraightBeam).Count)
        Assert.Equal(Loops, host.Created(Of FilerObject)("ReinforBeam").OfType(Of PolyBeam).Count)
        ' With tie bars, the bars are not welded one by one; a single weld takes in the whole
        ' cage.
        Dim weld = Assert.Single(host.Created(Of WeldPoint)("Weld"))
        Assert.Contains(host.Created(Of FilerObject)("ReinforBeam").First(), weld.Joined)
    End Sub

    ''' <summary>LowPlateType is a PlateConfig key: 1 one plate, 2 plates between bolts, 3 one plate
    ''' with a cut-out, 4 fixtures only.</summary>
    <Theory>
    <InlineData(1, 1, 4, 0)>
    <InlineData(2, 4, 8, 0)>
    <InlineData(3, 1, 4, 1)>
    <InlineData(4, 0, 0, 0)>
    Public Sub LowPlatesForEachPlateType(LowPlateType As Integer, Plates As Integer, Holes As Integer, Contours As Integer)
        Dim host = New Host("HDBoltCageIJ").Insert()
        host.Edit("LowPlateType=" & LowPlateType, "LowPlateFixAbove=3")
        host.Build()
        Dim made = host.Created(Of Plate)("ReinforPlate")
        Assert.Equal(Plates, made.Count)
        ' Every low plate sits at -275, which is 250 below the underside at -25.
        Assert.All(made, Sub(p) Assert.Equal(-275, p.Corners(0).Z))
        ' Each plate is holed once per bar it crosses: one plate 4 holes, four split plates 8, so
        ' each split plate spans two bars.
        Assert.Equal(Holes, host.Created(Of ConnectionHolePlate)("Hole").Count)
        Assert.Equal(Contours, host.Created(Of PlateFeatContour)("Feature").Count)
        ' One nut on each of the four bars at the plate level.
        Assert.Equal(4, host.Created(Of SpecialPart)("Nut").Where(Function(n) Host.At(n.InsertMatrix).Z < -250).Count)
    End Sub

    <Fact>
    Public Sub OriginFourWeldsTheBarsToThePlate()
        Dim host = New Host("HDBoltCageIJ").Insert()
        ' Origin 4 stops the bars at the underside, so nothing stands above the plate and one type
        ' 9 weld ties the bars to it.
        host.Edit("ProjectionOrigin=4")
        host.Build()
        Assert.All(host.Created(Of PolyBeam)("Anchor_Bolt"), Sub(b) Assert.Equal(-25, b.GetPointAtStart().Z))
        Assert.DoesNotContain(host.Created(Of SpecialPart)("Nut"), Function(n) Host.At(n.InsertMatrix).Z >= 0)
        Dim weld = Assert.Single(host.Created(Of WeldPoint)("Weld"))
        Assert.Equal(9, weld.WeldType)
        Assert.Contains(host.BasePlate, weld.Joined)
    End Sub
End Class
