' Builds a triangular cage of anchor bolts where a column's axis meets its base plate, with
' optional nuts, washers, tie bars, lower plates, washer plates, casings and welds. Query takes
' the column and the plate from the user and records the column profile name and plate thickness.
' It then fills every other setting from a matching rule table row, from a row commented Default,
' or from hard-coded values. Save and Load move the settings through the filer under string keys
' that GetRulePages also binds to dialog controls and LoadValuesFromRow reads as table columns, so
' a key renamed in one place must be renamed in all of them. CreateObjects reads these fields and
' the bolt, nut, washer, fixture and plate configuration tables, builds the bolts with HDCreator,
' places the other parts on point sets it returns at stepped depth offsets, and hands every
' created part to the joint.
Imports Autodesk.AdvanceSteel
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.CADLink
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.DotNetRoots
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports Autodesk.AdvanceSteel.DotNetRoots.Units
Imports Autodesk.AdvanceSteel.Profiles
Imports Autodesk.AdvanceSteel.Arrangement
Imports Autodesk.AdvanceSteel.Contours
Imports Autodesk.AdvanceSteel.Connection
Imports System.Runtime.InteropServices

''' <summary>
''' Query and loadDefaultValues fill the public fields below, Save and Load persist them,
''' GetRulePages binds dialog controls to them by key, and CreateObjects reads them to build the
''' parts.
''' </summary>
Public Class HDBoltCageIPlateTri
    Implements IRule

    ''' <summary>
    ''' Backs JointId; Query and CreateObjects both open the joint through it, so it has to be set
    ''' before either of them runs.
    ''' </summary>
    Private mJointID As ObjectId = Nothing
    ''' <summary>
    ''' The column profile name and the base plate thickness come from the selected objects, not
    ''' from the dialog; Query and CreateObjects both refresh them, and loadDefaultValues matches
    ''' table rows against them.
    ''' </summary>
    Public m_sColumnName As String
    Public m_dBasePlateThickness As Double
    Public m_iInsertPlane As Integer
    ''' <summary>
    ''' Key into the RULE_HDBoltCage_BoltConfig table; CreateObjects takes the bolt profile,
    ''' material, hole clearance and bend radius from the row with this key, and stops the build
    ''' with a message if no row has it.
    ''' </summary>
    Public m_iBoltConfig As Integer
    Public m_iBoltShapeType As Integer
    Public m_iBoltArranger As Integer
    ''' <summary>
    ''' Compared with eHDProjectionType values; it decides whether the upper fixture height counts
    ''' toward the projection and which kind of weld is made at the end.
    ''' </summary>
    Public m_iProjectOrigin As Integer
    Public m_dProjection1 As Double
    Public m_dProjection2 As Double
    Public m_dProjection3 As Double
    Public m_dGrout As Double
    ''' <summary>
    ''' Depth below the grout; CreateObjects adds m_dGrout to it before passing it as
    ''' EmbedmentFromUBP, so 300 with 30 of grout gives 330.
    ''' </summary>
    Public m_dEmbedment As Double
    Public m_sThreadNote As String
    Public m_dRotation As Double
    Public m_dXOffset As Double
    Public m_dYOffset As Double
    ''' <summary>
    ''' Overwritten from the bolt configuration row on every CreateObjects run, so the value saved
    ''' afterwards is the profile of the last build, whatever was stored before.
    ''' </summary>
    Public m_sBoltProfile As String
    Public m_dCentersDX As Double
    Public m_dCentersDY As Double
    ''' <summary>
    ''' Bolt counts in the two cage directions; when either of them is 1, tie bars are created with
    ''' their bIsGreaterThenOne argument False.
    ''' </summary>
    Public m_iCentersNX As Integer
    Public m_iCentersNY As Integer
    ''' <summary>
    ''' Any non-zero value means true: CreateObjects converts it through Int16 to Boolean for
    ''' IgnoreInnerBolts.
    ''' </summary>
    Public m_iIgnoreInner As Integer
    Public m_iWasherPlates As Integer
    Public m_dWasherThickness As Double
    Public m_dWasherWidth As Double
    ''' <summary>
    ''' Spacing strings, together with the tie bar and lower plate ones, are parsed by
    ''' Strings.GetSpacings into distances; each distance is a step down from the previous level,
    ''' not an absolute depth.
    ''' </summary>
    Public m_sWasherPlateCenters As String
    Public m_iWasherPlateFixtureAbove As Integer
    Public m_iWasherPlateFixtureBelow As Integer
    Public m_sCasingProfile As String
    Public m_iBarCase As Integer
    Public m_sTieBarProfile As String
    Public m_sTieBarCenters As String
    ''' <summary>
    ''' Value 0 makes no tie bars and values 1 to 3 pick a tie bar variant in CreateObjects; any
    ''' other value also makes none. Load turns 4 from old data into 3.
    ''' </summary>
    Public m_iTieBarType As Integer
    Public m_iPlateFixtureAbove As Integer
    Public m_iPlateFixtureBelow As Integer
    ''' <summary>
    ''' Key into RULE_HDBoltCage_PlateConfig; the kind of plate actually built comes from that row's
    ''' PlateType column, not from this number.
    ''' </summary>
    Public m_iLowPlateType As Integer
    Public m_iLowPlateFixtureAbove As Integer
    Public m_iLowPlateFixtureBelow As Integer
    Public m_sLowPlateFixCenters As String

    ''' <summary>
    ''' Asks for the column first and then the base plate; a selection whose status is not eNoError
    ''' stops the query with a message read from the GUI resource table.
    ''' </summary>
    Public Sub Query(UI As IUI) Implements IRule.Query


        Dim status_column As eUIErrorCodes
        Dim obColumn() As FilerObject = UI.SelectObjects(eFilterType.kBeam, status_column)
        If (status_column = eUIErrorCodes.eNoError) = False Then
            Throw New InvalidOperationException(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190060))
        End If

        Dim status_plate As eUIErrorCodes
        Dim obPlate() As FilerObject = UI.SelectObjects(eFilterType.kPlateBase, status_plate)
        If (status_plate = eUIErrorCodes.eNoError) = False Then
            Throw New InvalidOperationException(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190060))
        End If

        ' Only the first object of each selection is kept, so extra selected beams or plates are
        ' ignored.
        Dim t = New FilerObject() {obColumn(0), obPlate(0)}
        Dim numInputs As Integer = t.Count

        If numInputs = 2 Then
            ' Both values must be set before loadDefaultValues runs below, because its row
            ' matching compares against them; the CType casts throw if the selected objects are
            ' not a StraightBeam and a Plate.
            m_sColumnName = CType(obColumn(0), StraightBeam).ProfName.ToString
            m_dBasePlateThickness = CType(obPlate(0), Plate).Thickness
            Dim myIJoint As IJoint = TryCast(
                DatabaseManager.Open(JointId),
                IJoint)
            If Not IsNothing(myIJoint) Then
                ' The second array holds one 1 per input, {1, 1} for the two inputs here.
                myIJoint.SetInputObjects(t, Enumerable.Repeat(1, t.Count).ToArray())
            End If
        Else
            Throw New InvalidOperationException(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190046))
        End If

        ' Runs after the inputs are stored, so the defaults are chosen for this column and plate;
        ' it sets every setting except the column name and the plate thickness.
        loadDefaultValues()

    End Sub

    Public Sub Save(Filer As Autodesk.AdvanceSteel.ConstructionTypes.IFiler) Implements IRule.Save
        ' Version 1 marks data written with the full key set; Load applies its upgrade only to
        ' data whose version is below 1.
        Filer.WriteVersion(1)
        ' Each key must match the key read in Load, the property name bound in GetRulePages and,
        ' for table defaults, the column read in LoadValuesFromRow; some keys differ from their
        ' field names, such as ThreadLength1 for m_sThreadNote and BarCasing for m_sCasingProfile.
        Filer.WriteItem(m_sColumnName, "ColumnName")
        Filer.WriteItem(m_dBasePlateThickness, "BaseThick")
        Filer.WriteItem(m_iInsertPlane, "InsertPlane")
        Filer.WriteItem(m_iBoltConfig, "BoltConfig")
        Filer.WriteItem(m_iProjectOrigin, "ProjectionOrigin")
        Filer.WriteItem(m_iBoltShapeType, "BoltShapeType")
        Filer.WriteItem(m_iBoltArranger, "BoltArranger")
        Filer.WriteItem(m_dProjection1, "Projection1")
        Filer.WriteItem(m_dProjection2, "Projection2")
        Filer.WriteItem(m_dProjection3, "Projection3")
        Filer.WriteItem(m_dGrout, "GroutThickness")
        Filer.WriteItem(m_dEmbedment, "Embedment")
        Filer.WriteItem(m_sThreadNote, "ThreadLength1")
        Filer.WriteItem(m_dRotation, "Rotation")
        Filer.WriteItem(m_dXOffset, "XOffset")
        Filer.WriteItem(m_dYOffset, "YOffset")
        Filer.WriteItem(m_sBoltProfile, "BoltProfile")
        Filer.WriteItem(m_dCentersDX, "CentersDX")
        Filer.WriteItem(m_dCentersDY, "CentersDY")
        Filer.WriteItem(m_iCentersNX, "CentersNX")
        Filer.WriteItem(m_iCentersNY, "CentersNY")
        Filer.WriteItem(m_iIgnoreInner, "IgnoreInner")
        Filer.WriteItem(m_sTieBarProfile, "TieBarProfile")
        Filer.WriteItem(m_sTieBarCenters, "TieBarCenters")
        Filer.WriteItem(m_iTieBarType, "TieBarType")
        Filer.WriteItem(m_iWasherPlates, "WasherPlates")
        Filer.WriteItem(m_dWasherThickness, "WasherThickness")
        Filer.WriteItem(m_dWasherWidth, "WasherWidth")
        Filer.WriteItem(m_sWasherPlateCenters, "WasherPlateCenters")
        Filer.WriteItem(m_iWasherPlateFixtureAbove, "WasherPlateFixAbove")
        Filer.WriteItem(m_iWasherPlateFixtureBelow, "WasherPlateFixBelow")
        Filer.WriteItem(m_sCasingProfile, "BarCasing")
        Filer.WriteItem(m_iBarCase, "BarCase")
        Filer.WriteItem(m_iPlateFixtureAbove, "PlateFixAbove")
        Filer.WriteItem(m_iPlateFixtureBelow, "PlateFixBelow")
        Filer.WriteItem(m_iLowPlateType, "LowPlateType")
        Filer.WriteItem(m_iLowPlateFixtureAbove, "LowPlateFixAbove")
        Filer.WriteItem(m_iLowPlateFixtureBelow, "LowPlateFixBelow")
        Filer.WriteItem(m_sLowPlateFixCenters, "LowPlateCenters")
    End Sub

    Public Sub Load(Filer As Autodesk.AdvanceSteel.ConstructionTypes.IFiler) Implements IRule.Load
        ' Written into a shared Common field on every load, before any item is read.
        Common.JOINTNAME = "HDBoltCageIPlateTri"

        ' For data saved before version 1, the block after the reads overrides several loaded
        ' settings.
        Dim ver As Integer = Filer.ReadVersion()

        ' Items are read by key, so their order need not follow Save. Numbers and the column name
        ' go through Convert, which turns a Nothing item into 0 or an empty string.
        m_sColumnName = Convert.ToString(Filer.ReadItem("ColumnName"))
        m_dBasePlateThickness = Convert.ToDouble(Filer.ReadItem("BaseThick"))
        m_iInsertPlane = Convert.ToInt32(Filer.ReadItem("InsertPlane"))
        m_iBoltConfig = Convert.ToInt32(Filer.ReadItem("BoltConfig"))
        m_iProjectOrigin = Convert.ToInt32(Filer.ReadItem("ProjectionOrigin"))
        m_iBoltShapeType = Convert.ToInt32(Filer.ReadItem("BoltShapeType"))
        m_iBoltArranger = Convert.ToInt32(Filer.ReadItem("BoltArranger"))
        m_dProjection1 = Convert.ToDouble(Filer.ReadItem("Projection1"))
        m_dProjection2 = Convert.ToDouble(Filer.ReadItem("Projection2"))
        m_dProjection3 = Convert.ToDouble(Filer.ReadItem("Projection3"))
        m_dGrout = Convert.ToDouble(Filer.ReadItem("GroutThickness"))
        m_dEmbedment = Convert.ToDouble(Filer.ReadItem("Embedment"))
        m_sThreadNote = Convert.ToString(Filer.ReadItem("ThreadLength1"))
        m_dRotation = Convert.ToDouble(Filer.ReadItem("Rotation"))
        m_dXOffset = Convert.ToDouble(Filer.ReadItem("XOffset"))
        m_dYOffset = Convert.ToDouble(Filer.ReadItem("YOffset"))
        ' DirectCast keeps a Nothing item as Nothing and throws only if the stored item is not a
        ' String, unlike the Convert calls around it.
        m_sBoltProfile = DirectCast(Filer.ReadItem("BoltProfile"), String)
        m_dCentersDX = Convert.ToDouble(Filer.ReadItem("CentersDX"))
        m_dCentersDY = Convert.ToDouble(Filer.ReadItem("CentersDY"))
        m_iCentersNX = Convert.ToInt32(Filer.ReadItem("CentersNX"))
        m_iCentersNY = Convert.ToInt32(Filer.ReadItem("CentersNY"))
        m_iIgnoreInner = Convert.ToInt32(Filer.ReadItem("IgnoreInner"))
        m_sTieBarProfile = DirectCast(Filer.ReadItem("TieBarProfile"), String)
        m_sTieBarCenters = DirectCast(Filer.ReadItem("TieBarCenters"), String)
        m_iTieBarType = Convert.ToInt32(Filer.ReadItem("TieBarType"))
        m_iWasherPlates = Convert.ToInt32(Filer.ReadItem("WasherPlates"))
        m_dWasherThickness = Convert.ToDouble(Filer.ReadItem("WasherThickness"))
        m_dWasherWidth = Convert.ToDouble(Filer.ReadItem("WasherWidth"))
        m_sWasherPlateCenters = DirectCast(Filer.ReadItem("WasherPlateCenters"), String)
        m_iWasherPlateFixtureAbove = Convert.ToInt32(Filer.ReadItem("WasherPlateFixAbove"))
        m_iWasherPlateFixtureBelow = Convert.ToInt32(Filer.ReadItem("WasherPlateFixBelow"))
        m_sCasingProfile = DirectCast(Filer.ReadItem("BarCasing"), String)
        m_iBarCase = Convert.ToInt32(Filer.ReadItem("BarCase"))
        m_iPlateFixtureAbove = Convert.ToInt32(Filer.ReadItem("PlateFixAbove"))
        m_iPlateFixtureBelow = Convert.ToInt32(Filer.ReadItem("PlateFixBelow"))
        m_iLowPlateType = Convert.ToInt32(Filer.ReadItem("LowPlateType"))
        m_iLowPlateFixtureAbove = Convert.ToInt32(Filer.ReadItem("LowPlateFixAbove"))
        m_iLowPlateFixtureBelow = Convert.ToInt32(Filer.ReadItem("LowPlateFixBelow"))
        m_sLowPlateFixCenters = DirectCast(Filer.ReadItem("LowPlateCenters"), String)

        'Upgrade
        If ver < 1 Then
            ' For version 0 data the shape becomes I_Type, casing is off, washer plates are on,
            ' the grid becomes 2 by 2 and the low plate type becomes 0, whatever was just read.
            m_iBoltShapeType = eHDCreateType.I_Type
            m_iBarCase = 0
            m_iWasherPlates = 1
            m_iCentersNX = 2
            m_iCentersNY = 2
            m_iLowPlateType = 0
            ' Old tie bar type 4 becomes 3, the round bar case in CreateObjects; other types pass
            ' through unchanged.
            If m_iTieBarType = 4 Then
                m_iTieBarType = 3
            End If
            ' An arranger of None becomes Left; every other arranger is kept.
            If m_iBoltArranger = eCageBoltArranger.None Then
                m_iBoltArranger = eCageBoltArranger.Left
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds five dialog pages. Each control is bound by the same key string that Save and Load
    ''' use, and custom selectors list choices from RULE_HDBoltCage tables that CreateObjects also
    ''' reads. No control here edits the bolt counts, IgnoreInner, the low plate settings,
    ''' BoltShapeType, BoltArranger, InsertPlane, Projection2 or Projection3, so those keep their
    ''' loaded or default values.
    ''' </summary>
    Public Sub GetRulePages(Builder As IRuleUIBuilder) Implements IRule.GetRulePages
        Builder.SheetPromptId = 190260
        Builder.FirstPageBitmapIdx = 190036
        Builder.SheetDimension = ConstructionTypes.IRuleUIBuilder.eSheetDimension.eSmall
        Dim g1 As Integer = Builder.BuildRulePage(190660, -1, 190020)
        Builder.AddSelectorCustom(g1, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190670), "BoltConfig", "RULE_HDBoltCage_BoltConfig")

        Builder.AddTextBox(g1, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190671), "CentersDX", GetType(Double))
        Builder.AddTextBox(g1, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190672), "CentersDY", GetType(Double))
        ' The box uses the angle unit type; CreateObjects treats the stored number as degrees and
        ' converts it to radians.
        Builder.AddTextBox(g1, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190673), "Rotation", GetType(Double), Unit.eUnitType.kAngle)
        Builder.AddTextBox(g1, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190674), "XOffset", GetType(Double))
        Builder.AddTextBox(g1, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190675), "YOffset", GetType(Double))

        Dim g2 As Integer = Builder.BuildRulePage(190661, -1, 190012)
        Builder.AddSelectorCustom(g2, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190680), "ProjectionOrigin", "RULE_HDBoltCage_ProjectionOrigin")
        Builder.AddTextBox(g2, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190681), "Projection1", GetType(Double))
        Builder.AddTextBox(g2, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190682), "GroutThickness", GetType(Double))
        Builder.AddTextBox(g2, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190683), "Embedment", GetType(Double))
        ' Free text, passed unchanged to the bolts as SetItemNote.
        Builder.AddTextBox(g2, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190684), "ThreadLength1", GetType(String))

        Dim g3 As Integer = Builder.BuildRulePage(190662, -1, 190013)
        Builder.AddSelectorCustom(g3, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190685), "PlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(g3, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190686), "PlateFixBelow", "RULE_HDBoltCage_PlateFixture")

        Dim g4 As Integer = Builder.BuildRulePage(190663, -1, 190014)
        ' A one-entry shape list limits the tie bar profile selector through
        ' GetJointsGUIAllowedShapeRestriction; the casing selector further down does the same with
        ' its own list.
        Dim sList As New List(Of String)
        sList.Add("D")
        Builder.AddSelectorCustom(g4, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190687), "TieBarType", "RULE_HDBoltCage_TieBarTypes") '"Tie Bar Type"
        Builder.AddSelector(g4,
                            IRuleUIBuilder.eSelectorType.selectorProfile,
                            DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190688),
                            "TieBarProfile",
                            Common.GetJointsGUIAllowedShapeRestriction("HDBoltCage", "TieBarProfile", sList))
        Builder.AddTextBox(g4, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190689), "TieBarCenters", GetType(String))

        Dim g5 As Integer = Builder.BuildRulePage(190664, -1, 190016)
        Builder.AddCheckBox(g5, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190690), "WasherPlates")
        Builder.AddTextBox(g5, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190691), "WasherThickness", GetType(Double))
        Builder.AddTextBox(g5, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190692), "WasherWidth", GetType(Double))
        Builder.AddTextBox(g5, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190693), "WasherPlateCenters", GetType(String))
        Builder.AddSelectorCustom(g5, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190694), "WasherPlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(g5, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190695), "WasherPlateFixBelow", "RULE_HDBoltCage_PlateFixture")

        ' The casing checkbox is on the washer plate page, and CreateObjects builds casings only
        ' when washer plates are on as well.
        Builder.AddCheckBox(g5, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190696), "BarCase")
        Dim sList2 As New List(Of String)
        sList2.Add("O")
        Builder.AddSelector(g5,
                            IRuleUIBuilder.eSelectorType.selectorProfile,
                             DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190697), "BarCasing",
                            Common.GetJointsGUIAllowedShapeRestriction("HDBoltCage", "BarCasingProfile", sList2))

    End Sub

    ''' <summary>
    ''' Builds the cage from the two stored inputs, element 0 as the column and element 1 as the
    ''' base plate. A failure inside the Try is reported, leaving the objects made so far.
    ''' </summary>
    Public Sub CreateObjects() Implements IRule.CreateObjects

        Dim bAllowStitchWeld As Boolean = True

        ' Opens the joint again to read the inputs that Query stored; the same object receives the
        ' created parts at the end.
        Dim myJointEntity As IJoint = TryCast(
                DatabaseManager.Open(JointId),
                IJoint)

        Dim inputObjects = myJointEntity.InputObjects

        ' One counter per kind of part, shared by every helper call that makes that kind of part
        ' across all the loops below.
        Dim iNutIndex As Integer = 0
        Dim iNewWeldIndex As Integer = 0
        Dim iNewPlateCount As Integer = 0
        Dim iNewBeamCount As Integer = 0
        ' Holds the record of every part made; it is handed to the joint after the Try, so parts
        ' made before an exception are still registered.
        Dim CreatedObjects As New List(Of CreatedObjectInformation)

        Try
            ' Any other number of inputs builds nothing, and the joint then receives the empty
            ' list.
            If inputObjects.Count = 2 Then
                Dim oCol As FilerObject = inputObjects.ElementAt(0) '1st checked object
                Dim oPlate As FilerObject = inputObjects.ElementAt(1) '2nd checked object

                If (oCol IsNot Nothing) AndAlso (oPlate IsNot Nothing) Then
                    ' The query is deferred: the table is filtered only when First runs on it.
                    Dim BoltProperties As EnumerableRowCollection(Of DataRow) = From myRow As DataRow In Common.GetDatabaseData("RULE_HDBoltCage_BoltConfig").AsEnumerable()
                                                                                Where myRow.Field(Of Integer)("Key") = m_iBoltConfig
                                                                                Select myRow
                    ' First() throws InvalidOperationException when no row has Key =
                    ' m_iBoltConfig. The outer Catch reports it and nothing is built.
                    Dim BoltPropertiesRow As DataRow = BoltProperties.First()
                    Dim NDT As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Nut")
                    Dim WDT As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Washer")
                    Dim PDT As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_PlateFixture")
                    ' Same lookup for the lower plate; First throws the same way when no row has
                    ' Key = m_iLowPlateType, so a bad low plate key also stops the whole build.
                    Dim LowPlateProperties As EnumerableRowCollection(Of DataRow) = From myRow As DataRow In Common.GetDatabaseData("RULE_HDBoltCage_PlateConfig").AsEnumerable()
                                                                                    Where myRow.Field(Of Integer)("Key") = m_iLowPlateType
                                                                                    Select myRow
                    Dim LowPlatePropertiesRow As DataRow = LowPlateProperties.First()

                    Dim FixtureHeight As Double = 0
                    ' The upper nut and washer height is worked out unless the projection starts
                    ' from eNoBasePlateLowerNutFixing. It is used only when the origin is
                    ' Proj_TON, where it is added to the plate thickness passed to
                    ' GetProjectionFromUBP.
                    If m_iProjectOrigin <> eHDProjectionType.eNoBasePlateLowerNutFixing Then 'if not from Baseplate
                        FixtureHeight = Common.GetNutsWasherHeight(m_iPlateFixtureAbove, PDT, NDT, WDT)
                    End If
                    ' Each list holds step distances that the loops below subtract in turn, so 100
                    ' then 150 gives offsets of -100 and -250 passed to GetPointsAtOffset.
                    Dim dTieBarCenters As List(Of Double) = Strings.GetSpacings(m_sTieBarCenters)
                    Dim dLowPlateFixCenters As List(Of Double) = Strings.GetSpacings(m_sLowPlateFixCenters)
                    Dim dWasherPlateCenters As List(Of Double) = Strings.GetSpacings(m_sWasherPlateCenters)

                    ' The bolt profile always comes from the configuration row, replacing any
                    ' stored value. Its DSTV H1 value is used as the bolt diameter for holes and
                    ' tie bar offsets.
                    m_sBoltProfile = BoltPropertiesRow.Item("BoltProfile").ToString
                    Dim sBoltMaterial As String = BoltPropertiesRow.Item("BoltMaterial").ToString
                    Dim dBoltDiameter As Double = ProfilesManager.GetProfileType(New ProfileName(m_sBoltProfile)).GetDSTVValues().H1

                    Dim oBeam As StraightBeam = TryCast(oCol, StraightBeam)
                    Dim oPB As Plate = TryCast(oPlate, Plate)
                    Dim iIdxInters As Integer = 0
                    ' Refreshes the two matching inputs from the current column and plate, so the
                    ' values saved next describe the objects as they were at this build.
                    m_sColumnName = CType(oCol, StraightBeam).ProfName.ToString
                    m_dBasePlateThickness = CType(oPlate, Plate).Thickness

                    Dim oHole As Common.HoleData
                    ' The hole diameter is the bolt diameter plus the row's HoleClear, for example
                    ' 20 + 2 = 22. The arranger and hole type are fixed here, and only DrillPoints
                    ' changes as each plate is made.
                    oHole.Diameter = dBoltDiameter + Convert.ToDouble(BoltPropertiesRow.Item("HoleClear"))
                    oHole.HoleArranger = New RectangularArranger(New Matrix2d, 0, 0, 1, 1)
                    oHole.HoleType = Hole.eHoleType.kRound

                    Dim MyRayIntersection As IntersectionRay = New IntersectionRay(oPB, Modeler.BodyContext.eBodyContext.kNormal, 500, 500)
                    ' Casts the column axis, from its start toward its end, as a ray into the base
                    ' plate, and the lowest Z hit becomes the cage reference point. If the ray
                    ' misses, no parts or welds are made and the joint gets an empty list.
                    If MyRayIntersection.IntersectWith(oBeam.GetPointAtStart, Geometry.GetVectorBetweenPoints(oBeam.GetPointAtStart, oBeam.GetPointAtEnd), iIdxInters) Then
                        Dim oPoint As Point3d = MyRayIntersection.GetLowestZPoint
                        Dim MyBolts As New HDCreator(m_iBoltShapeType, m_iProjectOrigin, oPoint)
                        '******Initialise paramters  
                        Dim eClosestEnd As Autodesk.AdvanceSteel.Modelling.Beam.eEnd = Modelling.Beam.eEnd.kBoth
                        ' The cage then takes the physical frame of whichever column end lies
                        ' nearer the hit point.
                        Geometry.GetCloesetEndPoint(oBeam, oPoint, eClosestEnd) 'Check closest end to the intersection point

                        Dim oPhysCSClosestEnd As Matrix3d = Nothing
                        If eClosestEnd = Modelling.Beam.eEnd.kStart Then
                            oPhysCSClosestEnd = oBeam.PhysCSStart 'Match to the beam end orientation
                        ElseIf eClosestEnd = Modelling.Beam.eEnd.kEnd Then
                            oPhysCSClosestEnd = oBeam.PhysCSEnd 'Match to the beam end orientation
                        End If

                        MyBolts.SetInsertVectors(oPhysCSClosestEnd)
                        MyBolts.BasePlateThickness = CType(oPlate, Plate).Thickness
                        MyBolts.Rotation_Rad = Geometry.DegreesToRadians(m_dRotation)
                        MyBolts.SetOffset(m_dXOffset, m_dYOffset)
                        MyBolts.LegExtension = m_dProjection2
                        ' RadiusType picks how the bend radius is found: Constant reads Radius as
                        ' a number, and FromFormula evaluates the Radius text against the bolt
                        ' profile. Any other value leaves Radius unset here.
                        Select Case Convert.ToInt32(BoltPropertiesRow.Item("RadiusType"))
                            Case HDCreator.eRadiusType.Constant
                                MyBolts.Radius = Convert.ToDouble(BoltPropertiesRow.Item("Radius"))
                            Case HDCreator.eRadiusType.FromFormula
                                MyBolts.Radius = Strings.GetDiameterFromFormula(BoltPropertiesRow.Item("Radius").ToString, m_sBoltProfile)
                        End Select

                        'Cage setup
                        MyBolts.SetSpacing(m_dCentersDX, m_dCentersDY, m_iCentersNX, m_iCentersNY)
                        MyBolts.SetItemNote = m_sThreadNote
                        ' For Proj_TON the upper fixture height is added to the plate thickness
                        ' passed in, so the projection is measured over the nuts and washers; for
                        ' other origins only the plate thickness is passed.
                        MyBolts.ProjectionFromUBP = Common.GetProjectionFromUBP(m_iProjectOrigin, m_dProjection1, CType(oPlate, Plate).Thickness + If(m_iProjectOrigin = eHDProjectionType.Proj_TON, FixtureHeight, 0), m_dGrout)
                        MyBolts.EmbedmentFromUBP = m_dEmbedment + m_dGrout
                        MyBolts.BarProfile = m_sBoltProfile
                        MyBolts.Material = sBoltMaterial
                        MyBolts.IgnoreInnerBolts = Convert.ToBoolean(Convert.ToInt16(m_iIgnoreInner))
                        MyBolts.SetCageShape = Enums.eCageShape.CageTriangular

                        'Tool Functions Setup
                        Dim FinalOutput As New List(Of FilerObject) 'used to collect all created object together
                        Dim CreatedPolyBeams As New List(Of PolyBeam)
                        Dim bIsWeldAtStitch As Boolean = True
                        ' Every later part is placed from the created bolts, so when Create
                        ' returns False the code skips straight to the weld step, which then has
                        ' no bolt groups or parts to join.
                        If MyBolts.Create(CreatedPolyBeams) Then
                            'Following assign position index to poly beam for what type of bolt it is
                            Dim iPolyBeamIndex As Integer = 0
                            ' Bolts are indexed 0, 1, 2 and so on in the order Create returned
                            ' them, and recorded as Anchor_Bolt.
                            For Each BDBolt As PolyBeam In CreatedPolyBeams
                                FinalOutput.Add(BDBolt)
                                FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(BDBolt, CreatedObjects, "Anchor_Bolt", iPolyBeamIndex)
                                iPolyBeamIndex += 1
                            Next

                            'Function Nuts & FixAboveWasher All Bolts.
                            For Each cBoltGroup As BoltGroup In MyBolts.p_CreatedBolts

                                'Fix Above (Tension)
                                If m_iPlateFixtureAbove > 0 Then
                                    Dim oNWAbove As New List(Of FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureAbove, eHDCageSide.Above, cBoltGroup.GetUpperPoints, MyBolts.InsertMatrix, PDT, NDT, WDT, CreatedObjects, iNutIndex, oNWAbove)
                                    If oNWAbove.Count > 0 Then
                                        FinalOutput.AddRange(oNWAbove)
                                        cBoltGroup.AddParts = oNWAbove
                                    End If

                                End If
                                'Fix Below (Tension)
                                If m_iPlateFixtureBelow > 0 Then
                                    Dim oNWBelow As New List(Of FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureBelow, eHDCageSide.Below, cBoltGroup.GetLowerPoints, MyBolts.InsertMatrix, PDT, NDT, WDT, CreatedObjects, iNutIndex, oNWBelow)
                                    If oNWBelow.Count > 0 Then
                                        FinalOutput.AddRange(oNWBelow)
                                        cBoltGroup.AddParts = oNWBelow
                                    End If
                                End If
                            Next

                            '#### Start Tie Bars 
                            Dim offsetZ As Double = 0
                            Dim iNewTieBarCount As Integer = 0
                            Dim dTieBarDiameter As Double = ProfilesManager.GetProfileType(New ProfileName(m_sTieBarProfile)).GetDSTVValues().H1
                            Dim dTieBarOffset As Double = 0.0


                            If m_iBarCase > 0 Then
                                ' The offset is the sum of two radii. With casings on it is half
                                ' the casing H1 plus half the tie bar diameter (40 and 10 give
                                ' 25); otherwise it is half the bolt diameter plus half the tie
                                ' bar diameter (20 and 10 give 15).
                                dTieBarOffset = ProfilesManager.GetProfileType(New ProfileName(m_sCasingProfile)).GetDSTVValues().H1 / 2 + dTieBarDiameter / 2
                            Else
                                dTieBarOffset = dBoltDiameter / 2 + dTieBarDiameter / 2
                            End If

                            For Each dDist As Double In dTieBarCenters
                                offsetZ -= dDist
                                Dim oCenterPoint As Point3d = Nothing
                                ' Returns the bolt points at this depth and sets oCenterPoint; an
                                ' empty list skips the level.
                                Dim oZPoints As List(Of Point3d) = MyBolts.GetPointsAtOffset(offsetZ, oCenterPoint)
                                Dim bIsGreaterThenOne As Boolean = If(m_iCentersNX = 1 Or m_iCentersNY = 1, False, True)
                                If oZPoints.Count > 0 Then
                                    ' Tie bars are built from this perimeter-ordered list; the
                                    ' unsorted list is not used for them.
                                    Dim oOrderedPoint As List(Of Point3d) = Geometry.GetPointsSortedForPerimeter(oZPoints)
                                    ' The three variants differ only in two arguments to
                                    ' CreateTieBars: types 1 and 2 pass True and type 3 passes
                                    ' False, and only type 1 passes the bolt radius instead of 0.
                                    ' Any level that reaches one of them turns off the per-group
                                    ' stitch welds.
                                    Select Case m_iTieBarType
                                        Case 0 'None
                                            'Do Nothing
                                        Case 1 'Tie Bars are the same as the Bottom Plate
                                            Dim oTieBars As List(Of FilerObject) = Common.CreateTieBars(m_sTieBarProfile, oOrderedPoint, dTieBarOffset, -dTieBarOffset, bIsGreaterThenOne, True, dBoltDiameter / 2, CreatedObjects, iNewTieBarCount, False, Nothing)
                                            FinalOutput.AddRange(oTieBars)

                                            bIsWeldAtStitch = False
                                        Case 2 'Tie Bars are the same as the Above Washers 
                                            Dim oTieBars As List(Of FilerObject) = Common.CreateTieBars(m_sTieBarProfile, oOrderedPoint, dTieBarOffset, -dTieBarOffset, bIsGreaterThenOne, True, 0, CreatedObjects, iNewTieBarCount, False, Nothing)
                                            FinalOutput.AddRange(oTieBars)

                                            bIsWeldAtStitch = False
                                        Case 3 'Tie Bars are Round Bar
                                            Dim oTieBars As List(Of FilerObject) = Common.CreateTieBars(m_sTieBarProfile, oOrderedPoint, dTieBarOffset, -dTieBarOffset, bIsGreaterThenOne, False, 0, CreatedObjects, iNewTieBarCount, False, Nothing)
                                            FinalOutput.AddRange(oTieBars)

                                            bIsWeldAtStitch = False
                                    End Select

                                End If

                            Next

                            'Create Low Plate Under
                            Dim offPL As Double = 0
                            ' The branch is chosen by the row's PlateType column, compared with
                            ' LowPlateType values.
                            Dim iLowPlateType As Integer = Convert.ToInt32(LowPlatePropertiesRow.Item("PlateType"))
                            If iLowPlateType <> LowPlateType.LowerPlateNone Then
                                ' The reference sizes are token expressions evaluated against the
                                ' bolt profile. The rectangular plates add them to the cage
                                ' extents, so a cage size of 200 with 100 gives 300.
                                Dim dRefPlateWidth As Double = Strings.EvaluateTokenValues(LowPlatePropertiesRow.Item("SizeX").ToString, m_sBoltProfile)
                                Dim dRefPlateHeight As Double = Strings.EvaluateTokenValues(LowPlatePropertiesRow.Item("SizeY").ToString, m_sBoltProfile)
                                Dim dCageSizeX As Double = MyBolts.GetCageSize(Enums.eCageDirection.CageDirection_X)
                                Dim dCageSizeY As Double = MyBolts.GetCageSize(Enums.eCageDirection.CageDirection_Y)

                                ' Uses the same stepped depths as the tie bars, with its own
                                ' spacing list; each level can get a plate, nuts above and nuts
                                ' below.
                                For Each dDist As Double In dLowPlateFixCenters
                                    offPL -= dDist
                                    Dim oCenterPoint As Point3d = Nothing
                                    Dim oPBPoints As List(Of Point3d) = MyBolts.GetPointsAtOffset(offPL, oCenterPoint)
                                    Dim dLPThickness As Double = 0
                                    Dim dLPOffset As Double = 0 'used when extruded out of plate
                                    Dim bIsAddApex As Boolean = False
                                    If oPBPoints.Count > 0 Then
                                        Dim oOrderedPBPoints As List(Of Point3d) = Geometry.GetPointsSortedForPerimeter(oPBPoints)
                                        Select Case iLowPlateType
                                            Case LowPlateType.SingleRect
                                                oHole.DrillPoints = oOrderedPBPoints
                                                Create.CreateRefPlateAtPoint(CreatedObjects, dCageSizeX + dRefPlateWidth, dCageSizeY + dRefPlateHeight, Convert.ToDouble(LowPlatePropertiesRow.Item("Thickness")), oCenterPoint,
                                                                      Geometry.GetMatrixComponent(MyBolts.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector),
                                                                      Geometry.GetMatrixComponent(MyBolts.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector),
                                                                      0, 0, oHole, FinalOutput, iNewPlateCount, Enums.eCageShape.CageRectangular)
                                                dLPThickness = Convert.ToDouble(LowPlatePropertiesRow.Item("Thickness"))
                                            ' Needs at least three points. It makes one plate per
                                            ' side, drilled at points 0 and 1, then at points 1
                                            ' and 2 moved up one plate thickness along the insert
                                            ' Z axis, then at points 2 and 0 moved down by the
                                            ' same thickness.
                                            Case LowPlateType.SplitByConst 'Triangle
                                                bIsAddApex = True
                                                Dim dApexV As Vector3d = Geometry.GetMatrixComponent(MyBolts.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector)
                                                dLPThickness = Convert.ToDouble(LowPlatePropertiesRow.Item("Thickness"))
                                                dLPOffset = Convert.ToDouble(LowPlatePropertiesRow.Item("Thickness")) 'Used to offset plate points if new thickness data stored.
                                                oHole.DrillPoints = New List(Of Point3d)({oPBPoints.Item(0), oPBPoints.Item(1)}) 'Apex points
                                                Create.CreateRefPlateBetweenPoints(CreatedObjects, Convert.ToDouble(LowPlatePropertiesRow.Item("Thickness")), dApexV, dRefPlateWidth, dRefPlateHeight, 0, oHole,
                                                                            FinalOutput, iNewPlateCount)
                                                oHole.DrillPoints = New List(Of Point3d)({Geometry.GetPointInDirection(oPBPoints.Item(1), dApexV, dLPThickness), Geometry.GetPointInDirection(oPBPoints.Item(2), dApexV, dLPThickness)}) 'Base points
                                                Create.CreateRefPlateBetweenPoints(CreatedObjects, Convert.ToDouble(LowPlatePropertiesRow.Item("Thickness")), dApexV, dRefPlateWidth, dRefPlateHeight, 0, oHole,
                                                                            FinalOutput, iNewPlateCount)
                                                'Extra Plate
                                                oHole.DrillPoints = New List(Of Point3d)({Geometry.GetPointInDirection(oPBPoints.Item(2), dApexV, -dLPOffset), Geometry.GetPointInDirection(oPBPoints.Item(0), dApexV, -dLPOffset)}) 'Base points
                                                Create.CreateRefPlateBetweenPoints(CreatedObjects, Convert.ToDouble(LowPlatePropertiesRow.Item("Thickness")), dApexV, dRefPlateWidth, dRefPlateHeight, 0, oHole,
                                                                            FinalOutput, iNewPlateCount)
                                            ' Like SingleRect, except that the two extra arguments
                                            ' are twice the reference width and height instead of
                                            ' 0.
                                            Case LowPlateType.SingleRectForEach
                                                oHole.DrillPoints = oOrderedPBPoints
                                                Create.CreateRefPlateAtPoint(CreatedObjects, dCageSizeX + dRefPlateWidth, dCageSizeY + dRefPlateHeight, Convert.ToDouble(LowPlatePropertiesRow.Item("Thickness")), oCenterPoint,
                                                                      Geometry.GetMatrixComponent(MyBolts.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector),
                                                                      Geometry.GetMatrixComponent(MyBolts.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector),
                                                                      dRefPlateWidth * 2, dRefPlateHeight * 2, oHole, FinalOutput, iNewPlateCount, Enums.eCageShape.CageRectangular)
                                                dLPThickness = Convert.ToDouble(LowPlatePropertiesRow.Item("Thickness"))
                                            Case LowPlateType.NoPlate
                                                'Do Nothing
                                        End Select


                                        'Fix Above (Compression)
                                        If m_iLowPlateFixtureAbove > 0 Then

                                            If bIsAddApex = True Then
                                                Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureAbove, eHDCageSide.Above, Geometry.GetPointsAdjustedByVectorTriUp(oPBPoints, Geometry.GetMatrixComponent(MyBolts.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), dLPThickness),
                                                        MyBolts.InsertMatrix, PDT, NDT, WDT, CreatedObjects, iNutIndex, FinalOutput)
                                            Else
                                                Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureAbove, eHDCageSide.Above, Geometry.GetPointsAdjustedByVector(oPBPoints, Geometry.GetMatrixComponent(MyBolts.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), dLPThickness),
                                                        MyBolts.InsertMatrix, PDT, NDT, WDT, CreatedObjects, iNutIndex, FinalOutput)
                                            End If
                                        End If

                                        ' Fix Below (Compression)
                                        If m_iLowPlateFixtureBelow > 0 Then
                                            If bIsAddApex = True Then
                                                Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureBelow, eHDCageSide.Below, Geometry.GetPointsAdjustedByVectorTriDn(oPBPoints, Geometry.GetVectorInverse(Geometry.GetMatrixComponent(MyBolts.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False), dLPOffset),
                                                        MyBolts.InsertMatrix, PDT, NDT, WDT, CreatedObjects, iNutIndex, FinalOutput)

                                            Else
                                                Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureBelow, eHDCageSide.Below, Geometry.GetPointsAdjustedByVector(oPBPoints, Geometry.GetVectorInverse(Geometry.GetMatrixComponent(MyBolts.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False), dLPOffset),
                                                        MyBolts.InsertMatrix, PDT, NDT, WDT, CreatedObjects, iNutIndex, FinalOutput)
                                            End If

                                        End If


                                    End If


                                Next

                            End If

                            'Create Washer Plates
                            Dim offAC As Double = 0
                            ' Bar casings are built only inside this branch, so turning washer
                            ' plates off also drops casings even when BarCase is set.
                            If m_iWasherPlates > 0 Then
                                For Each dDist As Double In dWasherPlateCenters
                                    offAC -= dDist
                                    Dim oCenterPoint As Point3d = Nothing
                                    Dim oACPoints As List(Of Point3d) = MyBolts.GetPointsAtOffset(offAC, oCenterPoint)
                                    Dim dWasherOffsetAbove As Double = 0
                                    Dim dWasherOffsetBelow As Double = 0
                                    If oACPoints.Count > 0 Then
                                        ' One square plate of the washer width per bolt point,
                                        ' each drilled only at its own point.
                                        For iIdx As Integer = 0 To oACPoints.Count - 1
                                            oHole.DrillPoints = oACPoints.GetRange(iIdx, 1) 'Corner points
                                            Create.CreateRefPlateAtPoint(CreatedObjects, m_dWasherWidth, m_dWasherWidth, m_dWasherThickness, oACPoints(iIdx), Geometry.GetMatrixComponent(MyBolts.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector), Geometry.GetMatrixComponent(MyBolts.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector), 0, 0, oHole, FinalOutput, iNewPlateCount, Enums.eCageShape.CageRectangular)
                                            ' Upper washer plate nuts start one washer thickness
                                            ' up, on top of the plate just made.
                                            dWasherOffsetAbove = m_dWasherThickness
                                        Next
                                        'Nut Heights Above (Washer Plate Tension)
                                        If m_iWasherPlateFixtureAbove > 0 Then
                                            Create.CreateNutsWasher(m_sBoltProfile, m_iWasherPlateFixtureAbove, eHDCageSide.Above, Geometry.GetPointsAdjustedByVector(oACPoints, Geometry.GetMatrixComponent(MyBolts.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), dWasherOffsetAbove),
                                                            MyBolts.InsertMatrix, PDT, NDT, WDT, CreatedObjects, iNutIndex, FinalOutput)
                                        End If
                                        'Nut Heights Below (Washer Plate Tension)
                                        If m_iWasherPlateFixtureBelow > 0 Then
                                            ' dWasherOffsetBelow is never changed from 0, so the
                                            ' lower washer plate nuts start at the bolt points,
                                            ' while the upper ones start one washer thickness
                                            ' up.
                                            Create.CreateNutsWasher(m_sBoltProfile, m_iWasherPlateFixtureBelow, eHDCageSide.Below, Geometry.GetPointsAdjustedByVector(oACPoints, Geometry.GetVectorInverse(Geometry.GetMatrixComponent(MyBolts.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False), dWasherOffsetBelow),
                                                            MyBolts.InsertMatrix, PDT, NDT, WDT, CreatedObjects, iNutIndex, FinalOutput)
                                        End If
                                    End If
                                Next

                                '#### Create Bar Case along line of the top of the plate - Different to tie bars
                                If m_iBarCase > 0 Then
                                    Dim oCasingCenterPoint As Point3d = Nothing
                                    ' The casing runs from the grout depth down to the deepest
                                    ' washer level plus one washer thickness. With 30 of grout,
                                    ' washer steps of 100 and 150 and a thickness of 5, that is
                                    ' -30 to -245; offAC holds the deepest level even if that
                                    ' level had no points.
                                    Dim BarCasingUpperPoints As List(Of Point3d) = MyBolts.GetPointsAtOffset(-m_dGrout, oCasingCenterPoint)
                                    Dim BarCasingLowerPoints As List(Of Point3d) = MyBolts.GetPointsAtOffset(offAC + m_dWasherThickness, oCasingCenterPoint)
                                    'Create a linear beam between points - Must check
                                    If BarCasingUpperPoints.Count = BarCasingLowerPoints.Count Then
                                        For iPoints As Integer = 0 To BarCasingLowerPoints.Count - 1
                                            Create.CreateBeam2Points(m_sCasingProfile, Geometry.GetMatrixComponent(MyBolts.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector), BarCasingLowerPoints(iPoints), BarCasingUpperPoints(iPoints), CreatedObjects, "AnchorBeam", iNewBeamCount, FinalOutput)
                                        Next
                                    Else
                                        AcadToolFunctions.PrintMessage(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190061), True)
                                    End If
                                End If
                            End If
                        End If
                        '#######################  Attempt to Create Welds
                        If m_iProjectOrigin = eHDProjectionType.eNoBasePlateLowerNutFixing Then
                            FinalOutput.Add(oPB)
                            Create.CreateWeldAt(CreatedObjects, Enums.eWeldType.weldTypeFilletBevel, 6, FinalOutput.ToArray, MyBolts.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, iNewWeldIndex)
                        ElseIf bIsWeldAtStitch = True Then
                            ' bAllowStitchWeld is always True here, so this test passes whenever
                            ' stitch welding is selected.
                            If bIsWeldAtStitch = bAllowStitchWeld Then
                                ' Stitch welding makes one slot square weld per bolt group, at
                                ' that group's weld point, joining the group's objects.
                                For Each cBoltGroup As BoltGroup In MyBolts.p_CreatedBolts
                                    Create.CreateWeldAt(CreatedObjects, Enums.eWeldType.weldTypeSlotSquare, 3, cBoltGroup.GetBoltGroupObjects.ToArray, cBoltGroup.WeldPoint, Vector3d.kXAxis, Vector3d.kYAxis, iNewWeldIndex)
                                Next
                            End If
                        Else
                            ' Otherwise one slot square weld at the cage origin joins every
                            ' collected part; this path is taken whenever any tie bars were made.
                            Create.CreateWeldAt(CreatedObjects, Enums.eWeldType.weldTypeSlotSquare, 3, FinalOutput.ToArray, MyBolts.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, iNewWeldIndex)
                        End If

                    End If

                End If

            End If

        Catch ex As Exception
            ' Any failure, including a missing configuration row, only prints this message, and
            ' the method then carries on to hand over what was made.
            AcadToolFunctions.PrintMessage("Error/Exception Create Objects - " & ex.Message, True)

        End Try
        ' Runs after the Try whether or not it failed, so the joint receives whatever records were
        ' gathered, possibly none.
        myJointEntity.SetCreatedObjects(CreatedObjects, True) 'This is used to track created objects and their undefined variables

    End Sub

    ''' <summary>
    ''' Names the rule table in the AstorRules database; loadDefaultValues reads the same table by
    ''' its short name.
    ''' </summary>
    Public Function GetTableName() As String Implements IRule.GetTableName
        Return "AstorRules.RULE_HDBoltCage_11"
    End Function

    Public Property JointId As ObjectId Implements IRule.JointId
        Get
            Return mJointID
        End Get

        Set(value As ObjectId)
            mJointID = value
        End Set

    End Property

    ''' <summary>
    ''' Picks defaults in three steps: the first table row matching this column and plate, else the
    ''' first row whose comment is Default in one of three casings, else the hard-coded values.
    ''' </summary>
    Private Sub loadDefaultValues()
        Dim bIsValueFoundInTable As Boolean = False
        Try
            If DatabaseAccess.AstorRules.Instance.TableExist("RULE_HDBoltCage_11") Then

                Dim DT As DataTable = DatabaseAccess.AstorRules.Instance.ReadTable("RULE_HDBoltCage_11")
                Dim currentRow As DataRow = Nothing
                Dim sComment As String = DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190072)
                For i As Integer = 0 To DT.Rows.Count - 1
                    Dim Row As DataRow = DT.Rows(i)
                    Dim sColumnName As String = Row("ColumnName").ToString
                    Dim sBaseThick As String = Row("BaseThick").ToString
                    sComment = Row("Comment").ToString

                    ' Percent signs act as wildcards and are removed, and the rest is matched as a
                    ' substring of the column profile name, so a row holding %310% matches any
                    ' name containing 310. An empty result matches every column.
                    sColumnName = sColumnName.Replace("%", "")
                    If sColumnName = "" Then
                        sColumnName = m_sColumnName
                    End If
                    ' A lone % matches any thickness. Otherwise the thickness is compared as text,
                    ' so the row must hold exactly what ToString gives: 20 matches a thickness of
                    ' 20.0, but 20.0 does not.
                    If sBaseThick = "%" Then
                        sBaseThick = m_dBasePlateThickness.ToString
                    End If

                    ' Rows are scanned in table order and the first match wins; sComment then
                    ' holds that row's comment for the message.
                    If m_sColumnName.Contains(sColumnName) AndAlso sBaseThick = m_dBasePlateThickness.ToString Then
                        currentRow = Row
                        bIsValueFoundInTable = True
                        Exit For
                    End If
                Next
                If bIsValueFoundInTable = True Then
                    LoadValuesFromRow(currentRow)
                    AcadToolFunctions.PrintMessage(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190069) + " - " + sComment, True)
                Else
                    ' DataTable.Select takes a filter expression; only the three spellings listed
                    ' count as a default row.
                    Dim aryDefaultRows = DT.Select("Comment = 'Default' OR Comment = 'default' OR Comment = 'DEFAULT'")
                    If aryDefaultRows.Length > 0 Then
                        LoadValuesFromRow(aryDefaultRows(0)) ' Take first row. In principle there should be olnly 1
                        bIsValueFoundInTable = True
                        AcadToolFunctions.PrintMessage(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190070), True)

                    End If
                End If
            End If

        Catch ex As Exception
            ' After any exception the hard-coded values below replace everything, including values
            ' a row had already loaded.
            bIsValueFoundInTable = False
            AcadToolFunctions.PrintMessage("Error/Exception Load Defaults", True)
        End Try

        If bIsValueFoundInTable = False Then

            ' CreateObjects resolves the tie bar and casing profile names through ProfilesManager,
            ' while the bolt profile set here is replaced from the bolt configuration row before
            ' it is used.
            m_iInsertPlane = 0
            m_iBoltConfig = 1
            m_iProjectOrigin = eHDProjectionType.Proj_USBP
            m_iBoltShapeType = eHDCreateType.I_Type
            m_iBoltArranger = 0
            m_dProjection1 = 50
            m_dProjection2 = 150 'Stand Pipe Height
            m_dProjection3 = 100 'Concrete Height
            m_dGrout = 30
            m_dEmbedment = 300
            m_sThreadNote = ""
            m_sBoltProfile = "NZS_Round#@§@#RMS20"

            m_dCentersDX = 200
            m_dCentersDY = 300
            m_iCentersNX = 2
            m_iCentersNY = 2
            m_iIgnoreInner = 0
            m_iTieBarType = 0
            m_sTieBarProfile = "NZS_Round#@§@#RMS10"
            m_sTieBarCenters = Strings.LoadSpacingDefaultsTBBasedOnUnits()
            m_iWasherPlates = 1
            m_dWasherThickness = 5
            m_dWasherWidth = 100
            m_sWasherPlateCenters = Strings.LoadSpacingDefaultsWBasedOnUnits()
            m_iWasherPlateFixtureAbove = 0
            m_iWasherPlateFixtureBelow = 0
            m_iBarCase = 0
            m_sCasingProfile = "AS-NZS CHS - CF C250#@§@#CHS 33.7x4.0"
            m_iPlateFixtureAbove = 0
            m_iPlateFixtureBelow = 0
            m_iLowPlateType = 0
            m_iLowPlateFixtureAbove = 0
            m_iLowPlateFixtureBelow = 0
            m_sLowPlateFixCenters = Strings.LoadSpacingDefaultsWBasedOnUnits()
            AcadToolFunctions.PrintMessage(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190071), True)
        End If

    End Sub

    ''' <summary>
    ''' Column names here must match the rule table. ColumnName and BaseThick are used only for
    ''' matching and are not copied. Numbers are read with Convert, so a DBNull cell throws and
    ''' loadDefaultValues falls back to the hard-coded values.
    ''' </summary>
    Private Sub LoadValuesFromRow(MyDataRow As DataRow)
        m_iInsertPlane = Convert.ToInt32(MyDataRow("InsertPlane"))
        m_iBoltConfig = Convert.ToInt32(MyDataRow("BoltConfig"))
        m_iBoltShapeType = Convert.ToInt32(MyDataRow("BoltShapeType"))
        m_iBoltArranger = Convert.ToInt32(MyDataRow("BoltArranger"))
        m_iProjectOrigin = Convert.ToInt32(MyDataRow("ProjectionOrigin"))
        m_dProjection1 = Convert.ToDouble(MyDataRow("Projection1"))
        m_dProjection2 = Convert.ToDouble(MyDataRow("Projection2"))
        m_dProjection3 = Convert.ToDouble(MyDataRow("Projection3"))
        m_dGrout = Convert.ToDouble(MyDataRow("GroutThickness"))
        m_dEmbedment = Convert.ToDouble(MyDataRow("Embedment"))
        m_sThreadNote = MyDataRow("ThreadLength1").ToString
        m_sBoltProfile = MyDataRow("BoltProfile").ToString
        m_dCentersDX = Convert.ToDouble(MyDataRow("CentersDX"))
        m_dCentersDY = Convert.ToDouble(MyDataRow("CentersDY"))
        m_iCentersNX = Convert.ToInt32(MyDataRow("CentersNX"))
        m_iCentersNY = Convert.ToInt32(MyDataRow("CentersNY"))
        m_iIgnoreInner = Convert.ToInt32(MyDataRow("IgnoreInner"))
        m_iTieBarType = Convert.ToInt32(MyDataRow("TieBarType"))
        m_sTieBarProfile = MyDataRow("TieBarProfile").ToString
        m_sTieBarCenters = MyDataRow("TieBarCenters").ToString
        m_iWasherPlates = Convert.ToInt32(MyDataRow("WasherPlates"))
        m_dWasherThickness = Convert.ToDouble(MyDataRow("WasherThickness"))
        m_dWasherWidth = Convert.ToDouble(MyDataRow("WasherWidth"))
        m_sWasherPlateCenters = MyDataRow("WasherPlateCenters").ToString
        m_iWasherPlateFixtureAbove = Convert.ToInt32(MyDataRow("WasherPlateFixAbove"))
        m_iWasherPlateFixtureBelow = Convert.ToInt32(MyDataRow("WasherPlateFixBelow"))
        m_iBarCase = Convert.ToInt32(MyDataRow("BarCase"))
        m_sCasingProfile = MyDataRow("BarCasing").ToString
        m_iPlateFixtureAbove = Convert.ToInt32(MyDataRow("PlateFixAbove"))
        m_iPlateFixtureBelow = Convert.ToInt32(MyDataRow("PlateFixBelow"))
        m_iLowPlateType = Convert.ToInt32(MyDataRow("LowPlateType"))
        m_iLowPlateFixtureAbove = Convert.ToInt32(MyDataRow("LowPlateFixAbove"))
        m_iLowPlateFixtureBelow = Convert.ToInt32(MyDataRow("LowPlateFixBelow"))
        m_sLowPlateFixCenters = MyDataRow("LowPlateCenters").ToString

    End Sub

End Class
