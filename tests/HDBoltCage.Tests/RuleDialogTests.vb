Imports System.IO

''' <summary>What every rule owes the host: a cancelled pick stops the insert with the rule's message,
''' Save and Load keep every value under its key, and each page control edits a saved key.</summary>
Public Class RuleDialogTests
    Public Shared ReadOnly Rules As TheoryData(Of String, Integer) = New TheoryData(Of String, Integer) From {
        {"HDBoltCageU", 4}, {"HDBoltCageUCircular", 4}, {"HDBoltCageIJ", 5}, {"HDBoltCageIJCircular", 5},
        {"HDBoltCageIJTri", 5}, {"HDBoltCageIPlate", 5}, {"HDBoltCageIPlateCircular", 5}, {"HDBoltCageIPlateTri", 5},
        {"HDBoltCageJFlat", 5}, {"HDBoltCageJFlatCircular", 5}, {"HDBoltCageJFlatTri", 5}}

    <Theory>
    <MemberData(NameOf(Rules))>
    Public Sub ACancelledPickStopsTheInsert(RuleClass As String, Pages As Integer)
        ' The column is picked and the plate pick cancelled, then the column pick itself.
        Dim host As New Host(RuleClass)
        For Each ui In {New ScriptedUI(host.Column), New ScriptedUI()}
            Assert.Equal("190060", Assert.ThrowsAny(Of Exception)(Sub() host.Rule.Query(ui)).Message)
        Next
        Assert.Empty(host.Joint.InputObjects)
    End Sub

    <Theory>
    <MemberData(NameOf(Rules))>
    Public Sub SaveThenLoadKeepsEveryValue(RuleClass As String, Pages As Integer)
        Dim saved = New Host(RuleClass).Insert().Edit()
        ' A different value under every key, so a value read or written under another key shows.
        ' The shape type is left: Load forces it to the shapes the rule builds.
        Dim keys = saved.Items.Keys.Where(Function(k) k <> "BoltShapeType").ToList()
        For i = 0 To keys.Count - 1
            Dim v = saved.Items(keys(i))
            saved.Items(keys(i)) = If(TypeOf v Is String, CObj("v" & i), If(TypeOf v Is Double, CObj(i + 0.5), CObj(i)))
        Next
        ' The first Load of a session keeps them too: the data was saved at version 1.
        HDBoltCage.Common.JOINTNAME = Nothing
        Dim fresh = New Host(RuleClass).Rule
        fresh.Load(saved)
        Dim again As New KeyFiler
        fresh.Save(again)
        Assert.Equal(saved.Items, again.Items)
    End Sub

    <Theory>
    <MemberData(NameOf(Rules))>
    Public Sub AFailedBuildSaysSo(RuleClass As String, Pages As Integer)
        Dim host = New Host(RuleClass).Insert()
        host.Edit("BoltConfig=99")
        Dim printed As New StringWriter
        Console.SetOut(printed)
        Try
            host.Build()
        Finally
            Console.SetOut(New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
        End Try
        Assert.StartsWith("Error/Exception Create Objects - ", printed.ToString())
    End Sub

    <Theory>
    <MemberData(NameOf(Rules))>
    Public Sub EveryPageControlEditsASavedKey(RuleClass As String, Pages As Integer)
        Dim host = New Host(RuleClass).Insert()
        Dim saved = host.Edit()
        Dim recorder As New PageRecorder
        host.Rule.GetRulePages(recorder)
        Assert.Equal(Pages, recorder.Pages.Count)
        Assert.All(Enumerable.Range(0, Pages), Sub(p) Assert.Contains(recorder.Controls, Function(c) c.Page = p))
        Assert.All(recorder.Controls, Sub(c) Assert.True(saved.Items.ContainsKey(c.Key), c.Key))
        Assert.Equal(recorder.Controls.Count, recorder.Controls.Select(Function(c) c.Prompt).Distinct().Count())
    End Sub
End Class
