' Defines an Advance Steel joint rule that builds a circular anchor-bolt cage under a column and
' its base plate. Query takes the column and plate picks, registers them as the joint's inputs and
' fills every setting from a defaults table or hard-coded values. Save and Load move those
' settings by named keys, and GetRulePages binds dialog controls to the same key strings, so a key
' must agree in all three places. CreateObjects reads the settings and sets up an HDCreator that
' makes the bolts. Around those bolts it adds nuts, tie bars, washer plates, casings and welds,
' then hands every collected part to the joint in one call.
Imports Autodesk.AdvanceSteel.DotNetRoots.Units
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.Arrangement
Imports Autodesk.AdvanceSteel.Profiles
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Modeler
Imports Autodesk.AdvanceSteel.Contours
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess

''' <summary>
''' All cage settings live in these public fields. Query, loadDefaultValues and Load fill them, the
''' dialog edits them through their key names, and CreateObjects reads them on every rebuild.
''' </summary>
Public Class HDBoltCageIPlateCircular
    Implements IRule
#Region "variables HDBoltCage bolt plate config"
    ''' <summary>
    ''' Profile name of the picked column. It is set in Query and again in CreateObjects, and
    ''' loadDefaultValues tests it for containing a table row's ColumnName pattern.
    ''' </summary>
    Public m_sColumnName As String
    ''' <summary>
    ''' Thickness of the picked base plate, refreshed on every rebuild. loadDefaultValues compares
    ''' its ToString text against the table's BaseThick column.
    ''' </summary>
    Public m_dBasePlateThickness As Double
    Public m_iInsertPlane As Integer
    ''' <summary>
    ''' Key into the RULE_HDBoltCage_BoltConfig table. CreateObjects takes the bolt profile,
    ''' material, hole clearance and radius from the first row with this key, and throws there if no
    ''' row has it.
    ''' </summary>
    Public m_iBoltConfig As Integer
    Public m_iBoltShapeType As Integer
    ''' <summary>
    ''' Passed unchanged to HDCreator.CageBoltArranger. Load forces it to 0 for data stored without
    ''' version 1.
    ''' </summary>
    Public m_iBoltArranger As Integer
    ''' <summary>
    ''' Compared with eHDProjectionType values. eNoBasePlateLowerNutFixing skips the nut/washer
    ''' height and switches welding to a single weld that includes the plate, and Proj_TON adds the
    ''' nut/washer height to the projection.
    ''' </summary>
    Public m_iProjectOrigin As Integer
    ''' <summary>
    ''' Projection1 feeds GetProjectionFromUBP, Projection2 becomes HDCreator.LegExtension and
    ''' Projection3 becomes ProjectionOnFlatJ.
    ''' </summary>
    Public m_dProjection1 As Double
    Public m_dProjection2 As Double
    Public m_dProjection3 As Double
    ''' <summary>
    ''' Grout depth. It is added to the embedment, passed into the projection helper and used as the
    ''' upper offset where bar casings start.
    ''' </summary>
    Public m_dGrout As Double
    Public m_dEmbedment As Double
    ''' <summary>
    ''' Stored and bound under the key "ThreadLength1", not under its field name, and passed to
    ''' HDCreator as the item note.
    ''' </summary>
    Public m_sThreadNote As String
    Public m_dRotation As Double
    Public m_dXOffset As Double
    Public m_dYOffset As Double
    ''' <summary>
    ''' CreateObjects replaces this with the BoltProfile of the bolt-config row before building. The
    ''' value saved afterwards is therefore the one the last build used, not necessarily the one
    ''' loaded.
    ''' </summary>
    Public m_sBoltProfile As String
    Public m_dCentersDX As Double
    Public m_dCentersDY As Double
    ''' <summary>
    ''' Bolt counts passed with CentersDX/DY to HDCreator.SetSpacing. Load raises CentersNX to at
    ''' least 3 for data stored without version 1.
    ''' </summary>
    Public m_iCentersNX As Integer
    Public m_iCentersNY As Integer
    ''' <summary>
    ''' Any nonzero value becomes True in HDCreator.FlipCircularBoltVector.
    ''' </summary>
    Public m_iIgnoreInner As Integer
    ''' <summary>
    ''' Nonzero turns on washer plates, and only then can bar casings be built, because the casing
    ''' block sits inside the washer-plate block.
    ''' </summary>
    Public m_iWasherPlates As Integer
    Public m_dWasherThickness As Double
    Public m_dWasherWidth As Double
    ''' <summary>
    ''' Spacing text that Strings.GetSpacings parses into a list of distances. Each entry is taken
    ''' as a further step down from the previous depth.
    ''' </summary>
    Public m_sWasherPlateCenters As String
    Public m_iWasherPlateFixtureAbove As Integer
    Public m_iWasherPlateFixtureBelow As Integer
    ''' <summary>
    ''' Casing profile name, stored and bound under the key "BarCasing".
    ''' </summary>
    Public m_sCasingProfile As String
    Public m_iBarCase As Integer
    Public m_sTieBarProfile As String
    Public m_sTieBarCenters As String
    ''' <summary>
    ''' Tie-bar layout chosen by the Select Case in CreateObjects. Values outside 0 to 4 match no
    ''' case, so no tie bars are made and per-group welding stays possible.
    ''' </summary>
    Public m_iTieBarType As Integer
    Public m_iPlateFixtureAbove As Integer
    Public m_iPlateFixtureBelow As Integer
    ''' <summary>
    ''' Key into RULE_HDBoltCage_PlateConfig. CreateObjects looks up the row with this key and
    ''' throws if none exists. Load forces it to 0 for data stored without version 1.
    ''' </summary>
    Public m_iLowPlateType As Integer
    Public m_iLowPlateFixtureAbove As Integer
    Public m_iLowPlateFixtureBelow As Integer
    ''' <summary>
    ''' Spacing text parsed by Strings.GetSpacings in CreateObjects, in the same format as the other
    ''' centre strings.
    ''' </summary>
    Public m_sLowPlateFixCenters As String
#End Region
    ''' <summary>
    ''' Takes a column pick and then a base-plate pick, and uses only element 0 of each selection.
    ''' The two objects become the joint inputs in that order, and defaults are loaded only after
    ''' both fields are known.
    ''' </summary>
    Public Sub Query(ByVal UI As Autodesk.AdvanceSteel.ConstructionTypes.IUI) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.Query
        ' SelectObjects fills these codes. Only the two cancel codes are acted on, and any other
        ' code goes on to use the selection.
        Dim resultColumn As eUIErrorCodes
        Dim resultPlate As eUIErrorCodes
        ' The first pick is cast to StraightBeam and the second to Plate, and only element 0 of
        ' each selection is used. A cancelled pick aborts with an exception.
        Dim resultFilerObjects() = UI.SelectObjects(163, resultColumn)
        ' Both eCancel and eRTCancel abort the joint through an exception carrying a localised
        ' message, so no inputs or defaults are set.
        If resultColumn = eUIErrorCodes.eCancel OrElse resultColumn = eUIErrorCodes.eRTCancel Then
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190060))
        End If
        Dim resultFilerObjects2() = UI.SelectObjects(30287, resultPlate)
        If resultPlate = eUIErrorCodes.eCancel OrElse resultPlate = eUIErrorCodes.eRTCancel Then
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190060))
        End If
        ' Column first, plate second. CreateObjects depends on this order, reading element 0 as
        ' the StraightBeam and element 1 as the Plate.
        Dim result1 As IEnumerable(Of FilerObject) = New FilerObject() {resultFilerObjects(0), resultFilerObjects2(0)}
        If result1.Count = 2 Then
            m_sColumnName = CType(resultFilerObjects(0), StraightBeam).ProfName.ToString
            m_dBasePlateThickness = CType(resultFilerObjects2(0), Plate).Thickness
            Dim oJoint As Autodesk.AdvanceSteel.ConstructionTypes.IJoint
            ' If the joint cannot be opened, the inputs are not registered, but the fields above
            ' and the defaults below are still filled.
            oJoint = TryCast(DatabaseManager.Open(JointId), Autodesk.AdvanceSteel.ConstructionTypes.IJoint)
            If IsNothing(oJoint) Then
            Else
                ' Enumerable.Repeat(1, 2) gives {1, 1}, one flag value for each of the two input
                ' objects.
                oJoint.SetInputObjects(result1, Enumerable.Repeat(1, result1.Count).ToArray)
            End If
        Else
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190046))
        End If
        'Load Default Values for Beam/Plate selected
        loadDefaultValues()
    End Sub

    ''' <summary>
    ''' Writes version 1 first and then one item per setting. Load checks that version and reads the
    ''' items by the same key strings, so renaming a key here breaks reading of existing joints
    ''' unless Load is changed with it.
    ''' </summary>
    Public Sub Save(ByVal Filer As Autodesk.AdvanceSteel.ConstructionTypes.IFiler) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.Save
        'always write a version first
        Filer.WriteVersion(1)
        'now write your data - but remember to only save data you define in the .xu file
        'anything inherited from a base rule is save by that same base rule
        Filer.WriteItem(m_sColumnName, "ColumnName")
        ' The key names differ from the field names in places, for example m_sThreadNote goes to
        ' "ThreadLength1" and m_sCasingProfile goes to "BarCasing". GetRulePages binds to these
        ' same key strings.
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

    ''' <summary>
    ''' Reads the version, then each setting by key with Convert or DirectCast, and finally
    ''' overrides a few selections when the version is below 1.
    ''' </summary>
    Public Sub Load(ByVal Filer As Autodesk.AdvanceSteel.ConstructionTypes.IFiler) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.Load
        Dim bForceInitiateBecauseNotStoredinJobFile = False
        ' Sets the shared Common.JOINTNAME each time a joint of this rule is loaded, so shared
        ' helpers that read it see this rule's name.
        Common.JOINTNAME = "HDBoltCageIPlateCircular"
        'always load the version first - to know what you load
        Dim version = Filer.ReadVersion()
        ' Data saved before version 1 does not store a few selections, so they are forced after
        ' reading and the dialog shows the right parameters.
        bForceInitiateBecauseNotStoredinJobFile = (version < 1)
        'now read your data - but remember to only load data you define in the .xu file
        'anything inherited from a base rule is load by that same base rule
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
        ' DirectCast only succeeds if the stored item is a String or Nothing. Any other stored
        ' type throws InvalidCastException.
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
        'Low Plate config
        m_iLowPlateType = Convert.ToInt32(Filer.ReadItem("LowPlateType"))
        m_iLowPlateFixtureAbove = Convert.ToInt32(Filer.ReadItem("LowPlateFixAbove"))
        m_iLowPlateFixtureBelow = Convert.ToInt32(Filer.ReadItem("LowPlateFixBelow"))
        m_sLowPlateFixCenters = DirectCast(Filer.ReadItem("LowPlateCenters"), String)
        'misc
        If bForceInitiateBecauseNotStoredinJobFile Then

            ' These setting are to identify the correct parameters to display on UI
            m_iBoltShapeType = eHDCreateType.I_Type
            ' Because Save always writes version 1, these overrides apply only to data stored
            ' without that version.
            m_iBoltArranger = 0
            m_iLowPlateType = 0
            ' Example: a stored CentersNX of 2 becomes 3, while 5 is kept.
            If m_iCentersNX <= 2 Then
                m_iCentersNX = 3
            End If
            m_iWasherPlates = 1

        End If
    End Sub

    Public Sub GetRulePages(ByVal Builder As Autodesk.AdvanceSteel.ConstructionTypes.IRuleUIBuilder) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.GetRulePages
        ' Sets the sheet prompt, the first-page bitmap and the sheet size from resource ids. Each
        ' page below is built by BuildRulePage, and its controls are added to that page's returned
        ' index.
        Builder.SheetPromptId = 190257
        Builder.FirstPageBitmapIdx = 190033
        Builder.SheetDimension = IRuleUIBuilder.eSheetDimension.eSmall
        'Bolt Config Page
        Dim pageNum0 = Builder.BuildRulePage(190540, -1, 190024)
        ' Custom selectors are filled from the named rules table, and the chosen value is stored
        ' under "BoltConfig". CreateObjects later uses that value as the lookup key in the same
        ' table.
        Builder.AddSelectorCustom(pageNum0, AstCrtlDb.Instance.readUPS_PRP(190550), "BoltConfig", "RULE_HDBoltCage_BoltConfig")
        ' Distance and angle text boxes pass a unit type so values are shown and entered in the
        ' drawing's units. Integer and string boxes pass none.
        Builder.AddTextBox(pageNum0, AstCrtlDb.Instance.readUPS_PRP(190551), "CentersDX", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(pageNum0, AstCrtlDb.Instance.readUPS_PRP(190552), "CentersNX", GetType(Integer))
        Builder.AddTextBox(pageNum0, AstCrtlDb.Instance.readUPS_PRP(190553), "Rotation", GetType(Double), Unit.eUnitType.kAngle)
        Builder.AddTextBox(pageNum0, AstCrtlDb.Instance.readUPS_PRP(190554), "XOffset", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(pageNum0, AstCrtlDb.Instance.readUPS_PRP(190555), "YOffset", GetType(Double), Unit.eUnitType.kDistance)
        'Projection Page
        Dim pageNum1 = Builder.BuildRulePage(190541, -1, 190012)
        Builder.AddSelectorCustom(pageNum1, AstCrtlDb.Instance.readUPS_PRP(190560), "ProjectionOrigin", "RULE_HDBoltCage_ProjectionOrigin")
        Builder.AddTextBox(pageNum1, AstCrtlDb.Instance.readUPS_PRP(190561), "Projection1", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(pageNum1, AstCrtlDb.Instance.readUPS_PRP(190562), "GroutThickness", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(pageNum1, AstCrtlDb.Instance.readUPS_PRP(190563), "Embedment", GetType(Double), Unit.eUnitType.kDistance)
        ' Bound to "ThreadLength1", which is the key that m_sThreadNote is saved and loaded under.
        Builder.AddTextBox(pageNum1, AstCrtlDb.Instance.readUPS_PRP(190564), "ThreadLength1", GetType(String))
        Builder.AddCheckBox(pageNum1, AstCrtlDb.Instance.readUPS_PRP(190565), "IgnoreInner")
        'Plate fixture page
        Dim pageNum2 = Builder.BuildRulePage(190542, -1, 190013)
        Builder.AddSelectorCustom(pageNum2, AstCrtlDb.Instance.readUPS_PRP(190566), "PlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(pageNum2, AstCrtlDb.Instance.readUPS_PRP(190567), "PlateFixBelow", "RULE_HDBoltCage_PlateFixture")
        'Tie Bar config page
        Dim pageNum3 = Builder.BuildRulePage(190543, -1, 190014)
        Builder.AddSelectorCustom(pageNum3, AstCrtlDb.Instance.readUPS_PRP(190568), "TieBarType", "RULE_HDBoltCage_TieBarTypesCirc")
        ' Profile selector whose allowed shapes come from
        ' Common.GetJointsGUIAllowedShapeRestriction for the "TieBarProfile" entry with the listed
        ' shape code.
        Builder.AddSelector(pageNum3, IRuleUIBuilder.eSelectorType.selectorProfile, AstCrtlDb.Instance.readUPS_PRP(190569), "TieBarProfile", Common.GetJointsGUIAllowedShapeRestriction("HDBoltCage", "TieBarProfile", New List(Of String) From {"D"}))
        Builder.AddTextBox(pageNum3, AstCrtlDb.Instance.readUPS_PRP(190570), "TieBarCenters", GetType(String))
        'Washer page
        Dim pageNum5 = Builder.BuildRulePage(190544, -1, 190016)
        ' Check boxes bind integer settings: WasherPlates here and BarCase at the end of this
        ' page. CreateObjects treats any value above 0 as on.
        Builder.AddCheckBox(pageNum5, AstCrtlDb.Instance.readUPS_PRP(190571), "WasherPlates")
        Builder.AddTextBox(pageNum5, AstCrtlDb.Instance.readUPS_PRP(190572), "WasherThickness", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(pageNum5, AstCrtlDb.Instance.readUPS_PRP(190573), "WasherWidth", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(pageNum5, AstCrtlDb.Instance.readUPS_PRP(190574), "WasherPlateCenters", GetType(String))
        Builder.AddSelectorCustom(pageNum5, AstCrtlDb.Instance.readUPS_PRP(190575), "WasherPlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(pageNum5, AstCrtlDb.Instance.readUPS_PRP(190576), "WasherPlateFixBelow", "RULE_HDBoltCage_PlateFixture")
        Builder.AddCheckBox(pageNum5, AstCrtlDb.Instance.readUPS_PRP(190577), "BarCase")
        ' The restriction lookup uses the entry name "BarCasingProfile", but the control is bound
        ' to the "BarCasing" key under which m_sCasingProfile is stored.
        Builder.AddSelector(pageNum5, IRuleUIBuilder.eSelectorType.selectorProfile, AstCrtlDb.Instance.readUPS_PRP(190578), "BarCasing", Common.GetJointsGUIAllowedShapeRestriction("HDBoltCage", "BarCasingProfile", New List(Of String) From {"O"}))
    End Sub

    ''' <summary>
    ''' Rebuilds every cage part from the inputs and settings. Any exception inside the Try is
    ''' caught and printed, and the joint still receives whatever parts were collected before it.
    ''' </summary>
    Public Sub CreateObjects() Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.CreateObjects
        Dim bAllowWeldPerBoltGroup As Boolean = True
        Dim oJoint As Autodesk.AdvanceSteel.ConstructionTypes.IJoint
        oJoint = TryCast(DatabaseManager.Open(JointId), Autodesk.AdvanceSteel.ConstructionTypes.IJoint)
        Dim lReferencedObjs As IEnumerable(Of Autodesk.AdvanceSteel.CADAccess.FilerObject)
        lReferencedObjs = oJoint.InputObjects
        ' Running counters handed to the helper calls of each part kind, so parts of one kind made
        ' in different loops share one sequence.
        Dim iNutIndex As Integer = 0
        Dim iWeldIndex As Integer = 0
        Dim iWasherIndex As Integer = 0
        Dim iBarIndex As Integer = 0

        ' Collects the CreatedObjectInformation of every part. SetCreatedObjects receives this
        ' list at the end, even when it is empty.
        Dim ObjectsToAdd As New List(Of Autodesk.AdvanceSteel.ConstructionTypes.CreatedObjectInformation)
        Try
            ' Expects exactly the two inputs registered by Query, in column-then-plate order.
            If lReferencedObjs.Count = 2 Then
                Dim ReferencedObj1, ReferencedObj2 As FilerObject
                ReferencedObj1 = lReferencedObjs.ElementAt(0)
                ReferencedObj2 = lReferencedObjs.ElementAt(1)
                If ReferencedObj1 Is Nothing OrElse ReferencedObj2 Is Nothing Then
                Else
                    '##################
                    ' Initialisation vars
                    '##################
                    Dim drowBoltConfig As System.Data.DataRow = (From myRow In Common.GetDatabaseData("RULE_HDBoltCage_BoltConfig") Where myRow.Field(Of Integer)("Key") = m_iBoltConfig Select myRow).First
                    Dim tblNut = Common.GetDatabaseData("RULE_HDBoltCage_Nut")
                    Dim tblWasher = Common.GetDatabaseData("RULE_HDBoltCage_Washer")
                    Dim tblFixture = Common.GetDatabaseData("RULE_HDBoltCage_PlateFixture")
                    ' Same First rule for the plate-config table with key m_iLowPlateType. A
                    ' missing row stops the build here.
                    Dim drowLowPlate As System.Data.DataRow = (From myRow In Common.GetDatabaseData("RULE_HDBoltCage_PlateConfig") Where myRow.Field(Of Integer)("Key") = m_iLowPlateType Select myRow).First
                    Dim dNutWasherTotalHeight As Double = 0.0

                    ' The nut/washer stack height for the above-plate fixture is left at 0 for the
                    ' no-base-plate option. It is then added only in the Proj_TON case of the
                    ' projection.
                    If m_iProjectOrigin <> eHDProjectionType.eNoBasePlateLowerNutFixing Then
                        dNutWasherTotalHeight = Common.GetNutsWasherHeight(m_iPlateFixtureAbove, tblFixture, tblNut, tblWasher)
                    End If
                    ' Each list is parsed from its spacing string. An empty list simply skips the
                    ' loop that uses it.
                    Dim dTieBarSpacings As List(Of Double) = Strings.GetSpacings(m_sTieBarCenters)
                    Dim dLowPlateFixture As List(Of Double) = Strings.GetSpacings(m_sLowPlateFixCenters)
                    Dim dWasherPlateSpacing As List(Of Double) = Strings.GetSpacings(m_sWasherPlateCenters)
                    ' Reason: Issue when the user change the bolt shape but the Algorithm expect a rectangular bolt projection.
                    ' Search more details with word "bolt-shapes" in the current souce code
                    m_sBoltProfile = drowBoltConfig("BoltProfile").ToString
                    ' Bolt material comes from the same bolt-config row as the bolt profile.
                    Dim sBoltMaterial As String = drowBoltConfig("BoltMaterial").ToString
                    ' The H1 value of the bolt profile is used as the stud width. Half of it sets
                    ' tie-bar spacing, and the hole diameter adds the row's HoleClear to it.
                    Dim dStudWidth = ProfilesManager.GetProfileType(New ProfileName(m_sBoltProfile)).GetDSTVValues.H1

                    '##################
                    ' Anchor beams and bar configuration
                    '##################

                    Dim StraightBeamObj As StraightBeam = TryCast(ReferencedObj1, StraightBeam)
                    Dim PlateBaseObj As Plate = TryCast(ReferencedObj2, Plate)
                    Dim p1 As Integer = 0
                    m_sColumnName = StraightBeamObj.ProfName.ToString
                    m_dBasePlateThickness = PlateBaseObj.Thickness
                    Dim oHole As Common.HoleData
                    ' Example: a stud width of 20 with HoleClear 6 gives a 26 hole in each washer
                    ' plate.
                    oHole.Diameter = dStudWidth + Convert.ToDouble(drowBoltConfig("HoleClear"))
                    ' A 1 by 1 rectangular arranger with zero spacing gives one hole. Its drill
                    ' point is set later, for each washer plate, to that plate's bolt point.
                    oHole.HoleArranger = New RectangularArranger(New Matrix2d(), 0, 0, 1, 1)
                    oHole.HoleType = Hole.eHoleType.kRound
                    Dim intR As New IntersectionRay(PlateBaseObj, BodyContext.eBodyContext.kNormal, 500, 500)
                    ' The ray starts at the column start point and runs along the column axis. If
                    ' it misses the plate body, no part and no weld is created.
                    Dim vActDir As Vector3d = Geometry.GetVectorBetweenPoints(StraightBeamObj.GetPointAtStart, StraightBeamObj.GetPointAtEnd)
                    If intR.IntersectWith(StraightBeamObj.GetPointAtStart, vActDir, p1) Then
                        ' The lowest intersection point on the plate body becomes the cage
                        ' reference point given to HDCreator.
                        Dim oPointBottom As Point3d = intR.GetLowestZPoint
                        ' Create Anchors
                        Dim oHD As HDCreator
                        oHD = New HDCreator(m_iBoltShapeType, m_iProjectOrigin, oPointBottom)
                        ' eRefEnd starts as 3. Only values 1 and 2 choose the start or end
                        ' physical coordinate system, and any other value leaves InsertMatrix as
                        ' Nothing when SetInsertVectors runs.
                        Dim eRefEnd As Beam.eEnd = CType(3, Beam.eEnd)
                        Geometry.GetCloesetEndPoint(StraightBeamObj, oPointBottom, eRefEnd)
                        Dim InsertMatrix As Matrix3d = Nothing
                        Select Case eRefEnd
                            Case 1
                                InsertMatrix = StraightBeamObj.PhysCSStart
                            Case 2
                                InsertMatrix = StraightBeamObj.PhysCSEnd
                        End Select
                        oHD.SetInsertVectors(InsertMatrix)
                        oHD.BasePlateThickness = PlateBaseObj.Thickness
                        ' Rotation is entered in degrees and HDCreator needs radians. For example,
                        ' 90 becomes about 1.5708.
                        oHD.Rotation_Rad = Geometry.DegreesToRadians(m_dRotation)
                        oHD.SetOffset(m_dXOffset, m_dYOffset)
                        oHD.LegExtension = m_dProjection2
                        ' Constant takes Radius straight from the row. FromFormula evaluates the
                        ' row's Radius text against the bolt profile. Any other radius type leaves
                        ' oHD.Radius unchanged.
                        Dim iRadiusType As Integer = Convert.ToInt32(drowBoltConfig("RadiusType"))
                        Select Case iRadiusType
                            Case HDCreator.eRadiusType.Constant
                                oHD.Radius = Convert.ToDouble(drowBoltConfig("Radius"))
                            Case HDCreator.eRadiusType.FromFormula
                                'use formula
                                oHD.Radius = Strings.GetDiameterFromFormula(drowBoltConfig("Radius").ToString, m_sBoltProfile)
                        End Select
                        oHD.SetSpacing(m_dCentersDX, m_dCentersDY, m_iCentersNX, m_iCentersNY)
                        oHD.SetItemNote = m_sThreadNote
                        ' The thickness passed to the helper is the plate thickness, plus the
                        ' nut/washer stack only for Proj_TON. Example: a 25 plate with a 30 stack
                        ' gives 55 under Proj_TON and 25 otherwise.
                        oHD.ProjectionFromUBP = Common.GetProjectionFromUBP(m_iProjectOrigin, m_dProjection1, PlateBaseObj.Thickness + If(m_iProjectOrigin = eHDProjectionType.Proj_TON, dNutWasherTotalHeight, 0.0), m_dGrout)
                        oHD.ProjectionOnFlatJ = m_dProjection3
                        ' Embedment is measured from the plate underside through the grout. With
                        ' the hard-coded defaults this is 300 + 30 = 330.
                        oHD.EmbedmentFromUBP = m_dEmbedment + m_dGrout
                        oHD.BarProfile = m_sBoltProfile
                        oHD.Material = sBoltMaterial
                        ' ToInt16 then ToBoolean maps 0 to False and any nonzero value to True.
                        oHD.FlipCircularBoltVector = Convert.ToBoolean(Convert.ToInt16(m_iIgnoreInner))
                        oHD.SetCageShape = Enums.eCageShape.CageCircular
                        oHD.CageBoltArranger = m_iBoltArranger
                        Dim oPartsList As New List(Of FilerObject)
                        Dim oPolyListREf As New List(Of PolyBeam)
                        ' Starts True, and any tie-bar case 1 to 4 clears it. It decides between
                        ' one weld per bolt group and one weld for all parts.
                        Dim bWeldPerBoltGroup As Boolean = True
                        ' Create fills oPolyListREf with the anchor PolyBeams. Nuts, tie bars,
                        ' washer plates and casings are built only when Create returns True.
                        If oHD.Create(oPolyListREf) Then
                            Dim iFinalizeObjects As Integer = 0
                            For Each PolBeam In oPolyListREf
                                oPartsList.Add(PolBeam)
                                ' Each anchor is registered under "Anchor_Bolt", with
                                ' iFinalizeObjects as its running index starting at 0.
                                FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(PolBeam, ObjectsToAdd, "Anchor_Bolt", iFinalizeObjects)
                                iFinalizeObjects = iFinalizeObjects + 1
                            Next
                            For Each oBg In oHD.p_CreatedBolts
                                ' Nuts and washers go on each bolt group's upper points above the
                                ' plate and on its lower points below it. Only a fixture value
                                ' above 0 produces them.
                                If m_iPlateFixtureAbove > 0 Then
                                    Dim oListFollowers As New List(Of FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureAbove, eHDCageSide.Above, oBg.GetUpperPoints, oHD.InsertMatrix, tblFixture, tblNut, tblWasher, ObjectsToAdd, iNutIndex, oListFollowers)
                                    If oListFollowers.Count > 0 Then
                                        oPartsList.AddRange(oListFollowers)
                                        oBg.AddParts = oListFollowers
                                    End If
                                End If
                                If m_iPlateFixtureBelow > 0 Then
                                    Dim oListFollowers As New List(Of FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureBelow, eHDCageSide.Below, oBg.GetLowerPoints, oHD.InsertMatrix, tblFixture, tblNut, tblWasher, ObjectsToAdd, iNutIndex, oListFollowers)
                                    If oListFollowers.Count > 0 Then
                                        oPartsList.AddRange(oListFollowers)
                                        oBg.AddParts = oListFollowers
                                    End If
                                End If
                            Next
                            '########################
                            'TIE BARS
                            '########################
                            ' This section will check all tie bar needs in the column.
                            ' For each offset the script will collect the points at the offset and will send the those points to the Tie Bar creator to do its magic.
                            ' As for now Tie bar types are:
                            ' 0 = None
                            ' 1 = Two per bolt
                            ' 2 = Internal Ring
                            ' 3 = External Ring
                            ' 4 = Both
                            Dim dTotalTieBarOffset As Double = 0.0
                            Dim iTieBarIndex As Integer = 0
                            ' The tie-bar diameter is read from the profile's H1 even when the
                            ' tie-bar type is 0, so m_sTieBarProfile must always name a valid
                            ' profile.
                            Dim dTieBarDiameter As Double = Autodesk.AdvanceSteel.Profiles.ProfilesManager.GetProfileType(New Autodesk.AdvanceSteel.Profiles.ProfileName(m_sTieBarProfile)).GetDSTVValues.H1
                            Dim dHalftieBarHDistance As Double

                            ' The half distance is half the casing or stud width plus half the
                            ' tie-bar diameter. Example: stud 20 and tie bar 10 give 15; a 33.7
                            ' casing with the same bar gives 21.85.
                            If m_iBarCase > 0 Then
                                'If the bars have casings
                                dHalftieBarHDistance = Autodesk.AdvanceSteel.Profiles.ProfilesManager.GetProfileType(New Autodesk.AdvanceSteel.Profiles.ProfileName(m_sCasingProfile)).GetDSTVValues.H1 / 2 + dTieBarDiameter / 2
                            Else
                                dHalftieBarHDistance = dStudWidth / 2 + dTieBarDiameter / 2
                            End If

                            For Each dTieOfset As Double In dTieBarSpacings
                                dTotalTieBarOffset = dTotalTieBarOffset - dTieOfset
                                Dim oCenterPoint As Point3d = Nothing
                                ' GetPointsAtOffset fills oCenterPoint, which only tie-bar type 4
                                ' passes on to CreateTieBars.
                                Dim oPntsAtcOfset As List(Of Point3d) = oHD.GetPointsAtOffset(dTotalTieBarOffset, oCenterPoint)
                                ' An offset with no bolt points produces no tie bars for that
                                ' offset.
                                If oPntsAtcOfset.Count > 0 Then
                                    Select Case m_iTieBarType

                                        ' Every case uses the same profile, points and half
                                        ' distances. The cases differ in the sixth argument, the
                                        ' width passed as the seventh, and whether the ring flag
                                        ' and centre point are passed last.
                                        Case Is = 0
                                        ' do nothing
                                        Case Is = 1
                                            ' Tie bar type 1 = Two per bolt
                                            Dim StudsList1 = Common.CreateTieBars(m_sTieBarProfile, oPntsAtcOfset, dHalftieBarHDistance, dHalftieBarHDistance, True, True, dStudWidth / 2, ObjectsToAdd, iTieBarIndex, False, Nothing)
                                            oPartsList.AddRange(StudsList1)
                                            bWeldPerBoltGroup = False
                                        Case Is = 2
                                            ' Tie bar type 2 = Internal ring
                                            Dim StudsList2 = Common.CreateTieBars(m_sTieBarProfile, oPntsAtcOfset, dHalftieBarHDistance, dHalftieBarHDistance, True, True, 0, ObjectsToAdd, iTieBarIndex, False, Nothing)
                                            oPartsList.AddRange(StudsList2)
                                            bWeldPerBoltGroup = False
                                        Case Is = 3
                                            ' Tie bar type 3 = External ring
                                            Dim StudsList3 = Common.CreateTieBars(m_sTieBarProfile, oPntsAtcOfset, dHalftieBarHDistance, dHalftieBarHDistance, True, False, 0, ObjectsToAdd, iTieBarIndex, False, Nothing)
                                            oPartsList.AddRange(StudsList3)
                                            bWeldPerBoltGroup = False
                                        Case Is = 4
                                            ' Tie bar type 4 = Both
                                            Dim StudsList4 = Common.CreateTieBars(m_sTieBarProfile, oPntsAtcOfset, dHalftieBarHDistance, dHalftieBarHDistance, True, False, 0, ObjectsToAdd, iTieBarIndex, True, oCenterPoint)
                                            oPartsList.AddRange(StudsList4)
                                            bWeldPerBoltGroup = False

                                    End Select
                                End If
                            Next

                            '########################
                            'WASHER PLATES
                            '########################
                            ' This section create washer plates
                            dTotalTieBarOffset = 0
                            If m_iWasherPlates > 0 Then
                                'loop for each washer plate referenced in the list
                                For Each WasherPlateDistance As Double In dWasherPlateSpacing
                                    dTotalTieBarOffset = dTotalTieBarOffset - WasherPlateDistance
                                    Dim oCenterPoint As Point3d = Nothing
                                    Dim oPntsAtcOfset As List(Of Point3d) = oHD.GetPointsAtOffset(dTotalTieBarOffset, oCenterPoint)
                                    Dim dWasherUpperHeight As Double = 0.0
                                    Dim dWasherLowerHeight As Double = 0.0
                                    If oPntsAtcOfset.Count > 0 Then
                                        'loop incoming bolts points
                                        For Indx As Integer = 0 To oPntsAtcOfset.Count - 1
                                            'get the corresponding bolt shaft direction vector
                                            Dim DirVector As Vector3d = oHD(Indx)
                                            Dim Zvector As Vector3d = Geometry.GetMatrixComponent(oHD.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector)
                                            ' The plate's second axis is the inverse of the shaft
                                            ' direction crossed with the insert Z axis, so each
                                            ' plate lines up with its own bolt.
                                            Dim yVec As Vector3d = DirVector.CrossProduct(Zvector)
                                            ' The hole's drill point is replaced with the current
                                            ' bolt point, so each washer plate gets a single hole
                                            ' at its own bolt.
                                            oHole.DrillPoints = oPntsAtcOfset.GetRange(Indx, 1)
                                            ' Makes a square plate of side m_dWasherWidth and
                                            ' thickness m_dWasherThickness at the bolt point. The
                                            ' plate is added to oPartsList and its information to
                                            ' ObjectsToAdd.
                                            Create.CreateRefPlateAtPoint(ObjectsToAdd,
                                                                         m_dWasherWidth,
                                                                         m_dWasherWidth,
                                                                         m_dWasherThickness,
                                                                         oPntsAtcOfset.Item(Indx),
                                                                         DirVector,
                                                                         Geometry.GetVectorInverse(yVec, False),
                                                                         0.0,
                                                                         0.0,
                                                                         oHole,
                                                                         oPartsList,
                                                                         iWasherIndex,
                                                                         Enums.eCageShape.CageRectangular)
                                            ' After any plate is made, the above-side nuts are
                                            ' shifted up by the washer thickness along the insert
                                            ' Z axis. The below-side height stays 0, so those nuts
                                            ' sit at the bolt points.
                                            dWasherUpperHeight = m_dWasherThickness

                                        Next
                                        'add nuts
                                        If m_iWasherPlateFixtureAbove > 0 Then
                                            Dim vNutDirAbove As Vector3d = Geometry.GetMatrixComponent(oHD.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector)
                                            ' Nuts above are placed at the offset points moved
                                            ' along the insert Z axis by the upper height, and
                                            ' they are added to oPartsList directly.
                                            Create.CreateNutsWasher(m_sBoltProfile, m_iWasherPlateFixtureAbove, eHDCageSide.Above, Geometry.GetPointsAdjustedByVector(oPntsAtcOfset, vNutDirAbove, dWasherUpperHeight),
                                                                    oHD.InsertMatrix, tblFixture, tblNut, tblWasher, ObjectsToAdd, iNutIndex, oPartsList)

                                        End If
                                        If m_iWasherPlateFixtureBelow > 0 Then
                                            'means that normal vector will be inversed
                                            Dim vNutDirBelow As Vector3d = Geometry.GetVectorInverse(Geometry.GetMatrixComponent(oHD.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False)
                                            Create.CreateNutsWasher(m_sBoltProfile, m_iWasherPlateFixtureBelow, eHDCageSide.Below, Geometry.GetPointsAdjustedByVector(oPntsAtcOfset, vNutDirBelow, dWasherLowerHeight),
                                                                    oHD.InsertMatrix, tblFixture, tblNut, tblWasher, ObjectsToAdd, iNutIndex, oPartsList)

                                        End If

                                    End If
                                Next
                                '########################
                                'BAR CASING
                                '########################
                                ' this section creates the bar casing as regular beams
                                If m_iBarCase > 0 Then
                                    Dim oCenterPoint As Point3d = Nothing
                                    'we get all the bolt points at the back of the plate now
                                    Dim oPntsAtcOfsetBps As List(Of Point3d) = oHD.GetPointsAtOffset(-m_dGrout, oCenterPoint)
                                    Dim oPntsAtcOfsetwasher As List(Of Point3d) = oHD.GetPointsAtOffset(dTotalTieBarOffset + m_dWasherThickness, oCenterPoint)

                                    'lets create the bar casing as regular beams
                                    If oPntsAtcOfsetBps.Count = oPntsAtcOfsetwasher.Count Then
                                        ' One casing beam per bolt, between the washer-side point
                                        ' and the point below the plate, with its direction taken
                                        ' from that bolt's shaft vector.
                                        For Indx As Integer = 0 To oPntsAtcOfsetwasher.Count - 1
                                            Dim DirVector As Vector3d = oHD(Indx)
                                            Create.CreateBeam2Points(m_sCasingProfile, DirVector, oPntsAtcOfsetwasher(Indx), oPntsAtcOfsetBps(Indx), ObjectsToAdd, "AnchorBeam", iBarIndex, oPartsList)
                                        Next
                                    Else
                                        ' if quantity of points aren't the same at the back of the plate and anchor washer there's a deformation in one part and can be cause of issues rather do not create the beams
                                        AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190061), True)
                                    End If

                                End If
                            End If
                        End If
                        '####################################
                        '#### WELDING
                        '####################################
                        If m_iProjectOrigin = eHDProjectionType.eNoBasePlateLowerNutFixing Then
                            ' Add PlateBaseObj to the List of previously created anchors, added into the weld
                            oPartsList.Add(PlateBaseObj)
                            ' Create the peripheral weld for the studs under the base
                            Create.CreateWeldAt(ObjectsToAdd, 9, 6, oPartsList.ToArray, oHD.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, iWeldIndex)
                        ElseIf bWeldPerBoltGroup Then
                            If bWeldPerBoltGroup = bAllowWeldPerBoltGroup Then
                                ' Each bolt group gets its own weld of its own objects at its
                                ' WeldPoint, and iWeldIndex continues across the groups.
                                For Each oBg As BoltGroup In oHD.p_CreatedBolts
                                    Create.CreateWeldAt(ObjectsToAdd,
                                                        22,
                                                        3,
                                                        oBg.GetBoltGroupObjects.ToArray,
                                                        oBg.WeldPoint, Vector3d.kXAxis, Vector3d.kYAxis, iWeldIndex)

                                Next
                            End If
                        Else
                            ' Reached when a tie-bar case cleared the per-group flag. One weld
                            ' then joins every collected part at the cage origin.
                            Create.CreateWeldAt(ObjectsToAdd, 22, 3, oPartsList.ToArray, oHD.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, iWeldIndex)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' The message carries the exception text, and processing goes on to hand over the
            ' parts already collected.
            AcadToolFunctions.PrintMessage("Error/Exception Create Objects - " & ex.Message, True)
        End Try


        ' Replaces the joint's created objects with this list. A list emptied by an early failure
        ' leaves the joint with no parts.
        oJoint.SetCreatedObjects(ObjectsToAdd, True)

    End Sub

    Public Function GetTableName() As String Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.GetTableName
        ' Names the rules table with its prefix. loadDefaultValues reads the same table by its
        ' bare name, "RULE_HDBoltCage_8".
        Return "AstorRules.RULE_HDBoltCage_8"
    End Function

    ''' <summary>
    ''' Set by the host. Query and CreateObjects both open the joint through this id.
    ''' </summary>
    Public Property JointId As Autodesk.AdvanceSteel.CADLink.Database.ObjectId Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.JointId
        Get
            Return mJointID
        End Get
        Set(value As Autodesk.AdvanceSteel.CADLink.Database.ObjectId)
            mJointID = value
        End Set
    End Property
