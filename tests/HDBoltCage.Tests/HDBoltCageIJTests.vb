Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
Imports Xunit

Public Class HDBoltCageIJTests
    <Fact>
    Public Sub InsertAndBuildHangsTheCageBelowThePlate()
        Dim host = New Host("HDBoltCageIJ").Insert()
        host.Build()
        Dim bars = host.Created(Of PolyBeam)("Anchor_Bolt")
        Assert.Equal(4, bars.Count)
        For Each bar In bars
            Assert.True(bar.GetPointAtEnd().Z < -25)
        Next
        Assert.NotEmpty(host.Created(Of SpecialPart)("Nut").Where(Function(n) Host.At(n.InsertMatrix).Z >= 0))
        Assert.NotEmpty(host.Created(Of WeldPoint)("Weld"))
    End Sub
End Class
