' Builds an anchor-bolt cage of J-flat bolts in a rectangular layout under a column base plate,
' with nut and washer fixtures, tie bars, lower reference plates and welds, as a joint rule for
' Advance Steel. Query takes the column and base plate from the user and stores them as the
' joint's inputs. It then fills the public settings from the first matching row of the rule table,
' or from hard-coded values. GetRulePages binds those settings to dialog controls by key name, and
' Save and Load persist them under the same keys. CreateObjects reads the settings and lookup
' tables, drives an HDCreator to place the bolts, adds the extra parts around them and hands every
' created object back to the joint. The key strings shared by Save, Load, LoadValuesFromRow,
' GetRulePages and the rule table columns must stay identical.
Imports Autodesk.AdvanceSteel
Imports Autodesk.AdvanceSteel.Arrangement
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.CADLink
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DotNetRoots
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Profiles
Public Class HDBoltCageJFlat
    Implements IRule

    ''' <summary>
    ''' Backing store for JointId; Query and CreateObjects both open the joint through JointId, so
    ''' it must be assigned before either runs.
    ''' </summary>
    Private mJointID As Database.ObjectId = Nothing

    ''' <summary>
    ''' Profile name of the selected column and thickness of its base plate. loadDefaultValues
    ''' matches rule table rows against both, and CreateObjects refreshes them from the actual input
    ''' objects each time it runs.
    ''' </summary>
    Public m_sColumnName As String
    Public m_dBasePlateThickness As Double

    ''' <summary>
    ''' Each setting from here on is saved by Save and restored by Load under a fixed key, and both
    ''' LoadValuesFromRow and the hard-coded defaults assign every one of them.
    ''' </summary>
    Public m_iInsertPlane As Integer
    Public m_iBoltConfig As Integer
    ''' <summary>
    ''' Load forces this back to eHDCreateType.J_FlatType whatever was stored, but a rule table row
    ''' can set another value, which CreateObjects passes straight to the HDCreator.
    ''' </summary>
    Public m_iBoltShapeType As Integer
    Public m_iBoltArranger As Integer
    ''' <summary>
    ''' Chooses how the bolt projection above the base plate is measured; eNoBasePlateLowerNutFixing
    ''' also drops the nut and washer height to 0 and welds everything, base plate included, as one
    ''' group.
    ''' </summary>
    Public m_iProjectOrigin As Integer
    ''' <summary>
    ''' Projection1 feeds GetProjectionFromUBP, Projection2 becomes the cage leg extension and
    ''' Projection3 the projection on the flat J.
    ''' </summary>
    Public m_dProjection1 As Double
    Public m_dProjection2 As Double
    Public m_dProjection3 As Double
    ''' <summary>
    ''' Grout is added to the embedment before it reaches the cage, so an embedment of 300 with 30
    ''' grout gives 330, and it is also passed to GetProjectionFromUBP.
    ''' </summary>
    Public m_dGrout As Double
    Public m_dEmbedment As Double
    ''' <summary>
    ''' Free text saved under the key ThreadLength1 and handed to the cage as its item note.
    ''' </summary>
    Public m_sThreadNote As String
    ''' <summary>
    ''' Held in degrees and converted to radians only when handed to the cage.
    ''' </summary>
    Public m_dRotation As Double
    Public m_dXOffset As Double
    Public m_dYOffset As Double
    ''' <summary>
    ''' CreateObjects replaces this with the BoltProfile column of the chosen bolt configuration
    ''' row, so a value read from a table row or a saved joint lasts only until the next creation.
    ''' </summary>
    Public m_sBoltProfile As String
    ''' <summary>
    ''' Bolt spacing in X and Y with the bolt count in each direction; a count of 1 in either
    ''' direction makes tie bars be created as not multi, and m_iCentersNY also sets the strip
    ''' length for the strip layout of lower plates.
    ''' </summary>
    Public m_dCentersDX As Double
    Public m_dCentersDY As Double
    Public m_iCentersNX As Integer
    Public m_iCentersNY As Integer
    ''' <summary>
    ''' Any nonzero value tells the cage to skip inner bolts; only 0 lets middle tie bars be created
    ''' through the inner bolts.
    ''' </summary>
    Public m_iIgnoreInner As Integer
    Public m_iWasherPlates As Integer
    Public m_dWasherThickness As Double
    Public m_dWasherWidth As Double
    Public m_sWasherPlateCenters As String
    Public m_iWasherPlateFixtureAbove As Integer
    Public m_iWasherPlateFixtureBelow As Integer
    Public m_sCasingProfile As String
    Public m_iBarCase As Integer
    Public m_sTieBarProfile As String
    ''' <summary>
    ''' Spacing string parsed by Strings.GetSpacings; each value moves the next tie bar level
    ''' further along the negative offset from the cage origin.
    ''' </summary>
    Public m_sTieBarCenters As String
    ''' <summary>
    ''' 0 creates no tie bars and 1 to 3 choose the CreateTieBars flag combinations in
    ''' CreateObjects; Load turns a stored 4 into 3 for data older than version 1.
    ''' </summary>
    Public m_iTieBarType As Integer
    Public m_iPlateFixtureAbove As Integer
    Public m_iPlateFixtureBelow As Integer
    ''' <summary>
    ''' Key of a row in RULE_HDBoltCage_PlateConfig; the PlateType column of that row, not this key,
    ''' chooses the plate layout in CreateObjects.
    ''' </summary>
    Public m_iLowPlateType As Integer
    Public m_iLowPlateFixtureAbove As Integer
    Public m_iLowPlateFixtureBelow As Integer
    ''' <summary>
    ''' Spacing string for lower reference plate levels, measured from the cage origin independently
    ''' of the tie bar levels.
    ''' </summary>
    Public m_sLowPlateFixCenters As String

    ''' <summary>
    ''' Asks for the column, then the base plate, stores both as the joint's inputs in that order
    ''' and then loads default settings for that column and plate.
    ''' </summary>
    Public Sub Query(ByVal UI As IUI) Implements IRule.Query
        Dim eError As eUIErrorCodes = 0
        Dim oColObject() As FilerObject = UI.SelectObjects(eFilterType.kBeam, eError)

        ' Cancelling either prompt throws, so no inputs are stored and no defaults are loaded.
        If eError = eUIErrorCodes.eCancel OrElse eError = eUIErrorCodes.eRTCancel Then Throw New InvalidOperationException(DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190060))

        ' Reset so an error code left from the beam prompt cannot be read as a cancel at the plate
        ' prompt.
        eError = 0
        Dim oPlateObjects() As FilerObject = UI.SelectObjects(eFilterType.kPlateBase, eError)
        If eError = eUIErrorCodes.eCancel OrElse eError = eUIErrorCodes.eRTCancel Then Throw New InvalidOperationException(DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190060))

        ' Only the first object picked at each prompt is kept, column first and plate second,
        ' which is the order CreateObjects relies on when it casts the inputs.
        Dim oColFilerObjs = {oColObject(0), oPlateObjects(0)}
        If oColFilerObjs.Count = 2 Then
            ' Name and thickness are recorded only when both types match; they are the match keys
            ' for loadDefaultValues, so this has to happen before that call.
            If TypeOf oColFilerObjs(0) Is StraightBeam AndAlso TypeOf oColFilerObjs(1) Is PlateBase Then
                m_sColumnName = CType(oColFilerObjs(0), StraightBeam).ProfName.ToString
                m_dBasePlateThickness = CType(oColFilerObjs(1), PlateBase).Thickness
            End If
            Dim oCurrentJoint As IJoint = TryCast(CADAccess.DatabaseManager.Open(JointId), IJoint)
            If Not IsNothing(oCurrentJoint) Then
                ' Each input is registered with the value 1, one entry per input object.
                oCurrentJoint.SetInputObjects(oColFilerObjs, Enumerable.Repeat(1, oColFilerObjs.Count).ToArray)
            End If
        Else
            Throw New InvalidOperationException(DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190046))
        End If

        ' Runs last so the row lookup sees the column name and plate thickness just recorded.
        loadDefaultValues()

    End Sub

    ''' <summary>
    ''' Writes version 1 and then every setting under a fixed key; Load reads the same keys in the
    ''' same order, so renaming or reordering one here needs the same change there or existing
    ''' joints stop loading correctly.
    ''' </summary>
    Public Sub Save(ByVal Filer As IFiler) Implements IRule.Save

        ' Load treats anything below 1 as older data and upgrades it, so raising this number needs
        ' matching handling in Load.
        Filer.WriteVersion(1)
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
        ' The thread note is stored under ThreadLength1, the same name the dialog text box and the
        ' rule table column use.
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
        ' The casing profile is keyed BarCasing, matching the rule table column read in
        ' LoadValuesFromRow.
        Filer.WriteItem(m_sCasingProfile, "BarCasing")
        Filer.WriteItem(m_iBarCase, "BarCase")
        Filer.WriteItem(m_iPlateFixtureAbove, "PlateFixAbove")
        Filer.WriteItem(m_iPlateFixtureBelow, "PlateFixBelow")
        Filer.WriteItem(m_iLowPlateType, "LowPlateType")
        Filer.WriteItem(m_iLowPlateFixtureAbove, "LowPlateFixAbove")
        Filer.WriteItem(m_iLowPlateFixtureBelow, "LowPlateFixBelow")
        Filer.WriteItem(m_sLowPlateFixCenters, "LowPlateCenters")

    End Sub

    Public Sub Load(ByVal Filer As IFiler) Implements IRule.Load
        ' Records this rule's name in the shared Common.JOINTNAME every time a joint is loaded.
        Common.JOINTNAME = "HDBoltCageJFlat"
        ' Every key is read the same way whatever version was written; data saved before version
        ' 1 is upgraded at the end.
        Dim bFullUpgrade As Boolean = (Filer.ReadVersion() < 1)
        ' Convert turns a Nothing item into 0 or an empty string, whereas the DirectCast reads
        ' below pass Nothing through unchanged and need the stored item to already be a String.
        m_sColumnName = Convert.ToString(Filer.ReadItem("ColumnName"))
        m_dBasePlateThickness = Convert.ToDouble(Filer.ReadItem("BaseThick"))
        m_iInsertPlane = Convert.ToInt32(Filer.ReadItem("InsertPlane"))
        m_iBoltConfig = Convert.ToInt32(Filer.ReadItem("BoltConfig"))
        m_iProjectOrigin = Convert.ToInt32(Filer.ReadItem("ProjectionOrigin"))
        m_iBoltShapeType = Convert.ToInt32(Filer.ReadItem("BoltShapeType"))
        If Not m_iBoltShapeType = eHDCreateType.J_FlatType Then m_iBoltShapeType = eHDCreateType.J_FlatType 'Backward compatibility to fix bad data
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

        ' Data older than version 1: the bar case and washer plate options are switched off and a
        ' tie bar type of 4 becomes 3, while every other tie bar type is kept as stored.
        If bFullUpgrade Then
            m_iBarCase = 0
            m_iWasherPlates = 0
            If m_iTieBarType = 4 Then
                m_iTieBarType = 3
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds five dialog pages (main, bolt settings, plate fixtures, tie bars, lower plate), each
    ''' control bound by key string to the setting that Save and Load use. Settings with no control
    ''' here, such as the insert plane, bolt shape, bolt profile, washer plate and casing options,
    ''' can only come from the rule table, the hard-coded defaults or saved data.
    ''' </summary>
    Public Sub GetRulePages(ByVal Builder As IRuleUIBuilder) Implements IRule.GetRulePages

        'Set the header of the tab
        Builder.SheetPromptId = 190252
        Builder.FirstPageBitmapIdx = 190028
        Builder.SheetDimension = IRuleUIBuilder.eSheetDimension.eSmall

        'Main page
        Dim MainPageId As Integer = Builder.BuildRulePage(190330, -1, 190021)

        'Select bolt configuration
        Builder.AddSelectorCustom(MainPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190340), "BoltConfig", "RULE_HDBoltCage_BoltConfig")
        ' Distances and the rotation are tagged with kDistance or kAngle unit types, while the
        ' bolt counts are plain integers; the key names must match the Save keys exactly.
        Builder.AddTextBox(MainPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190341), "CentersDX", GetType(Double), Units.Unit.eUnitType.kDistance)
        Builder.AddTextBox(MainPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190342), "CentersDY", GetType(Double), Units.Unit.eUnitType.kDistance)
        Builder.AddTextBox(MainPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190343), "CentersNX", GetType(Integer))
        Builder.AddTextBox(MainPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190344), "CentersNY", GetType(Integer))
        Builder.AddTextBox(MainPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190345), "Rotation", GetType(Double), Units.Unit.eUnitType.kAngle)
        Builder.AddTextBox(MainPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190346), "XOffset", GetType(Double), Units.Unit.eUnitType.kDistance)
        Builder.AddTextBox(MainPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190347), "YOffset", GetType(Double), Units.Unit.eUnitType.kDistance)
        Builder.AddTextBox(MainPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190348), "Projection2", GetType(Double), Units.Unit.eUnitType.kDistance)
        Builder.AddTextBox(MainPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190349), "Projection3", GetType(Double), Units.Unit.eUnitType.kDistance)
        Builder.AddCheckBox(MainPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190350), "IgnoreInner")

        'Bolt Settings
        Dim BoltPageId As Integer = Builder.BuildRulePage(190331, -1, 190012)
        ' The projection origin decides whether the nut and washer height counts toward the
        ' projection (Proj_TON) or is dropped altogether (eNoBasePlateLowerNutFixing) in
        ' CreateObjects.
        Builder.AddSelectorCustom(BoltPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190355), "ProjectionOrigin", "RULE_HDBoltCage_ProjectionOrigin")
        Builder.AddTextBox(BoltPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190356), "Projection1", GetType(Double), Units.Unit.eUnitType.kDistance)
        Builder.AddTextBox(BoltPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190357), "GroutThickness", GetType(Double), Units.Unit.eUnitType.kDistance)
        Builder.AddTextBox(BoltPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190358), "Embedment", GetType(Double), Units.Unit.eUnitType.kDistance)
        Builder.AddTextBox(BoltPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190359), "ThreadLength1", GetType(String))
        Builder.AddSelectorCustom(BoltPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190360), "BoltArranger", "RULE_HDBoltCage_Arranger")

        'Plate Fixtures
        Dim PlateFixtPageId As Integer = Builder.BuildRulePage(190332, -1, 190013)
        ' Both fixture selectors use RULE_HDBoltCage_PlateFixture, the same table CreateObjects
        ' passes to GetNutsWasherHeight and CreateNutsWasher; a value of 0 creates no fixture.
        Builder.AddSelectorCustom(PlateFixtPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190361), "PlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(PlateFixtPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190362), "PlateFixBelow", "RULE_HDBoltCage_PlateFixture")

        'Tie Bar Settings
        Dim TieBarPageId As Integer = Builder.BuildRulePage(190333, -1, 190014)
        ' The tie bar profile chooser is limited to the single shape code in allowedShapes, under
        ' the HDBoltCage restriction key.
        Dim allowedShapes As New List(Of String) From {"D"}
        Builder.AddSelectorCustom(TieBarPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190363), "TieBarType", "RULE_HDBoltCage_TieBarTypes")
        Builder.AddSelector(TieBarPageId, IRuleUIBuilder.eSelectorType.selectorProfile, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190364), "TieBarProfile", Common.GetJointsGUIAllowedShapeRestriction("HDBoltCage", "TieBarProfile", allowedShapes))
        Builder.AddTextBox(TieBarPageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190365), "TieBarCenters", GetType(String))

        'LowPlate Settings
        Dim LowPlatePageId As Integer = Builder.BuildRulePage(190334, -1, 190015)
        ' Lower plate type and its fixtures; CreateObjects looks the chosen value up in the Key
        ' column of RULE_HDBoltCage_PlateConfig, so a value with no row there stops creation.
        Builder.AddSelectorCustom(LowPlatePageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190366), "LowPlateType", "RULE_HDBoltCage_PlateConfig")
        Builder.AddSelectorCustom(LowPlatePageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190367), "LowPlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(LowPlatePageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190368), "LowPlateFixBelow", "RULE_HDBoltCage_PlateFixture")
        Builder.AddTextBox(LowPlatePageId, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190369), "LowPlateCenters", GetType(String))

    End Sub

    ''' <summary>
    ''' Rebuilds the joint's parts from the current settings. It reads the configuration tables and
    ''' finds where the column axis meets the base plate, then has the HDCreator make the bolts.
    ''' After that come fixtures, tie bar levels and lower plate levels, then welds chosen by what
    ''' was made. Finally every recorded part is handed to the joint.
    ''' </summary>
    Public Sub CreateObjects() Implements IRule.CreateObjects

        Dim RuleSuccess As Boolean = True

        ' The inputs come back in Query's order, column then base plate.
        Dim CurrentJoint As IJoint = TryCast(DatabaseManager.Open(JointId), IJoint)
        Dim InputObjects As IEnumerable(Of FilerObject) = CurrentJoint.InputObjects
        ' Counters handed to the creation helpers to number parts of each kind; nutCounter is
        ' shared by the bolt fixtures and the lower plate fixtures.
        Dim nutCounter As Integer = 0
        Dim weldCounter As Integer = 0
        Dim refPlateCounter As Integer = 0
        ' Every created part is recorded here and handed to the joint after the Try, so parts made
        ' before an exception are still registered.
        Dim createdObjectsInfo As New List(Of CreatedObjectInformation)

        Try
            If InputObjects.Count = 2 Then
                Dim Item1 As FilerObject = InputObjects.ElementAt(0)
                Dim Item2 As FilerObject = InputObjects.ElementAt(1)
                If Item1 IsNot Nothing AndAlso Item2 IsNot Nothing Then

                    ' First throws when no row has a Key equal to m_iBoltConfig; the catch below
                    ' reports it and nothing is created.
                    Dim BoltRow As DataRow = (From myRow As DataRow In Common.GetDatabaseData("RULE_HDBoltCage_BoltConfig") Where myRow.Field(Of Integer)("Key") = m_iBoltConfig Select myRow).First
                    Dim NutsTable As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Nut")
                    Dim WashersTable As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Washer")
                    Dim AttachmentFixtureTable As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_PlateFixture")
                    ' Same lookup for the lower plate configuration: a missing m_iLowPlateType key
                    ' also ends creation before any part is made.
                    Dim RefPlateRow As DataRow = (From myRow As DataRow In Common.GetDatabaseData("RULE_HDBoltCage_PlateConfig") Where myRow.Field(Of Integer)("Key") = m_iLowPlateType Select myRow).First
                    Dim nutsWasherHeight As Double = 0

                    ' Height of the nut and washer stack of the upper plate fixture, or 0 for
                    ' eNoBasePlateLowerNutFixing; further down it is added to the plate thickness
                    ' only for Proj_TON.
                    nutsWasherHeight = If(Not m_iProjectOrigin = eHDProjectionType.eNoBasePlateLowerNutFixing, Common.GetNutsWasherHeight(m_iPlateFixtureAbove, AttachmentFixtureTable, NutsTable, WashersTable), 0.0)

                    ' Spacing strings become lists of offsets; an empty list leaves the matching
                    ' tie bar or lower plate loop without iterations.
                    Dim TieBarSpacings As List(Of Double) = Strings.GetSpacings(m_sTieBarCenters)
                    Dim RefPlateFixtureSpacings As List(Of Double) = Strings.GetSpacings(m_sLowPlateFixCenters)

                    ' The bolt profile always comes from the chosen bolt configuration, and the
                    ' DSTV H1 value of that profile serves as the bolt diameter.
                    m_sBoltProfile = BoltRow.Item("BoltProfile").ToString
                    Dim mMaterial As String = BoltRow.Item("BoltMaterial").ToString
                    Dim dBoltDiameter As Double = ProfilesManager.GetProfileType(New ProfileName(m_sBoltProfile)).GetDSTVValues.H1
                    ' TryCast gives Nothing for an input of the wrong type, and the next lines
                    ' then throw into the catch.
                    Dim mHDBranchBeam As StraightBeam = TryCast(Item1, StraightBeam)
                    Dim mHDBasePlate As Plate = TryCast(Item2, Plate)
                    Dim hitPointCount As Integer = Nothing

                    ' Refreshed so that saved data always reflects the column and plate the joint
                    ' currently uses.
                    m_sColumnName = mHDBranchBeam.ProfName.ToString
                    m_dBasePlateThickness = mHDBasePlate.Thickness


                    Dim HoleData As Common.HoleData
                    ' Hole diameter is the bolt diameter plus the HoleClear column, so a 20
                    ' diameter with 2 clearance drills 22; the one by one rectangular arranger
                    ' with zero spacing describes a single hole.
                    HoleData.Diameter = dBoltDiameter + Convert.ToDouble(BoltRow("HoleClear"))
                    HoleData.HoleArranger = New RectangularArranger(New Matrix2d, 0, 0, 1, 1)
                    HoleData.HoleType = Contours.Hole.eHoleType.kRound
                    ' A ray from the column start along its start-to-end direction is cast against
                    ' the base plate body, and on a hit the lowest Z point becomes the cage insert
                    ' origin; with no hit nothing is created and the joint receives the empty
                    ' list.
                    Dim RefIntersect As New IntersectionRay(mHDBasePlate, Modeler.BodyContext.eBodyContext.kNormal, 500, 500)
                    If RefIntersect.IntersectWith(mHDBranchBeam.GetPointAtStart(), Geometry.GetVectorBetweenPoints(mHDBranchBeam.GetPointAtStart(), mHDBranchBeam.GetPointAtEnd()), hitPointCount) Then
                        Dim insertOrigin As Point3d = RefIntersect.GetLowestZPoint()

                        Dim CageInstance As New HDCreator(m_iBoltShapeType,
                                                          m_iProjectOrigin,
                                                          insertOrigin)

                        ' The column end nearer the insert origin supplies the physical coordinate
                        ' system used as the cage's insert axes.
                        Dim closestEnd As Beam.eEnd = Beam.eEnd.kBoth
                        Geometry.GetCloesetEndPoint(mHDBranchBeam, insertOrigin, closestEnd)
                        Dim MatrixToSetInsert As Matrix3d = Nothing
                        Select Case closestEnd
                            Case Beam.eEnd.kStart
                                MatrixToSetInsert = mHDBranchBeam.PhysCSStart
                            Case Beam.eEnd.kEnd
                                MatrixToSetInsert = mHDBranchBeam.PhysCSEnd
                        End Select

                        CageInstance.SetInsertVectors(MatrixToSetInsert)
                        CageInstance.BasePlateThickness = mHDBasePlate.Thickness
                        ' Degrees to radians, so 90 becomes about 1.571.
                        CageInstance.Rotation_Rad = Geometry.DegreesToRadians(m_dRotation)
                        CageInstance.SetOffset(m_dXOffset, m_dYOffset)
                        CageInstance.LegExtension = m_dProjection2

                        ' RadiusType chooses whether Radius is a fixed number or a formula
                        ' evaluated against the bolt profile.
                        Dim radiusType As Integer = Convert.ToInt32(BoltRow("RadiusType"))
                        Select Case radiusType
                            Case HDCreator.eRadiusType.Constant
                                CageInstance.Radius = Convert.ToDouble(BoltRow("Radius"))
                            Case HDCreator.eRadiusType.FromFormula
                                CageInstance.Radius = Strings.GetDiameterFromFormula(BoltRow("Radius").ToString, m_sBoltProfile)
                        End Select

                        CageInstance.SetSpacing(m_dCentersDX, m_dCentersDY, m_iCentersNX, m_iCentersNY)
                        CageInstance.SetItemNote = m_sThreadNote
                        ' For Proj_TON the nut and washer stack joins the plate thickness, so a 25
                        ' plate with a 40 stack passes 65; other origins pass the plate thickness
                        ' alone.
                        CageInstance.ProjectionFromUBP = Common.GetProjectionFromUBP(m_iProjectOrigin, m_dProjection1, mHDBasePlate.Thickness + If(m_iProjectOrigin = eHDProjectionType.Proj_TON, nutsWasherHeight, 0.0), m_dGrout)
                        CageInstance.ProjectionOnFlatJ = m_dProjection3
                        CageInstance.EmbedmentFromUBP = m_dEmbedment + m_dGrout
                        CageInstance.BarProfile = m_sBoltProfile
                        CageInstance.Material = mMaterial
                        ' Integer to Int16 to Boolean: 0 gives False and any other value True.
                        CageInstance.IgnoreInnerBolts = Convert.ToBoolean(Convert.ToInt16(m_iIgnoreInner))
                        CageInstance.SetCageShape = Enums.eCageShape.CageRectangular
                        CageInstance.CageBoltArranger = m_iBoltArranger

                        ' Collects every part that may go into one shared weld: cage bars, bolt
                        ' fixtures, tie bars, lower plates and their fixtures.
                        Dim ToolsArray As New List(Of FilerObject)

                        Dim hdCageCreatedObjects As New List(Of PolyBeam)
                        ' Stays True only while no tie bars and no lower plate are made; in that
                        ' case each bolt group gets its own weld instead of one weld over
                        ' ToolsArray.
                        Dim bWeldPerBoltGroup As Boolean = True
                        ' Create fills the list with the bar bodies, and each is registered as
                        ' Anchor_Bolt with a running index 0, 1, 2 and so on.
                        If CageInstance.Create(hdCageCreatedObjects) Then
                            Dim hdCageObjCounter As Integer = 0
                            For Each hdCageObj As PolyBeam In hdCageCreatedObjects
                                ToolsArray.Add(hdCageObj)
                                FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(hdCageObj, createdObjectsInfo, "Anchor_Bolt", hdCageObjCounter)
                                hdCageObjCounter += 1
                            Next

                            '-------------------PLATE FIXTURES AT THE PLATE-----------------------'

                            ' Put Upper Plate Fixtures at Bolt Tips
                            For Each _HDCageBoltGroup As BoltGroup In CageInstance.p_CreatedBolts
                                ' Fixtures are made only for a fixture key above 0: the upper set
                                ' at each group's upper points, the lower set at its lower points,
                                ' and each set is both added to ToolsArray and attached to its
                                ' group through AddParts.
                                If m_iPlateFixtureAbove > 0 Then
                                    Dim EndBoltNutsAndWashers As New List(Of FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureAbove, eHDCageSide.Above, _HDCageBoltGroup.GetUpperPoints(),
                                                            CageInstance.InsertMatrix, AttachmentFixtureTable, NutsTable, WashersTable, createdObjectsInfo, nutCounter, EndBoltNutsAndWashers)
                                    If EndBoltNutsAndWashers.Count > 0 Then
                                        ToolsArray.AddRange(EndBoltNutsAndWashers)
                                        _HDCageBoltGroup.AddParts = EndBoltNutsAndWashers
                                    End If
                                End If
                                If m_iPlateFixtureBelow > 0 Then
                                    Dim EndBoltNutsAndWashers As New List(Of FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureBelow, eHDCageSide.Below, _HDCageBoltGroup.GetLowerPoints(),
                                                            CageInstance.InsertMatrix, AttachmentFixtureTable, NutsTable, WashersTable, createdObjectsInfo, nutCounter, EndBoltNutsAndWashers)
                                    If EndBoltNutsAndWashers.Count > 0 Then
                                        ToolsArray.AddRange(EndBoltNutsAndWashers)
                                        _HDCageBoltGroup.AddParts = EndBoltNutsAndWashers
                                    End If
                                End If
                            Next

                            '-------------------TIE BARS-------------------'
                            Dim tieZPosition As Double = 0.0
                            Dim tieCounter As Integer = 0
                            ' The tie bar diameter is the DSTV H1 value of its profile; the
                            ' offsets later passed to CreateTieBars are bolt radius plus tie
                            ' radius on either side, so 20 bolts with 10 bars give plus and minus
                            ' 15.
                            Dim tieBarOD As Double = ProfilesManager.GetProfileType(New ProfileName(m_sTieBarProfile)).GetDSTVValues.H1
                            Dim TieBarsInCSPoints As New List(Of FilerObject)
                            Dim TieBarsInMiddlePoints As New List(Of FilerObject)
                            ' Tie bars are made only for types above 0, at each spacing level
                            ' whose offset yields cage points.
                            If m_iTieBarType > 0 Then
                                For Each _TieSpacing As Double In TieBarSpacings
                                    tieZPosition -= _TieSpacing

                                    Dim tieBarCentre As Point3d = Nothing
                                    Dim TieBarPtsList As List(Of Point3d) = CageInstance.GetPointsAtOffset(tieZPosition, tieBarCentre)
                                    ' A single row or column of bolts (either count equal to 1) is
                                    ' passed as not multi.
                                    Dim isCageMulti As Boolean = If(m_iCentersNX = 1 Or m_iCentersNY = 1, False, True)

                                    If TieBarPtsList.Count > 0 Then
                                        ' Perimeter-ordered points go to CreateTieBars; the three
                                        ' types differ only in the last flag and the value before
                                        ' createdObjectsInfo: type 1 passes True with the bolt
                                        ' radius, type 2 True with 0, type 3 False with 0.
                                        Dim SortedTieBarPtsList As List(Of Point3d) = Geometry.GetPointsSortedForPerimeter(TieBarPtsList, m_iCentersNX, m_iCentersNY, m_iIgnoreInner)
                                        Select Case m_iTieBarType
                                            Case 1
                                                TieBarsInCSPoints = Common.CreateTieBars(m_sTieBarProfile, SortedTieBarPtsList,
                                                                                         dBoltDiameter / 2 + tieBarOD / 2, -(dBoltDiameter / 2 + tieBarOD / 2), isCageMulti,
                                                                                         True, dBoltDiameter / 2, createdObjectsInfo, tieCounter)
                                                ToolsArray.AddRange(TieBarsInCSPoints)
                                                ' Any tie bar level that is built switches welding
                                                ' to one weld over ToolsArray.
                                                bWeldPerBoltGroup = False
                                            Case 2
                                                TieBarsInCSPoints = Common.CreateTieBars(m_sTieBarProfile, SortedTieBarPtsList,
                                                                                         dBoltDiameter / 2 + tieBarOD / 2, -(dBoltDiameter / 2 + tieBarOD / 2), isCageMulti,
                                                                                         True, 0, createdObjectsInfo, tieCounter)
                                                ToolsArray.AddRange(TieBarsInCSPoints)
                                                bWeldPerBoltGroup = False
                                            Case 3
                                                TieBarsInCSPoints = Common.CreateTieBars(m_sTieBarProfile, SortedTieBarPtsList,
                                                                                         dBoltDiameter / 2 + tieBarOD / 2, -(dBoltDiameter / 2 + tieBarOD / 2), isCageMulti,
                                                                                         False, 0, createdObjectsInfo, tieCounter)
                                                ToolsArray.AddRange(TieBarsInCSPoints)
                                                bWeldPerBoltGroup = False
                                            Case 0
                                                '------Do Not Create TieBar------------
                                        End Select

                                        ' Middle tie bars through the inner bolts are made only
                                        ' when inner bolts are kept, and are always passed as not
                                        ' multi.
                                        If m_iIgnoreInner = 0 Then
                                            Dim SortedMiddleTieBarPtsList As List(Of List(Of Point3d)) = Geometry.GetPointsMiddlePerimeter(TieBarPtsList, m_iCentersNX, m_iCentersNY)

                                            For Each _MidTieBarPoints As List(Of Point3d) In SortedMiddleTieBarPtsList
                                                Select Case m_iTieBarType
                                                    Case 1, 3
                                                        TieBarsInMiddlePoints.AddRange(Common.CreateTieBars(m_sTieBarProfile, _MidTieBarPoints, dBoltDiameter / 2 + tieBarOD / 2, -(dBoltDiameter / 2 + tieBarOD / 2), False, True, 0, createdObjectsInfo, tieCounter))
                                                    Case 2
                                                        TieBarsInMiddlePoints.AddRange(Common.CreateTieBars(m_sTieBarProfile, _MidTieBarPoints, dBoltDiameter / 2 + tieBarOD / 2, -(dBoltDiameter / 2 + tieBarOD / 2), False, True, 0, createdObjectsInfo, tieCounter))
                                                End Select
                                            Next

                                            ToolsArray.AddRange(TieBarsInMiddlePoints)
                                            ' Cleared so the next level's middle bars start from
                                            ' an empty list.
                                            TieBarsInMiddlePoints.Clear()
                                        End If

                                        'Adding the TieBars not added above to the Weld Object Array at the End.
                                        ToolsArray.AddRange(TieBarsInCSPoints.Except(ToolsArray).ToList())

                                    End If

                                Next
                            End If

                            '------------------LOWER REFERENCE PLATE-------------------------'
                            tieZPosition = 0.0
                            ' With tieZPosition reset just above, lower plate levels are measured
                            ' from the cage origin rather than from the last tie bar level; the
                            ' PlateType column of the chosen row selects the layout.
                            Dim refPlateType As Integer = Convert.ToInt32(RefPlateRow("PlateType"))
                            If Not refPlateType = LowPlateType.LowerPlateNone Then

                                ' Any plate type other than LowerPlateNone switches to a single
                                ' weld over ToolsArray.
                                bWeldPerBoltGroup = False

                                ' SizeX and SizeY may hold tokens evaluated against the bolt
                                ' profile; for the centred plate types they are margins added to
                                ' the cage size, so a 200 cage with a 100 margin gives a 300
                                ' plate.
                                Dim XRefPLate As Double = Strings.EvaluateTokenValues(RefPlateRow("SizeX").ToString, m_sBoltProfile)
                                Dim YRefPLate As Double = Strings.EvaluateTokenValues(RefPlateRow("SizeY").ToString, m_sBoltProfile)
                                Dim XCage As Double = CageInstance.GetCageSize(Enums.eCageDirection.CageDirection_X)
                                Dim YCage As Double = CageInstance.GetCageSize(Enums.eCageDirection.CageDirection_Y)

                                For Each _RefPlateSpacing As Double In RefPlateFixtureSpacings
                                    tieZPosition -= _RefPlateSpacing

                                    Dim refPlateCentre As Point3d = Nothing
                                    Dim RefPlatePointsList As List(Of Point3d) = CageInstance.GetPointsAtOffset(tieZPosition, refPlateCentre)
                                    ' ZAbovePlate and ZBelowPlate stay 0 unless a plate type sets them.
                                    ' With 0, fixtures sit at the bolt points themselves.
                                    Dim ZAbovePlate As Double = Nothing
                                    Dim ZBelowPlate As Double = Nothing
                                    ' A level with no points makes neither a plate nor fixtures.
                                    If RefPlatePointsList.Count > 0 Then
                                        Dim SortedRefPlatePtsList As List(Of Point3d) = Geometry.GetPointsSortedForPerimeter(RefPlatePointsList)

                                        Select Case refPlateType
                                            ' One plate centred at the level's centre, aligned
                                            ' with the insert X and Y axes and drilled at every
                                            ' bolt point in perimeter order; its thickness lifts
                                            ' the upper fixtures onto its top face.
                                            Case 0
                                                HoleData.DrillPoints = SortedRefPlatePtsList
                                                Create.CreateRefPlateAtPoint(createdObjectsInfo, XCage + XRefPLate, YCage + YRefPLate, Convert.ToDouble(RefPlateRow("Thickness")),
                                                                             refPlateCentre, Geometry.GetMatrixComponent(CageInstance.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector),
                                                                             Geometry.GetMatrixComponent(CageInstance.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector),
                                                                             0.0, 0.0, HoleData, ToolsArray, refPlateCounter, Enums.eCageShape.CageRectangular)

                                                ZAbovePlate = Convert.ToDouble(RefPlateRow("Thickness"))

                                            Case 1
                                                ' Strip layout: the level's points are split into
                                                ' consecutive runs of m_iCentersNY, each run drilled
                                                ' as one strip, and the i-th point of every run is
                                                ' gathered into refPts(i) for the crossing strips.
                                                ' With 2 by 3 bolts this makes two strips of three
                                                ' holes, then three strips of two. GetRange needs
                                                ' m_iCentersNY points left at every step.
                                                Dim refPts((m_iCentersNY - 1)) As List(Of Point3d)
                                                For PtCount = 0 To m_iCentersNY - 1
                                                    refPts(PtCount) = New List(Of Point3d)
                                                Next

                                                For RefPCounter = 0 To RefPlatePointsList.Count - 1 Step m_iCentersNY
                                                    HoleData.DrillPoints = RefPlatePointsList.GetRange(RefPCounter, m_iCentersNY)
                                                    Create.CreateRefPlateBetweenPoints(createdObjectsInfo, Convert.ToDouble(RefPlateRow("Thickness")),
                                                                                  Geometry.GetMatrixComponent(CageInstance.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector),
                                                                                  XRefPLate, YRefPLate,
                                                                                  1, HoleData, ToolsArray, refPlateCounter)

                                                    For pointCounter = 0 To HoleData.DrillPoints.Count - 1
                                                        refPts(pointCounter).Add(HoleData.DrillPoints(pointCounter))
                                                    Next
                                                Next

                                                For pointCounter = 0 To refPts.Count - 1
                                                    HoleData.DrillPoints = refPts(pointCounter)
                                                    Create.CreateRefPlateBetweenPoints(createdObjectsInfo, Convert.ToDouble(RefPlateRow("Thickness")),
                                                                                       Geometry.GetMatrixComponent(CageInstance.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector),
                                                                                       XRefPLate, YRefPLate,
                                                                                       0, HoleData, ToolsArray, refPlateCounter)
                                                Next

                                                ' In the strip layout both fixture sets are shifted
                                                ' by the strip thickness, the upper set up and the
                                                ' lower set down.
                                                ZAbovePlate = Convert.ToDouble(RefPlateRow("Thickness"))
                                                ZBelowPlate = Convert.ToDouble(RefPlateRow("Thickness"))
                                            ' Same centred plate as type 0, except twice SizeX and
                                            ' SizeY are passed where type 0 passes 0.0 and 0.0.
                                            Case 2
                                                HoleData.DrillPoints = SortedRefPlatePtsList
                                                Create.CreateRefPlateAtPoint(createdObjectsInfo, XCage + XRefPLate, YCage + YRefPLate, Convert.ToDouble(RefPlateRow("Thickness")),
                                                                            refPlateCentre, Geometry.GetMatrixComponent(CageInstance.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector),
                                                                            Geometry.GetMatrixComponent(CageInstance.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector),
                                                                            XRefPLate * 2, YRefPLate * 2, HoleData, ToolsArray, refPlateCounter, Enums.eCageShape.CageRectangular)

                                                ZAbovePlate = Convert.ToDouble(RefPlateRow("Thickness"))

                                            ' Type 3 builds no plate, so ZAbovePlate and
                                            ' ZBelowPlate stay 0 and any fixtures sit at the bolt
                                            ' points; lower plate fixtures of every type go
                                            ' straight into ToolsArray, not onto a bolt group.
                                            Case 3
                                                'Donot create Reference Plate
                                        End Select

                                        'Put Upper Refplate Fixtures at Refplate location
                                        If m_iLowPlateFixtureAbove > 0 Then

                                            ' Upper fixtures are shifted along the insert Z axis
                                            ' by ZAbovePlate to sit on the plate.
                                            Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureAbove, eHDCageSide.Above,
                                                                    Geometry.GetPointsAdjustedByVector(RefPlatePointsList,
                                                                                                       Geometry.GetMatrixComponent(CageInstance.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector),
                                                                                                       ZAbovePlate),
                                                                                              CageInstance.InsertMatrix, AttachmentFixtureTable, NutsTable, WashersTable,
                                                                                              createdObjectsInfo, nutCounter, ToolsArray)
                                        End If

                                        'Put Lower Refplate Fixtures at Refplate location
                                        If m_iLowPlateFixtureBelow > 0 Then
                                            ' Lower fixtures are shifted against the insert Z axis
                                            ' by ZBelowPlate.
                                            Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureBelow, eHDCageSide.Below,
                                                                    Geometry.GetPointsAdjustedByVector(RefPlatePointsList, Geometry.GetVectorInverse(Geometry.GetMatrixComponent(CageInstance.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False), ZBelowPlate),
                                                                                              CageInstance.InsertMatrix, AttachmentFixtureTable, NutsTable, WashersTable,
                                                                                              createdObjectsInfo, nutCounter, ToolsArray)

                                        End If
                                    End If
                                Next
                            End If

                        End If

                        'Create Welds
                        If m_iProjectOrigin = eHDProjectionType.eNoBasePlateLowerNutFixing Then
                            ' For eNoBasePlateLowerNutFixing the base plate joins ToolsArray and
                            ' everything is welded as one group at the cage origin, whatever
                            ' bWeldPerBoltGroup holds.
                            ToolsArray.Add(mHDBasePlate)
                            Create.CreateWeldAt(createdObjectsInfo, 9, 6, ToolsArray.ToArray, CageInstance.HDCageOrigin,
                                                      Vector3d.kXAxis, Vector3d.kYAxis, weldCounter)
                        Else
                            ' Per-group welds join each bolt group's own objects at that group's
                            ' weld point; otherwise one weld takes all of ToolsArray at the cage
                            ' origin.
                            If bWeldPerBoltGroup Then
                                If bWeldPerBoltGroup = RuleSuccess Then
                                    For Each _hdBoltGroup As BoltGroup In CageInstance.p_CreatedBolts
                                        Create.CreateWeldAt(createdObjectsInfo, 22,
                                        3, _hdBoltGroup.GetBoltGroupObjects.ToArray, _hdBoltGroup.WeldPoint, Vector3d.kXAxis,
                                        Vector3d.kYAxis, weldCounter)
                                    Next
                                End If
                            Else
                                Create.CreateWeldAt(createdObjectsInfo, 22,
                                                    3, ToolsArray.ToArray, CageInstance.HDCageOrigin, Vector3d.kXAxis,
                                                    Vector3d.kYAxis, weldCounter)
                            End If

                        End If

                    End If
                End If
            End If

        Catch ex As Exception
            ' Any exception, such as a missing configuration row or an input of the wrong type, is
            ' only printed, so the joint still receives whatever was made before it.
            AcadToolFunctions.PrintMessage("Error/Exception Create Objects - " & ex.Message, True)
            'Continue processing after the catch
        End Try

        ' Runs on success and after an exception alike, handing over every part recorded in
        ' createdObjectsInfo.
        CurrentJoint.SetCreatedObjects(createdObjectsInfo, True)

    End Sub

    ''' <summary>
    ''' Names the rule table in the AstorRules database; loadDefaultValues reads the same table as
    ''' RULE_HDBoltCage_3, without the prefix.
    ''' </summary>
    Public Function GetTableName() As String Implements IRule.GetTableName
        Return "AstorRules.RULE_HDBoltCage_3"
    End Function

    Public Property JointId() As Database.ObjectId Implements IRule.JointId
        Get
            Return mJointID
        End Get
        Set(ByVal value As Database.ObjectId)
            mJointID = value
        End Set
    End Property

    ''' <summary>
    ''' Fills the settings in three tiers: the first table row matching the column and plate
    ''' thickness, else the first row whose Comment reads Default in one of three spellings, else
    ''' hard-coded values. A missing table or any exception, even partway through LoadValuesFromRow,
    ''' ends in the hard-coded tier, which overwrites every field LoadValuesFromRow sets. Column
    ''' name and plate thickness are never changed here.
    ''' </summary>
    Private Sub loadDefaultValues()

        Dim foundData As Boolean = False

        'Read the table content
        Try
            If DotNetRoots.DatabaseAccess.AstorRules.Instance.TableExist("RULE_HDBoltCage_3") Then
                Dim hdBoltCageData As DataTable = DotNetRoots.DatabaseAccess.AstorRules.Instance.ReadTable("RULE_HDBoltCage_3")
                Dim foundRow As DataRow = Nothing

                ' Starts as a stock text and is overwritten by each scanned row's Comment, so
                ' after a match it holds that row's comment for the message printed below.
                Dim dataComment As String = DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190072)

                'Pass 1 check for exact match
                For rowCounter = 0 To hdBoltCageData.Rows.Count - 1
                    Dim MyRow As DataRow = hdBoltCageData.Rows(rowCounter)
                    Dim colName As String = MyRow("ColumnName").ToString
                    Dim baseThick As String = MyRow("BaseThick").ToString
                    dataComment = MyRow("Comment").ToString

                    ' Percent signs are stripped and the remainder must occur within the column
                    ' name, so a row value ABC% matches any name containing ABC, and a row that
                    ' becomes empty matches any column.
                    colName = colName.Replace("%", "")
                    If colName = "" Then
                        colName = m_sColumnName 'Assumption to match exact value passed by user
                    End If
                    ' A BaseThick of % matches any thickness; otherwise the text must equal the
                    ' thickness formatted by Double.ToString, so a 25 plate matches a row value of
                    ' 25 but not 25.0.
                    If baseThick = "%" Then
                        baseThick = m_dBasePlateThickness.ToString
                    End If

                    If (m_sColumnName.Contains(colName)) AndAlso (baseThick = m_dBasePlateThickness.ToString) Then
                        'The First match wins
                        foundRow = MyRow
                        foundData = True
                        Exit For
                    End If
                Next

                If foundData Then
                    LoadValuesFromRow(foundRow)
                    AcadToolFunctions.PrintMessage(DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190069) & " - " & dataComment, True)
                Else

                    '---------LOAD DEFAULTS IF NO DEFINITION ROW MATCHES CREITERIA-----------
                    'Select the First Row whose return value is True after the condition is matched
                    Dim DefaultRow() As DataRow =
                    hdBoltCageData.Select("Comment = 'Default' OR Comment = 'default' OR Comment = 'DEFAULT'")

                    ' Only the first Default row is used when several exist; with none, foundData
                    ' stays False and the hard-coded values below apply.
                    If (DefaultRow.Length > 0) Then
                        Dim MittelRow As DataRow = DefaultRow(0)
                        LoadValuesFromRow(MittelRow)
                        foundData = True
                        AcadToolFunctions.PrintMessage(DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190070), True)
                    End If
                End If
            End If
        Catch ex As Exception
            foundData = False
            AcadToolFunctions.PrintMessage("Error/Exception Load Defaults", True)
        End Try

        ' Fallback values used when nothing was loaded from the table; the spacing strings come
        ' from Strings helpers that choose defaults based on units.
        If (foundData = False) Then
            m_iInsertPlane = 0
            m_iBoltConfig = 1
            m_iProjectOrigin = eHDProjectionType.Proj_USBP
            m_iBoltShapeType = eHDCreateType.J_FlatType
            m_iBoltArranger = 0
            m_dProjection1 = 50
            m_dProjection2 = 150
            m_dProjection3 = 100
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
            m_iWasherPlates = 0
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
            AcadToolFunctions.PrintMessage(DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190071), True)
        End If
    End Sub

    ''' <summary>
    ''' Loads values from the specified DataRow into the member variables of the class.
    ''' </summary>
    ''' <param name="MyDataRow">The DataRow containing the values to be loaded.</param>
    Private Sub LoadValuesFromRow(ByVal MyDataRow As DataRow)
        ' Reads the same settings as Load from rule table columns named after the Save keys.
        ' ColumnName and BaseThick are not read because they are the match criteria, and
        ' BoltShapeType is taken as stored, without the J-flat correction Load applies.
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