#Region "Load Default Values"
    Dim mJointID As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = Nothing
    ''' <summary>
    ''' Goes through the table rows in order, and the first row matching the picked column and plate
    ''' wins. Failing that, it uses the first row marked Default, and failing that too, the
    ''' hard-coded values. Each outcome prints its own localised message.
    ''' </summary>
    Private Sub loadDefaultValues()
        Dim bIsValueFoundInTable As Boolean = False
        Try
            If (AstorRules.Instance.TableExist("RULE_HDBoltCage_8")) Then

                Dim tbl As System.Data.DataTable = AstorRules.Instance.ReadTable("RULE_HDBoltCage_8")
                Dim dRowVal As System.Data.DataRow = Nothing
                Dim sComm As String = AstCrtlDb.Instance.readGUI_PRP(190072)
                For i As Integer = 0 To tbl.Rows.Count - 1
                    Dim dRow As System.Data.DataRow = tbl.Rows(i)
                    ' Every "%" is removed from ColumnName, and the rest must be contained in the
                    ' picked name. Example: "UC%" becomes "UC", which matches "UC 254x254x73". A
                    ' row holding only "%" or nothing matches any column.
                    Dim sBeamLike = dRow("ColumnName").ToString
                    Dim sBasPlateThickLike = dRow("BaseThick").ToString
                    ' sComm is overwritten on each row. Exit For stops the loop, so on a match it
                    ' holds the matched row's comment for the message below.
                    sComm = dRow("Comment").ToString
                    sBeamLike = sBeamLike.Replace("%", "")
                    If sBeamLike = "" Then
                        sBeamLike = m_sColumnName
                    End If
                    ' A BaseThick of "%" matches any thickness. Any other value must equal the
                    ' thickness's ToString text exactly, which follows the current culture, so a
                    ' row holding "25" matches 25.0 but not 25.5.
                    If sBasPlateThickLike = "%" Then
                        sBasPlateThickLike = m_dBasePlateThickness.ToString
                    End If
                    If m_sColumnName.Contains(sBeamLike) AndAlso sBasPlateThickLike = m_dBasePlateThickness.ToString Then
                        dRowVal = dRow
                        bIsValueFoundInTable = True
                        Exit For
                    End If
                Next
                If bIsValueFoundInTable Then
                    Dim aRow = dRowVal
                    LoadValuesFromRow(aRow)
                    AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190069) & " - " & sComm, True)
                Else
                    ' The fallback row is the first one whose Comment is Default in any of these
                    ' three spellings.
                    Dim selectedRows() As System.Data.DataRow = tbl.Select("Comment = 'Default' OR Comment = 'default' OR Comment = 'DEFAULT'")
                    If selectedRows.Length > 0 Then
                        Dim aRow = selectedRows(0)
                        LoadValuesFromRow(aRow)
                        bIsValueFoundInTable = True

                        AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190070), True)
                    End If

                End If
            End If

        Catch ex As Exception
            ' Any failure while reading or converting a row falls back to the hard-coded values.
            ' That block overwrites every field it assigns, including values a partial row read
            ' may already have set.
            bIsValueFoundInTable = False
            AcadToolFunctions.PrintMessage("Error/Exception Load Defaults", True)
        End Try

        ' Used when no table row applied. These values also decide what a first build draws.
        If Not bIsValueFoundInTable Then
            ' default values for bolt cage based col to base plate
            m_iInsertPlane = 0 'xy

            m_iBoltConfig = 1
            m_iProjectOrigin = eHDProjectionType.Proj_USBP
            m_iBoltShapeType = eHDCreateType.I_Type
            m_iBoltArranger = 0
            m_dProjection1 = 50
            m_dProjection2 = 150
            m_dProjection3 = 100
            m_dGrout = 30
            m_dEmbedment = 300
            m_sThreadNote = ""

            m_sBoltProfile = "NZS_Round#@§@#RMS20" 'M20
            m_dCentersDX = 200
            m_dCentersDY = 300
            m_iCentersNX = 6
            m_iCentersNY = 6
            m_iIgnoreInner = 0

            m_iTieBarType = 0 'none
            m_sTieBarProfile = "NZS_Round#@§@#RMS10"
            ' Spacing defaults come from helpers that read the current units, so the strings
            ' follow the drawing's unit system.
            m_sTieBarCenters = Strings.LoadSpacingDefaultsTBBasedOnUnits()

            m_iWasherPlates = 1 'one washer plate
            m_dWasherThickness = 5
            m_dWasherWidth = 100
            m_sWasherPlateCenters = "250"
            ' The final washer spacing is whatever the units-based helper returns.
            m_sWasherPlateCenters = Strings.LoadSpacingDefaultsWBasedOnUnits()
            m_iWasherPlateFixtureAbove = 0
            m_iWasherPlateFixtureBelow = 0

            m_iBarCase = 0
            ' Profile names are library-qualified strings that ProfilesManager must resolve, or
            ' CreateObjects fails when it reads their H1.
            m_sCasingProfile = "AS-NZS CHS - CF C250#@§@#CHS 33.7x4.0"


            m_iPlateFixtureAbove = 0
            m_iPlateFixtureBelow = 0


            m_iLowPlateType = 0

            m_iLowPlateFixtureAbove = 0
            m_iLowPlateFixtureBelow = 0

            m_sLowPlateFixCenters = Strings.LoadSpacingDefaultsWBasedOnUnits()
            AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190071), True)
        End If


    End Sub
    Private Sub LoadValuesFromRow(MyDataRow As System.Data.DataRow)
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

        'Low Plate config
        m_iLowPlateType = Convert.ToInt32(MyDataRow("LowPlateType"))
        m_iLowPlateFixtureAbove = Convert.ToInt32(MyDataRow("LowPlateFixAbove"))
        m_iLowPlateFixtureBelow = Convert.ToInt32(MyDataRow("LowPlateFixBelow"))

        m_sLowPlateFixCenters = MyDataRow("LowPlateCenters").ToString
    End Sub
#End Region
End Class
