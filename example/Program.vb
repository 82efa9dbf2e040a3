Imports System.Globalization
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling

''' <summary>
''' Does the host's part: a column standing on a base plate, one rule inserted on them (picks,
''' property edits through Save and Load), its cage built and every created object printed.
''' Usage: HDBoltCageExample RuleClass [Key=Value ...] [--pages]
''' </summary>
Module Program
    ''' <summary>
    ''' Returns 2 when no rule class is given or the name does not resolve, 1 when picking, the
    ''' property round trip or building throws, and 0 after the created objects are printed.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: HDBoltCageExample <RuleClass> [Key=Value ...] [--pages]")
            Return 2
        End If
        Dim column As New StraightBeam("HEA#@§@#HEA200", New Point3d(0, 0, 0), New Point3d(0, 0, 3000), Vector3d.kYAxis)
        column.WriteToDb()
        Dim basePlate As New Plate(New Plane(New Point3d(0, 0, 0), Vector3d.kXAxis, Vector3d.kYAxis), New Point3d(0, 0, 0), 400, 400)
        basePlate.Thickness = 25
        basePlate.Portioning = 0
        basePlate.WriteToDb()

        ' The class name is looked up in the HDBoltCage namespace of the assembly that holds
        ' BoltGroup, so "HDBoltCageIJTri" becomes "HDBoltCage.HDBoltCageIJTri"; an unknown name
        ' gives Nothing rather than an exception.
        Dim ruleType As Type = GetType(HDBoltCage.BoltGroup).Assembly.GetType("HDBoltCage." & args(0))
        If ruleType Is Nothing Then
            Console.WriteLine("no rule class " & args(0))
            Return 2
        End If
        Dim rule As IRule = CType(Activator.CreateInstance(ruleType), IRule)
        Dim joint As New Joint(rule)
        ' The id must be set before Query, because the rule opens its joint by this id to store
        ' the inputs and later to read them back in CreateObjects.
        rule.JointId = joint.ObjectId
        Try
            rule.Query(New ScriptedUI(column, basePlate))
            ' Only arguments containing "=" count as edits, so "--pages" is skipped here.
            Dim edits = args.Skip(1).Where(Function(a) a.Contains("="c)).ToList()
            If edits.Count > 0 Then
                ' Save fills the filer with every value Query produced, the edits then overwrite
                ' by key, and Load reads everything back, so keys not named on the command line
                ' keep their queried values.
                Dim filer As New KeyFiler
                rule.Save(filer)
                For Each edit In edits
                    ' The split is at the first "=", so "Rotation=45" sets key "Rotation" to the
                    ' text "45". Load's conversions turn that text into the field's type, and a
                    ' key that Save did not write is never read.
                    filer.Items(edit.Substring(0, edit.IndexOf("="c))) = edit.Substring(edit.IndexOf("="c) + 1)
                Next
                rule.Load(filer)
            End If
            rule.CreateObjects()
        Catch ex As Exception
            Console.WriteLine("stopped: " & ex.Message)
            Return 1
        End Try

        ' Created objects are keyed to their transfer ids, and the two inputs are added by name,
        ' so holes and welds can print the parts they touch.
        Dim ids = joint.CreatedObjects.ToDictionary(Function(c) c.CreatedObject, Function(c) c.JointTransferId)
        ids(column) = "column"
        ids(basePlate) = "base plate"
        Console.WriteLine($"{args(0)}: {joint.CreatedObjects.Count} objects")
        For Each info In joint.CreatedObjects
            Console.WriteLine($"{info.JointTransferId,-16} {Describe(info.CreatedObject, ids)}")
        Next
        If args.Contains("--pages") Then
            Dim pages As New PageRecorder
            rule.GetRulePages(pages)
            ' Starting at -1 makes the first control always print a page header, and because
            ' OrderBy is stable, controls keep their recorded order within a page.
            Dim page As Integer = -1
            For Each c In pages.Controls.OrderBy(Function(x) x.Page)
                If c.Page <> page Then
                    page = c.Page
                    Console.WriteLine($"page {pages.Pages(page)}")
                End If
                Console.WriteLine($"  {c.Key,-20} {c.Prompt,-8} {c.Kind}")
            Next
        End If
        Return 0
    End Function

    Private Function Describe(o As FilerObject, ids As Dictionary(Of FilerObject, String)) As String
        ' The first Case that is true wins, so PolyBeam and BentBeam must stay ahead of the
        ' general Beam case to keep their own formats.
        Select Case True
            Case TypeOf o Is PolyBeam
                Dim curves As Curve3d() = Nothing
                CType(o, PolyBeam).Polyline.GetCurves(curves)
                ' AdLine segments print as "line" and every other curve kind prints as "arc".
                Return $"PolyBeam {CType(o, PolyBeam).ProfName}: " & String.Join(" ", curves.Select(Function(c) If(c.GetType() = Curve3d.EntityType.AdLine, "line ", "arc ") & Pt(StartOf(c)) & "-" & Pt(EndOf(c))))
            Case TypeOf o Is BentBeam
                Dim b = CType(o, BentBeam)
                Return $"BentBeam {b.ProfName}: {Pt(b.GetPointAtStart())} via {Pt(b.PointOnArc)} to {Pt(b.GetPointAtEnd())}"
            Case TypeOf o Is Beam
                Dim b = CType(o, Beam)
                Return $"{o.GetType().Name} {b.ProfName}: {Pt(b.GetPointAtStart())} to {Pt(b.GetPointAtEnd())}"
            Case TypeOf o Is Plate
                Dim p = CType(o, Plate)
                Return $"Plate t={p.Thickness}: " & String.Join(" ", p.Corners.Select(AddressOf Pt))
            Case TypeOf o Is ConnectionHolePlate
                Dim h = CType(o, ConnectionHolePlate)
                ' The hole's plate must be the base plate or a created object; otherwise this
                ' lookup throws.
                Return $"Hole d={h.Hole.Diameter} at {Pt(Origin(h.CS))} in {ids(h.Plate)}"
            Case TypeOf o Is SpecialPart
                Dim s = CType(o, SpecialPart)
                Dim at As New Point3d, x As New Vector3d, y As New Vector3d, z As New Vector3d
                s.InsertMatrix.GetCoordSystem(at, x, y, z)
                ' The stacking value is the insert matrix's z axis, shown as the point origin plus
                ' z.
                Return $"SpecialPart block {s.Block.Handle} at {Pt(at)} stacking {Pt(New Point3d(0, 0, 0) + z)}"
            Case TypeOf o Is WeldPoint
                Dim w = CType(o, WeldPoint)
                ' Joined objects with no entry in ids print by their type name.
                Return $"Weld type {w.WeldType} size {w.Thickness} at {Pt(w.Point)} joins " & String.Join(", ", w.Joined.Select(Function(j) If(ids.ContainsKey(j), ids(j), j.GetType().Name)))
            Case Else
                Return o.GetType().Name
        End Select
    End Function

    Private Function Origin(m As Matrix3d) As Point3d
        Dim at As New Point3d, x As New Vector3d, y As New Vector3d, z As New Vector3d
        m.GetCoordSystem(at, x, y, z)
        Return at
    End Function

    ''' <summary>
    ''' The result of HasStartPoint is not checked, so a curve without a start point yields the
    ''' point as constructed; EndOf behaves the same way.
    ''' </summary>
    Private Function StartOf(c As Curve3d) As Point3d
        Dim p As New Point3d
        c.HasStartPoint(p)
        Return p
    End Function

    Private Function EndOf(c As Curve3d) As Point3d
        Dim p As New Point3d
        c.HasEndPoint(p)
        Return p
    End Function

    Private Function Pt(p As Point3d) As String
        ' Invariant culture with "0.#" gives one decimal at most, so (12.34, 0, -5) prints as
        ' "(12.3,0,-5)" on any locale.
        Return String.Format(CultureInfo.InvariantCulture, "({0:0.#},{1:0.#},{2:0.#})", p.X, p.Y, p.Z)
    End Function
End Module
