' Holds shared constants and helpers for the HDBoltCage joint: rule table names, role strings for
' created objects, conversions between Advance Steel and AutoCAD points, projection arithmetic,
' reads from Advance Steel rule database tables, tie bar creation, and an interactive two-step
' selection. The one-name shape-restriction overload filters on the module field JOINTNAME, so
' that field must be set before it is called; the other overload takes the joint name as an
' argument. Nut and washer height comes from the sub-keys of a plate fixing row, each looked up in
' a nut or washer table. CreateTieBars drives TieBeamsByCorners, tags results with c_Role_Ties,
' and advances a caller-owned tie counter.
Imports ASConstruction = Autodesk.AdvanceSteel.ConstructionTypes
Imports ASGeometry = Autodesk.AdvanceSteel.Geometry
Imports ASM = Autodesk.AutoCAD.Geometry
Imports ASDB = Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstorRules
Imports ACDB = Autodesk.AutoCAD.DatabaseServices
Imports ASCADLink = Autodesk.AdvanceSteel.CADLinkAddOns
Imports CAD = Autodesk.AdvanceSteel.CADAccess
Imports Enums = HDBoltCage.Enums
Imports System.Windows.Interop
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports Autodesk.AdvanceSteel.DotNetRoots

Public Module Common
    Public Const C_IJOINTNAME_PRIMARY As String = "HDBoltCage"

    ''' <summary>
    ''' The original name of the joint to establish table lookups against
    ''' </summary>
    Public JOINTNAME As String

    ''' <summary>
    ''' The numbered table names are the root name with a suffix from 1 to 11.
    ''' </summary>
    Public Const c_IRULETABLENAMEROOT As String = "RULE_HDBoltCage"
    Public Const c_IRULETABLENAME1 As String = "RULE_HDBoltCage_1"
    Public Const c_IRULETABLENAME2 As String = "RULE_HDBoltCage_2"
    Public Const c_IRULETABLENAME3 As String = "RULE_HDBoltCage_3"
    Public Const c_IRULETABLENAME4 As String = "RULE_HDBoltCage_4"
    Public Const c_IRULETABLENAME5 As String = "RULE_HDBoltCage_5"
    Public Const c_IRULETABLENAME6 As String = "RULE_HDBoltCage_6"
    Public Const c_IRULETABLENAME7 As String = "RULE_HDBoltCage_7"
    Public Const c_IRULETABLENAME8 As String = "RULE_HDBoltCage_8"
    Public Const c_IRULETABLENAME9 As String = "RULE_HDBoltCage_9"
    Public Const c_IRULETABLENAME10 As String = "RULE_HDBoltCage_10"
    Public Const c_IRULETABLENAME11 As String = "RULE_HDBoltCage_11"

    ''' <summary>
    ''' Visual Basic string literals do not treat the backslash as an escape, so this value holds
    ''' two backslash characters between the hive and the key name.
    ''' </summary>
    Public Const c_MachineEnvironment As String = "HKEY_LOCAL_MACHINE\\Environment"

    ''' <summary>
    ''' Namiing for Nuts washers
    ''' </summary>
    ''' <remarks>
    ''' Retained for reference
    ''' </remarks>
    Public Const c_Role_Nut_Washer As String = "Nut"

    ''' <summary>
    ''' Naming for the original automation had this as ref plate
    ''' Now needs to be called Anchor_Bolt to interface with the installation joint
    ''' </summary>
    Public Const c_Role_Bolts As String = "Anchor_Bolt"

    ''' <summary>
    ''' These role strings are assigned to created objects; CreateTieBars passes c_Role_Ties to
    ''' every tie it creates.
    ''' </summary>
    Public Const c_Role_Ties As String = "ReinforBeam"

    Public Const c_Role_RefPlate As String = "ReinforPlate"

    Public Const c_Role_BoltCasing As String = "AnchorBeam"

    ''' <summary>
    ''' Groups a hole's diameter, arranger, type and drill points so one hole pattern can be passed
    ''' around as a single value.
    ''' </summary>
    Public Structure HoleData
        Public Diameter As Double
        Public HoleArranger As Autodesk.AdvanceSteel.Arrangement.Arranger
        Public HoleType As Autodesk.AdvanceSteel.Contours.Hole.eHoleType
        Public DrillPoints As List(Of ASGeometry.Point3d)
    End Structure
    ''' <summary>
    ''' Split with ToCharArray splits on each of the characters '#', '@' and '§' separately, so the
    ''' full marker yields empty entries between its characters; for "Class#@§@#Name" the parts are
    ''' "Class", four empty strings and "Name", and First returns "Class". With no marker, the whole
    ''' string is returned.
    ''' </summary>
    Function GetProfileClass(FullProfileName As String) As String
        Dim seperator As String = "#@§@#"
        Dim NameParts() As String
        NameParts = FullProfileName.Split(seperator.ToCharArray)
        Return NameParts.First
    End Function


    ''' <summary>
    ''' Uses the same character split as GetProfileClass but takes the last part, so
    ''' "Class#@§@#Name" returns "Name".
    ''' </summary>
    Function GetProfileName(FullProfileName As String) As String
        Dim seperator As String = "#@§@#"
        Dim NameParts() As String
        NameParts = FullProfileName.Split(seperator.ToCharArray)
        Return NameParts.Last
    End Function
    ''' <summary>
    ''' Both converters build a new point from the x, y and z components, with no transformation
    ''' applied.
    ''' </summary>
    Public Function GetAcadPointFromASPoint(passedPoint As ASGeometry.Point3d) As ASM.Point3d
        Dim MyPoint As New ASM.Point3d(passedPoint.x, passedPoint.y, passedPoint.z)
        Return MyPoint
    End Function

    Public Function GetASPointFromAcadPoint(passedPoint As ASM.Point3d) As ASGeometry.Point3d
        Dim MyPoint As New ASGeometry.Point3d(passedPoint.X, passedPoint.Y, passedPoint.Z)
        Return MyPoint
    End Function

    ''' <summary>
    ''' Turns a projection measured against the chosen reference into one measured from under the
    ''' base plate. With Projection 100, BpThkPlusNuts 40 and Grout 30, Proj_TON and Proj_TOBP give
    ''' 140, Proj_USBP gives 100 and Proj_TOC gives 70. Proj_FO_Welded and unlisted values leave the
    ''' result at 0.
    ''' </summary>
    Public Function GetProjectionFromUBP(ProjType As Enums.eHDProjectionType, Projection As Double, BpThkPlusNuts As Double,
                                         Grout As Double) As Double
        Dim returnProjection As Double = 0
        Select Case ProjType
            Case Enums.eHDProjectionType.Proj_TON
                returnProjection = BpThkPlusNuts + Projection
            Case Enums.eHDProjectionType.Proj_USBP
                returnProjection = Projection
            Case Enums.eHDProjectionType.Proj_TOBP
                returnProjection = Projection + BpThkPlusNuts
            Case Enums.eHDProjectionType.Proj_TOC
                returnProjection = Projection - Grout
            Case Enums.eHDProjectionType.Proj_FO_Welded
        End Select
        Return returnProjection
    End Function


    ''' <summary>
    ''' Trys to get a optional table and returns a filtered list of shapes from a passed list of default shapes.
    ''' </summary>
    Public Function GetJointsGUIAllowedShapeRestriction(JointControlName As String, DefaultList As List(Of String)) As String()
        ' Reads the rows for the module field JOINTNAME and the given control from the optional
        ' JointsGUIAllowedSections table. If the table is missing or no row matches, the default
        ' list is returned, which may itself be empty.
        Dim RetList As New List(Of String)
        If ASDB.Instance.TableExist("JointsGUIAllowedSections") Then
            ' Doubling single quotes keeps names that contain an apostrophe valid inside the
            ' DataTable.Select filter expression.
            Dim AllRows As DataRow() = ASDB.Instance.ReadTable("JointsGUIAllowedSections").Select(
                                                                              "JointName = '" & Replace(JOINTNAME, "'", "''") &
                                                                              "' AND JointControl = '" &
                                                                              Replace(JointControlName, "'", "''") & "'")
            If AllRows.Length > 0 Then
                For Each MyRow As DataRow In AllRows
                    RetList.Add(MyRow("AllowedSection").ToString)
                Next
            End If
        End If
        If RetList.Count = 0 Then RetList.AddRange(DefaultList)
        Return RetList.ToArray
    End Function


    ''' <summary>
    ''' Returns Nothing when the table does not exist, so callers must check before using the
    ''' result.
    ''' </summary>
    Public Function GetDatabaseData(TableName As String) As DataTable
        Dim ReturnData As DataTable = Nothing
        If ASDB.Instance.TableExist(TableName) Then
            ReturnData = ASDB.Instance.ReadTable(TableName)
        End If
        Return ReturnData
    End Function


    ''' <summary>
    ''' A PlateFixture of zero or less returns 0. Otherwise the matching fixing row's SubKeys, a
    ''' comma-separated list of integers, is walked, and each key's Offset is added. Keys of 500 or
    ''' more come from NutData and lower keys from WasherData. SubKeys "12,501,501" sums washer 12
    ''' once and nut 501 twice.
    ''' </summary>
    Public Function GetNutsWasherHeight(PlateFixture As Integer, PlateFixings As DataTable, NutData As DataTable, WasherData As DataTable) As Double
        Dim NutHeights As Double = 0
        If PlateFixture > 0 Then
            ' First throws if no fixing row has this key, and Integer.Parse on the next line
            ' throws on a blank or non-numeric sub-key.
            Dim FixingStrings() As String = PlateFixings.AsEnumerable().Where(Function(myRow) myRow.Field(Of Integer)("Key") = PlateFixture).Select(Function(myRow) myRow).First.Item("SubKeys").ToString.Split(","c)
            Dim FixingNumbers As List(Of Integer) = FixingStrings.Select(Function(s) Integer.Parse(s)).ToList
            Dim AddToBoltLength As Double
            For Each CheckNo As Integer In FixingNumbers
                AddToBoltLength = 0
                If CheckNo >= 500 Then
                    AddToBoltLength = Convert.ToDouble(NutData.AsEnumerable().Where(Function(myRow) myRow.Field(Of Integer)("Key") = CheckNo).Select(Function(myRow) myRow).First.Item("Offset"))
                Else
                    AddToBoltLength = Convert.ToDouble(WasherData.AsEnumerable().Where(Function(myRow) myRow.Field(Of Integer)("Key") = CheckNo).Select(Function(myRow) myRow).First.Item("Offset"))
                End If
                NutHeights += AddToBoltLength
            Next
        End If
        Return NutHeights
    End Function

    ''' <summary>
    ''' Same lookup as the overload above, except that the joint name is passed in instead of being
    ''' read from JOINTNAME. ASDB is an alias for the same AstorRules type.
    ''' </summary>
    Public Function GetJointsGUIAllowedShapeRestriction(JointName As String, JointControlName As String, DefaultList As List(Of String)) As String()
        Dim RetList As New List(Of String)
        If Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstorRules.Instance.TableExist("JointsGUIAllowedSections") Then
            Dim AllRows As DataRow() = Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstorRules.Instance.ReadTable(
                                                                              "JointsGUIAllowedSections").Select(
                                                                              "JointName = '" & Replace(JointName, "'", "''") &
                                                                              "' AND JointControl = '" &
                                                                              Replace(JointControlName, "'", "''") & "'")
            If AllRows.Length > 0 Then
                For Each MyRow As DataRow In AllRows
                    RetList.Add(MyRow("AllowedSection").ToString)
                Next
            End If
        End If
        If RetList.Count = 0 Then RetList.AddRange(DefaultList)
        Return RetList.ToArray
    End Function
    ''' <summary>
    ''' Feeds the points to TieBeamsByCorners in order, optionally repeating the first to close the
    ''' shape, then builds either separate straight beams or one poly beam. Created object
    ''' information accumulates in arrCOI. TieCOunt rises by one per call, however many straights
    ''' are made.
    ''' </summary>
    Public Function CreateTieBars(TieBarProfile As String, TieBarPoints As List(Of ASGeometry.Point3d),
                               BendRadius As Double, Offset As Double, DoubleUpFirstPoint As Boolean,
                               CreateAsStriaghts As Boolean, EdgeOffset As Double,
                               ByRef arrCOI As List(Of ASConstruction.CreatedObjectInformation), ByRef TieCOunt As Integer,
                               Optional ForceCirclePoly As Boolean = False, Optional CentrePoint As ASGeometry.Point3d = Nothing) As List(Of CAD.FilerObject)
        Dim returnlist As New List(Of CAD.FilerObject)
        Dim CurTie As TieBeamsByCorners = New TieBeamsByCorners(TieBarProfile)

        For i = 0 To TieBarPoints.Count - 1
            CurTie.AddNextPoint = TieBarPoints.Item(i)
        Next
        ' Item(0) throws on an empty point list when DoubleUpFirstPoint is set.
        If DoubleUpFirstPoint Then CurTie.AddNextPoint = TieBarPoints.Item(0)
        ' With fewer than two points nothing is built, an empty list is returned and TieCOunt is
        ' left unchanged.
        If CurTie.PointCount >= 2 Then
            CurTie.BendRadius = BendRadius
            ' BendRadius and the offset are set before geometry is initialised. The circular path
            ' uses OffSetCirclcular and the centre point, and the other path uses OffSet.
            Select Case ForceCirclePoly
                Case True
                    CurTie.OffSetCirclcular = Offset
                    CurTie.InitialiseGeometryAsCircle(CentrePoint)
                Case Else
                    CurTie.OffSet = Offset
                    CurTie.InitialiseGeometry()
            End Select
            Select Case CreateAsStriaghts
                Case True
                    CurTie.Create(arrCOI, returnlist, c_Role_Ties, TieCOunt, EdgeOffset)
                Case Else
                    Dim CurPBTie As PolyBeam = Nothing
                    CurTie.Create(arrCOI, CurPBTie, c_Role_Ties, TieCOunt, ForceCirclePoly)
                    ' Only a poly beam that Create actually produced is added to the result.
                    If Not IsNothing(CurPBTie) Then returnlist.Add(CurPBTie)
            End Select
            TieCOunt += 1
        End If
        Return returnlist
    End Function

    ''' <summary>
    ''' Extends Install joint but have same function as in Trim Joint
    ''' </summary>
    Public Function SelectQueryForBasePlate(ByRef UI As ASConstruction.IUI) As IEnumerable(Of CAD.FilerObject)

        Dim result As IEnumerable(Of CAD.FilerObject) = {}
        Dim error1 As ASConstruction.eUIErrorCodes = Nothing
        ' The first prompt selects the column. A cancel here throws before the base plate prompt
        ' is shown.
        Dim arrSelectedColumns = UI.SelectObjects(163, error1)
        If error1 = ASConstruction.eUIErrorCodes.eCancel OrElse error1 = ASConstruction.eUIErrorCodes.eRTCancel Then _
           Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(SteelErections.L.Index("IDS_GUI_Direct_Selection")))

        Dim error2 As ASConstruction.eUIErrorCodes = Nothing
        Dim arrSelectedBasePlates = UI.SelectObjects(30287, error2)
        ' Both cancel codes raise the same localized direct-selection message, so callers cannot
        ' tell which prompt was cancelled.
        If error2 = ASConstruction.eUIErrorCodes.eCancel OrElse error2 = ASConstruction.eUIErrorCodes.eRTCancel Then _
           Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(SteelErections.L.Index("IDS_GUI_Direct_Selection")))

        ' The column is at index 0 and the base plate at index 1. An empty selection that was not
        ' cancelled makes First throw.
        result = {arrSelectedColumns.First, arrSelectedBasePlates.First}

        Return result
    End Function
End Module
