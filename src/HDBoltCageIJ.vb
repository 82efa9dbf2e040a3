' Builds an anchor bolt cage for a picked column beam and base plate as an Advance Steel rule
' (IRule). Query records the beam and plate as joint inputs and fills the public fields from the
' rule table or from hard-coded values. Save and Load write and read those fields under string
' keys, and GetRulePages binds dialog controls to the same keys. CreateObjects reads the inputs
' back and looks up configuration rows. It drives HDCreator to make the bars, then adds nuts and
' washers, tie bars, lower plates and welds, and hands every created part to the joint. The public
' fields are the state shared by all of these methods.
Imports Autodesk.AdvanceSteel.DotNetRoots.Units
Imports Autodesk.AdvanceSteel.DotNetRoots.RCF
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.CADLink
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Modeler
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Profiles
Imports Autodesk.AdvanceSteel.ConstructionTypes.IRuleUIBuilder
Imports Autodesk.AdvanceSteel.Arrangement
Imports Autodesk.AdvanceSteel.Contours
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess



Public Class HDBoltCageIJ
    Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule

    ''' <summary>
    ''' Profile name of the picked beam, set in Query and set again on every CreateObjects run.
    ''' loadDefaultValues picks a table row when this name contains the row's ColumnName text.
    ''' </summary>
    Public m_sColumnName As String


    ''' <summary>
    ''' Thickness of the picked plate. loadDefaultValues compares its ToString text with the
    ''' BaseThick column, so a table value of 25 matches a 25.0 plate but a value of 25.0 does not.
    ''' </summary>
    Public m_dBasePlateThickness As Double


    Public m_iInsertPlane As Integer

    ''' <summary>
    ''' Key into the RULE_HDBoltCage_BoltConfig table. CreateObjects reads BoltProfile,
    ''' BoltMaterial, HoleClear, RadiusType and Radius from the first row with this Key.
    ''' </summary>
    Public m_iBoltConfig As Integer

    ''' <summary>
    ''' Passed to the HDCreator constructor. Load accepts only 1, 2 or 4 and turns any other stored
    ''' value into I_Type.
    ''' </summary>
    Public m_iBoltShapeType As Integer


    ''' <summary>
    ''' Cast to eCageBoltArranger and handed to HDCreator as CageBoltArranger.
    ''' </summary>
    Public m_iBoltArranger As Integer
    ''' <summary>
    ''' Chooses how Projection1 is measured, through GetProjectionFromUBP. With
    ''' eNoBasePlateLowerNutFixing it also keeps the top fixture height at zero and selects the
    ''' single fillet weld that includes the base plate.
    ''' </summary>
    Public m_iProjectOrigin As Integer
    ''' <summary>
    ''' Passed, together with the origin, plate thickness and grout, to GetProjectionFromUBP.
    ''' </summary>
    Public m_dProjection1 As Double
    ''' <summary>
    ''' Used as the HDCreator LegExtension. It is edited on the first dialog page, while Projection1
    ''' is edited on the basic page.
    ''' </summary>
    Public m_dProjection2 As Double
    Public m_dProjection3 As Double
    ''' <summary>
    ''' Added to the embedment before it reaches HDCreator, so 300 embedment and 30 grout give 330.
    ''' </summary>
    Public m_dGrout As Double
    Public m_dEmbedment As Double
    Public m_sThreadNote As String
    ''' <summary>
    ''' Entered in degrees; CreateObjects converts it to radians before rotating the cage.
    ''' </summary>
    Public m_dRotation As Double
    Public m_dXOffset As Double
    Public m_dYOffset As Double

    ''' <summary>
    ''' CreateObjects overwrites this with the BoltProfile of the selected configuration row. After
    ''' a run, the saved value therefore follows the configuration, not the table row that loaded
    ''' the defaults.
    ''' </summary>
    Public m_sBoltProfile As String

    ''' <summary>
    ''' Spacing and counts of the bolt grid. The two counts also control tie bar loop closing,
    ''' perimeter sorting and the strip layout of split lower plates.
    ''' </summary>
    Public m_dCentersDX As Double
    Public m_dCentersDY As Double
    Public m_iCentersNX As Integer
    Public m_iCentersNY As Integer


    ''' <summary>
    ''' Stored as 0 or 1. Any non-zero value makes HDCreator skip inner bolts and prevents inner tie
    ''' bars from being built.
    ''' </summary>
    Public m_iIgnoreInner As Integer

    ''' <summary>
    ''' Load clears this for data saved before version 1.
    ''' </summary>
    Public m_iWasherPlates As Integer
    Public m_dWasherThickness As Double
    Public m_dWasherWidth As Double
    Public m_sWasherPlateCenters As String

    Public m_iWasherPlateFixtureAbove As Integer
    Public m_iWasherPlateFixtureBelow As Integer

    ''' <summary>
    ''' Stored under the key BarCasing, while the flag below uses BarCase. Load clears the flag for
    ''' data saved before version 1.
    ''' </summary>
    Public m_sCasingProfile As String
    Public m_iBarCase As Integer

    ''' <summary>
    ''' Tie bar section, and a spacing string that GetSpacings turns into a list of downward steps,
    ''' one tie bar level per entry.
    ''' </summary>
    Public m_sTieBarProfile As String
    Public m_sTieBarCenters As String
    ''' <summary>
    ''' Tie bar style. 0 skips tie bars. Load turns a stored 4 in version-0 data into
    ''' NoTieBar_Single.
    ''' </summary>
    Public m_iTieBarType As Integer

    ''' <summary>
    ''' Keys into the PlateFixture table for fixtures on the upper and lower bolt points. A value of
    ''' 0 creates none, and the above key also sets the fixture stack height used when the origin is
    ''' Proj_TON.
    ''' </summary>
    Public m_iPlateFixtureAbove As Integer
    Public m_iPlateFixtureBelow As Integer


    ''' <summary>
    ''' Key into the RULE_HDBoltCage_PlateConfig table. CreateObjects needs a row for this Key even
    ''' when the row's PlateType is LowerPlateNone. The centers string gives the lower plate levels
    ''' the same way TieBarCenters gives tie bar levels.
    ''' </summary>
    Public m_iLowPlateType As Integer
    Public m_iLowPlateFixtureAbove As Integer
    Public m_iLowPlateFixtureBelow As Integer
    Public m_sLowPlateFixCenters As String


    ''' <summary>
    ''' Id of the joint that owns this rule. Query and CreateObjects open the joint through the
    ''' JointId property backed by this field.
    ''' </summary>
    Private mJointID As ObjectId = Nothing

#Region "Query"

    ''' <summary>
    ''' Asks for a beam and then a plate, and stores the first of each as joint inputs in that
    ''' order, which CreateObjects relies on. It copies the beam profile name and plate thickness
    ''' into the fields before loadDefaultValues runs, because that method matches table rows
    ''' against them.
    ''' </summary>
    Public Sub Query(ByVal UI As IUI) Implements IRule.Query
        ''' this is called when the rule is inserted in the model
        ''' here you can extract information that is needed when the rule is created.


        'Two inputs are needed together; one beam and one plate
        'coming here after the plate has been picked and the beam has been picked 
        Dim iJointError As eUIErrorCodes
        ' iJointError is reused for both picks, so each Select Case sees the code of the pick just
        ' made.
        Dim objectBeam() As FilerObject = UI.SelectObjects(eFilterType.kBeam, iJointError)
        ' Only the two cancel codes stop the rule with an exception. No error and any other code
        ' fall through to the next step.
        Select Case iJointError
            Case eUIErrorCodes.eNoError
            Case eUIErrorCodes.eCancel, eUIErrorCodes.eRTCancel
                Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190060))
        End Select
        Dim objectPlate() As FilerObject = UI.SelectObjects(eFilterType.kPlateBase, iJointError)
        Select Case iJointError
            Case eUIErrorCodes.eNoError
            Case eUIErrorCodes.eCancel, eUIErrorCodes.eRTCancel
                Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190060))
        End Select
        ' The beam comes first and the plate second; CreateObjects reads them back with
        ' ElementAt(0) and ElementAt(1).
        Dim lstArguments As IEnumerable(Of FilerObject) = {objectBeam(0), objectPlate(0)}

        If lstArguments.Count = 2 Then

            ' These assignments convert FilerObject implicitly to StraightBeam and Plate; an
            ' object of another type raises InvalidCastException here.
            Dim BeamDB As StraightBeam = objectBeam(0)
            Dim PlateDB As Plate = objectPlate(0)
            m_sColumnName = BeamDB.ProfName.ToString()
            m_dBasePlateThickness = PlateDB.Thickness()

            'add  the invokingObject to the RULE object thus tracking object events
            Dim objectJoint As IJoint = TryCast(DatabaseManager.Open(JointId), IJoint)
            ' If the joint cannot be opened from JointId, no inputs are recorded, but the defaults
            ' are still loaded.
            If Not IsNothing(objectJoint) Then
                ' Gives every input the index 1, so the two inputs receive {1, 1}.
                Dim iInputIndex() As Integer = Enumerable.Repeat(1, lstArguments.Count).ToArray()
                objectJoint.SetInputObjects(lstArguments, iInputIndex)
            End If
        Else
            'throw exception if We have more than two objects as inputs => Should not ever throw
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190046))
        End If

        'query default values from the database and insert them in the rule
        loadDefaultValues()
    End Sub


#End Region
#Region "Save"
    ''' <summary>
    ''' Writes each field under a named key. Load reads the same keys, so a renamed key must change
    ''' in Save, Load, GetRulePages and the rule table columns together.
    ''' </summary>
    Public Sub Save(ByVal Filer As IFiler) Implements IRule.Save
        ' Load treats any version below 1 as old data and resets the casing, washer plate and tie
        ' bar style fields.
        Filer.WriteVersion(1) 'Must be first calling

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
        ' The thread note travels under the ThreadLength1 key, the same key the dialog and the
        ' table column use.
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
#End Region
#Region "Load"
    ''' <summary>
    ''' Reads every field back by key and then repairs values that are out of range or come from old
    ''' data. It also sets the shared Common.JOINTNAME to this rule's name before reading.
    ''' </summary>
    Public Sub Load(ByVal Filer As IFiler) Implements IRule.Load
        Common.JOINTNAME = "HDBoltCageIJ"

        ' Data saved before version 1 counts as an old rule; newer data keeps its saved values.
        Dim bOldRule As Boolean = Filer.ReadVersion() < 1

        m_sColumnName = Convert.ToString(Filer.ReadItem("ColumnName"))
        m_dBasePlateThickness = Convert.ToDouble(Filer.ReadItem("BaseThick"))
        m_iInsertPlane = Convert.ToInt32(Filer.ReadItem("InsertPlane"))
        m_iBoltConfig = Convert.ToInt32(Filer.ReadItem("BoltConfig"))
        m_iProjectOrigin = Convert.ToInt32(Filer.ReadItem("ProjectionOrigin"))
        m_iBoltShapeType = Convert.ToInt32(Filer.ReadItem("BoltShapeType"))

        ' Bolt shape types other than 1, 2 and 4 are rejected; a stored 3, for example, becomes
        ' I_Type.
        Dim boltTypeAllowedValues As New List(Of Integer) From {1, 2, 4}
        If Not boltTypeAllowedValues.Contains(m_iBoltShapeType) Then
            m_iBoltShapeType = eHDCreateType.I_Type
        End If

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

        ' DirectCast to String gives Nothing when the item is missing and throws if the stored
        ' item is not a string.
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

        ' Version-0 data gets no bar casing and no washer plates, and its tie bar type 4 is mapped
        ' to NoTieBar_Single.
        If bOldRule Then
            m_iBarCase = 0
            m_iWasherPlates = 0
            If m_iTieBarType = 4 Then
                m_iTieBarType = TieBarStyle.NoTieBar_Single
            End If
        End If

    End Sub
#End Region

#Region "Define UI"
    ''' <summary>
    ''' Builds five dialog pages: arguments, basic projections, base plate fixtures, tie bars and
    ''' lower plate. Each control names the key that Save and Load use for the matching field.
    ''' </summary>
    Public Sub GetRulePages(ByVal Builder As IRuleUIBuilder) Implements IRule.GetRulePages

        ' Prompt, bitmap and page titles are resource ids read through the same resource tables as
        ' the labels.
        Builder.SheetPromptId = 190251 ' Prompt asocated with the rule
        Builder.FirstPageBitmapIdx = 190027 ' Icon asociated with the rule
        Builder.SheetDimension = eSheetDimension.eSmall

        ' Setting and getting Arguments page
        Dim PageId As Integer = Builder.BuildRulePage(190290, -1, 190017)
        ' AddSelectorCustom lists the entries of the named RULE_HDBoltCage table, whose Key values
        ' CreateObjects later looks up.
        Builder.AddSelectorCustom(PageId, AstCrtlDb.Instance.readUPS_PRP(190300), "BoltConfig", "RULE_HDBoltCage_BoltConfig")

        Builder.AddSelectorCustom(PageId, AstCrtlDb.Instance.readUPS_PRP(190301), "BoltShapeType", "RULE_HDBoltCage_2_ShapeType")


        Builder.AddTextBox(PageId, AstCrtlDb.Instance.readUPS_PRP(190302), "CentersDX", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(PageId, AstCrtlDb.Instance.readUPS_PRP(190303), "CentersDY", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(PageId, AstCrtlDb.Instance.readUPS_PRP(190304), "CentersNX", GetType(Integer))
        Builder.AddTextBox(PageId, AstCrtlDb.Instance.readUPS_PRP(190305), "CentersNY", GetType(Integer))


        Builder.AddTextBox(PageId, AstCrtlDb.Instance.readUPS_PRP(190306), "Rotation", GetType(Double), Unit.eUnitType.kAngle)
        Builder.AddTextBox(PageId, AstCrtlDb.Instance.readUPS_PRP(190307), "XOffset", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(PageId, AstCrtlDb.Instance.readUPS_PRP(190308), "YOffset", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(PageId, AstCrtlDb.Instance.readUPS_PRP(190309), "Projection2", GetType(Double), Unit.eUnitType.kDistance)

        ' The check box edits IgnoreInner, which is stored as the integer 0 or 1.
        Builder.AddCheckBox(PageId, AstCrtlDb.Instance.readUPS_PRP(190310), "IgnoreInner")


        ' Define basic page for fixed joint parameters
        Dim PageBasicId As Integer = Builder.BuildRulePage(190291, -1, 190012)
        Builder.AddSelectorCustom(PageBasicId, AstCrtlDb.Instance.readUPS_PRP(190315), "ProjectionOrigin", "RULE_HDBoltCage_ProjectionOrigin")
        Builder.AddTextBox(PageBasicId, AstCrtlDb.Instance.readUPS_PRP(190316), "Projection1", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(PageBasicId, AstCrtlDb.Instance.readUPS_PRP(190317), "GroutThickness", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(PageBasicId, AstCrtlDb.Instance.readUPS_PRP(190318), "Embedment", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(PageBasicId, AstCrtlDb.Instance.readUPS_PRP(190319), "ThreadLength1", GetType(String))
        Builder.AddSelectorCustom(PageBasicId, AstCrtlDb.Instance.readUPS_PRP(190320), "BoltArranger", "RULE_HDBoltCage_Arranger")

        ' Define basic page for fixed joint parameters
        Dim PageBasePlateArrangId As Integer = Builder.BuildRulePage(190292, -1, 190013)
        Builder.AddSelectorCustom(PageBasePlateArrangId, AstCrtlDb.Instance.readUPS_PRP(190321), "PlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(PageBasePlateArrangId, AstCrtlDb.Instance.readUPS_PRP(190322), "PlateFixBelow", "RULE_HDBoltCage_PlateFixture")


        ' Define page for Tie Bars
        Dim PageTieBarsId As Integer = Builder.BuildRulePage(190293, -1, 190014)

        ' Only the profile type "D" is offered for tie bars, filtered through the HDBoltCage
        ' TieBarProfile restriction.
        Dim lstsTypes As New List(Of String)
        lstsTypes.Add("D")
        Builder.AddSelectorCustom(PageTieBarsId, AstCrtlDb.Instance.readUPS_PRP(190323), "TieBarType", "RULE_HDBoltCage_TieBarTypes")
        Builder.AddSelector(PageTieBarsId, eSelectorType.selectorProfile, AstCrtlDb.Instance.readUPS_PRP(190324), "TieBarProfile", Common.GetJointsGUIAllowedShapeRestriction("HDBoltCage", "TieBarProfile", lstsTypes))
        ' Free text; GetSpacings parses it into the tie bar level steps at run time.
        Builder.AddTextBox(PageTieBarsId, AstCrtlDb.Instance.readUPS_PRP(190325), "TieBarCenters", GetType(String))

        'Page for Low plate
        Dim PageLowPlateId As Integer = Builder.BuildRulePage(190294, -1, 190015)
        Builder.AddSelectorCustom(PageLowPlateId, AstCrtlDb.Instance.readUPS_PRP(190326), "LowPlateType", "RULE_HDBoltCage_PlateConfig")
        Builder.AddSelectorCustom(PageLowPlateId, AstCrtlDb.Instance.readUPS_PRP(190327), "LowPlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(PageLowPlateId, AstCrtlDb.Instance.readUPS_PRP(190328), "LowPlateFixBelow", "RULE_HDBoltCage_PlateFixture")
        Builder.AddTextBox(PageLowPlateId, AstCrtlDb.Instance.readUPS_PRP(190329), "LowPlateCenters", GetType(String))

    End Sub

#End Region
#Region "Runtime"

    ''' <summary>
    ''' Reads the beam and plate inputs and looks up the bolt and lower plate configuration rows. It
    ''' sets up HDCreator from the fields and the plate hit point, creates the bars, then adds
    ''' fixtures, tie bar levels, lower plate levels and welds, collecting every part in
    ''' lstNewCreatedParts. Any exception inside the Try is printed, and the parts made up to that
    ''' point are still handed to the joint.
    ''' </summary>
    Public Sub CreateObjects() Implements IRule.CreateObjects
        Dim bAllSegmentsCagedBolts As Boolean = True
        Dim objectJoint As IJoint = TryCast(DatabaseManager.Open(JointId), IJoint)
        Dim lstInputs As IEnumerable(Of FilerObject) = objectJoint.InputObjects ' All inputs
        ' Index counters shared by all CreateNutsWasher, CreateWeldAt and plate calls in this run.
        Dim iCurrentIndex As Integer = 0
        Dim iCurrentIndexWeld As Integer = 0
        Dim iCurrentIndexFillerPlates As Integer = 0
        ' Collects every created object; SetCreatedObjects receives this list after the Try,
        ' whether or not an error occurred.
        Dim lstNewCreatedParts As New List(Of CreatedObjectInformation)

        Try
            ' With any input count other than two, nothing is built and the joint receives an
            ' empty list.
            If lstInputs.Count = 2 Then
                Dim objBaseBeam As FilerObject = lstInputs.ElementAt(0)
                Dim objBasePlate As FilerObject = lstInputs.ElementAt(1)
                If objBaseBeam IsNot Nothing AndAlso objBasePlate IsNot Nothing Then
                    ' get data row from the database Cage table for this selection
                    Dim myDataConnectionRow As DataRow = (From myRow As DataRow In GetDatabaseData("RULE_HDBoltCage_BoltConfig") Where myRow.Field(Of Integer)("Key") = m_iBoltConfig Select myRow).First()
                    ' These tables are read once and passed to every nut and washer call for the
                    ' top, bottom and lower plate fixtures.
                    Dim dtNuts As DataTable = GetDatabaseData("RULE_HDBoltCage_Nut")
                    Dim dtWashers As DataTable = GetDatabaseData("RULE_HDBoltCage_Washer")
                    Dim dtPlFixtures As DataTable = GetDatabaseData("RULE_HDBoltCage_PlateFixture")
                    ' Looked up before any geometry is made, so a missing PlateConfig row stops
                    ' the whole run even when no lower plate is wanted.
                    Dim myDataLowPlateRow As DataRow = (From myRow As DataRow In GetDatabaseData("RULE_HDBoltCage_PlateConfig") Where myRow.Field(Of Integer)("Key") = m_iLowPlateType Select myRow).First()
                    Dim NutsWasherSizeUp As Double = 0 'heigth of top plate fixtures
                    ' The top fixture height matters only for origins other than
                    ' eNoBasePlateLowerNutFixing; for that origin it stays 0.
                    If m_iProjectOrigin <> eHDProjectionType.eNoBasePlateLowerNutFixing Then
                        NutsWasherSizeUp = GetNutsWasherHeight(m_iPlateFixtureAbove, dtPlFixtures, dtNuts, dtWashers)
                    End If
                    ' Each list entry is a step down from the previous level, measured from the
                    ' cage reference.
                    Dim lstSpTB As List(Of Double) = GetSpacings(m_sTieBarCenters)
                    Dim lstSpLP As List(Of Double) = GetSpacings(m_sLowPlateFixCenters)
                    Dim dBarDia As Double

                    ' The bolt profile and material come from the configuration row, not from the
                    ' dialog, and the field is overwritten.
                    m_sBoltProfile = myDataConnectionRow.Item("BoltProfile").ToString()
                    Dim barMaterial As String = myDataConnectionRow.Item("BoltMaterial").ToString()
                    ' H1 of the profile's DSTV values serves as the bar diameter for hole sizes
                    ' and tie bar offsets.
                    dBarDia = ProfilesManager.GetProfileType(New ProfileName(m_sBoltProfile)).GetDSTVValues().H1

                    ' TryCast yields Nothing for other types, and the next use of that object
                    ' throws inside the Try.
                    Dim objBeam As StraightBeam = TryCast(objBaseBeam, StraightBeam)
                    Dim objPlate As Plate = TryCast(objBasePlate, Plate)
                    Dim iHitCount As Integer = 0
                    m_sColumnName = objBeam.ProfName.ToString()
                    m_dBasePlateThickness = objPlate.Thickness
                    Dim cHoleAtPointData As New HoleData
                    ' Hole diameter is bar diameter plus the row's HoleClear, so a 20 bar with
                    ' clearance 2 gets 22 holes.
                    cHoleAtPointData.Diameter = dBarDia + Convert.ToDouble(myDataConnectionRow.Item("HoleClear")) 'Add hole clearance to nominal bolt shankDiameter
                    cHoleAtPointData.HoleArranger = New RectangularArranger(New Matrix2d(), 0.0, 0.0, 1, 1) ' Not important here
                    cHoleAtPointData.HoleType = Hole.eHoleType.kRound
                    ' Casts a ray against the plate's normal body to find where the column axis
                    ' meets the base plate.
                    Dim rInterBottoRay As IntersectionRay = New IntersectionRay(objPlate, BodyContext.eBodyContext.kNormal, 500, 500)
                    ' The ray starts at the beam start and runs toward the beam end. If it misses
                    ' the plate, no bolts, fixtures, plates or welds are made.
                    If rInterBottoRay.IntersectWith(objBeam.GetPointAtStart(), Geometry.GetVectorBetweenPoints(objBeam.GetPointAtStart(), objBeam.GetPointAtEnd()), iHitCount) Then

                        ' The lowest hit in Z is taken as the cage reference point, which is the
                        ' underside when the ray passes through the plate.
                        Dim lowestAPPoint As Point3d = rInterBottoRay.GetLowestZPoint
                        Dim myBolts As New HDCreator(m_iBoltShapeType, m_iProjectOrigin, lowestAPPoint)

                        Dim closestBeamEnd As Beam.eEnd = Beam.eEnd.kBoth
                        ' Takes the physical coordinate system of the beam end closer to the hit
                        ' point. If the helper leaves kBoth, neither case matches and Nothing goes
                        ' to SetInsertVectors.
                        Geometry.GetCloesetEndPoint(objBeam, lowestAPPoint, closestBeamEnd)
                        Dim beamPhysicalCS As Matrix3d = Nothing
                        Select Case closestBeamEnd
                            Case Beam.eEnd.kStart
                                beamPhysicalCS = objBeam.PhysCSStart
                            Case Beam.eEnd.kEnd
                                beamPhysicalCS = objBeam.PhysCSEnd
                        End Select


                        myBolts.SetInsertVectors(beamPhysicalCS)
                        myBolts.BasePlateThickness = objPlate.Thickness
                        myBolts.Rotation_Rad = Geometry.DegreesToRadians(m_dRotation) 'Rotate around Z axes everything is built (cage, bar casing)
                        myBolts.SetOffset(m_dXOffset, m_dYOffset)
                        myBolts.LegExtension = m_dProjection2
                        'Set the virture diameter/radius in case of standart set from database, and calculated from formula
                        Dim iRadius_type As Integer = Convert.ToInt32(myDataConnectionRow.Item("RadiusType"))
                        Select Case iRadius_type
                            Case HDCreator.eRadiusType.Constant
                                myBolts.Radius = Convert.ToDouble(myDataConnectionRow.Item("Radius"))
                            Case HDCreator.eRadiusType.FromFormula
                                myBolts.Radius = GetDiameterFromFormula(myDataConnectionRow.Item("Radius").ToString(), m_sBoltProfile)
                        End Select


                        myBolts.SetSpacing(m_dCentersDX, m_dCentersDY, m_iCentersNX, m_iCentersNY)
                        myBolts.SetItemNote = m_sThreadNote
                        ' The thickness passed on includes the top fixture height only when the
                        ' origin is Proj_TON. A 25 plate with a 40 nut and washer
                        ' stack gives 65. For the other origins it stays 25.
                        myBolts.ProjectionFromUBP = GetProjectionFromUBP(CType(m_iProjectOrigin, eHDProjectionType), m_dProjection1, objPlate.Thickness + If(m_iProjectOrigin = eHDProjectionType.Proj_TON, NutsWasherSizeUp, 0), m_dGrout)
                        ' Embedment is measured from the same reference as the projection, so
                        ' grout is added to it.
                        myBolts.EmbedmentFromUBP = m_dEmbedment + m_dGrout
                        myBolts.BarProfile = m_sBoltProfile
                        myBolts.Material = barMaterial
                        ' IgnoreInner passes through Int16 to Boolean: 0 gives False, and any
                        ' other value gives True.
                        myBolts.IgnoreInnerBolts = Convert.ToBoolean(Convert.ToInt16(m_iIgnoreInner))
                        myBolts.SetCageShape = eCageShape.CageRectangular
                        myBolts.CageBoltArranger = CType(m_iBoltArranger, eCageBoltArranger)

                        Dim lstGroupCageParts As New List(Of FilerObject)
                        Dim lstPolyBeams As New List(Of PolyBeam)
                        Dim bNoTieBars As Boolean = True
                        ' Create fills lstPolyBeams with the bars. Fixtures, tie bars and lower
                        ' plates are made only when it returns True; the weld step below runs
                        ' either way.
                        If myBolts.Create(lstPolyBeams) Then
                            Dim iPositionCreatedObjectInfo As Integer = 0

                            ' Each bar joins the cage group and is registered as Anchor_Bolt, with
                            ' positions 0, 1, 2 and so on in creation order.
                            For Each currPolyBeam In lstPolyBeams
                                lstGroupCageParts.Add(currPolyBeam)
                                FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(currPolyBeam, lstNewCreatedParts, "Anchor_Bolt", iPositionCreatedObjectInfo)
                                iPositionCreatedObjectInfo += 1
                            Next


                            ' Fixtures above go on each group's upper points and fixtures below on
                            ' its lower points. The parts of each call go into the cage group and
                            ' are set as the bolt group's AddParts.
                            For Each boltgroup As BoltGroup In myBolts.p_CreatedBolts
                                'create elements pre assignment for all bolt groups in cage
                                If m_iPlateFixtureAbove > 0 Then
                                    Dim tmplstGroupCageParts As New List(Of FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile,
                                                        m_iPlateFixtureAbove,
                                                        eHDCageSide.Above,
                                                        boltgroup.GetUpperPoints,
                                                        myBolts.InsertMatrix,
                                                        dtPlFixtures,
                                                        dtNuts,
                                                        dtWashers,
                                                        lstNewCreatedParts,
                                                        iCurrentIndex,
                                                        tmplstGroupCageParts
                                                        )
                                    'pre assign elements to be welded
                                    If tmplstGroupCageParts.Count > 0 Then
                                        lstGroupCageParts.AddRange(tmplstGroupCageParts)
                                        boltgroup.AddParts = tmplstGroupCageParts

                                    End If 'pre assigned
                                End If
                                If m_iPlateFixtureBelow > 0 Then
                                    Dim tmplstGroupCageParts As New List(Of FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile,
                                                    m_iPlateFixtureBelow,
                                                    eHDCageSide.Below,
                                                    boltgroup.GetLowerPoints,
                                                    myBolts.InsertMatrix,
                                                    dtPlFixtures,
                                                    dtNuts,
                                                    dtWashers,
                                                    lstNewCreatedParts,
                                                    iCurrentIndex,
                                                    tmplstGroupCageParts
                                                    )
                                    'pre assign elements to be welded to the group
                                    If tmplstGroupCageParts.Count > 0 Then
                                        lstGroupCageParts.AddRange(tmplstGroupCageParts)
                                        boltgroup.AddParts = tmplstGroupCageParts

                                    End If 'pre assigned
                                End If

                            Next

                            ' Tie bar levels accumulate downward: spacings of 100 and 200 give
                            ' levels at -100 and -300.
                            Dim dInitZTieBars As Double = 0
                            Dim iTieBarCounter As Integer = 0
                            Dim dBarTieDia As Double

                            ' The tie bar diameter is read before the style is checked, so the tie
                            ' bar profile must resolve even when tie bars are off.
                            dBarTieDia = ProfilesManager.GetProfileType(New ProfileName(m_sTieBarProfile)).GetDSTVValues().H1
                            Dim lstCreatedTBRods As New List(Of FilerObject)

                            Dim lstInnerCreatedTBRods As New List(Of FilerObject)


                            If m_iTieBarType > 0 Then
                                For Each dZoffset As Double In lstSpTB
                                    dInitZTieBars -= dZoffset
                                    Dim lastZTBPoint As Point3d = Nothing
                                    ' Returns the bolt points at this level and sets lastZTBPoint;
                                    ' an empty list skips the level.
                                    Dim lstPointsEnvelope As List(Of Point3d) = myBolts.GetPointsAtOffset(dInitZTieBars, lastZTBPoint)
                                    ' A single row or column (NX or NY equal to 1) gives False, an
                                    ' open run. Any larger grid gives True, a closed loop around
                                    ' the perimeter.
                                    Dim bCloseTieBarLoop As Boolean = (If((m_iCentersNX = 1 Or m_iCentersNY = 1), 0, 1))
                                    If lstPointsEnvelope.Count > 0 Then
                                        ' Orders the level's points around the perimeter, using
                                        ' the grid counts and the IgnoreInner flag, before the
                                        ' outer tie bars are drawn.
                                        Dim lstSortedPointsEnvelope As List(Of Point3d) = GetPointsSortedForPerimeter(lstPointsEnvelope, m_iCentersNX, m_iCentersNY, m_iIgnoreInner)
                                        Select Case m_iTieBarType
                                            Case TieBarStyle.OuterStraight '1
                                                ' The in-plane offsets of plus and minus (bolt
                                                ' radius + tie bar radius) put the tie bar tangent
                                                ' to the bolt. A 20 bolt and a 10 tie bar give 15.
                                                ' Only OuterStraight passes dBarDia / 2 as the
                                                ' extra value; the other styles pass 0.
                                                lstCreatedTBRods = CreateTieBars(m_sTieBarProfile,
                                                                             lstSortedPointsEnvelope,
                                                                             dBarDia / 2 + dBarTieDia / 2,
                                                                             -(dBarDia / 2 + dBarTieDia / 2),
                                                                             bCloseTieBarLoop,
                                                                             True,
                                                                             dBarDia / 2,
                                                                             lstNewCreatedParts,
                                                                             iTieBarCounter,
                                                                             False,
                                                                             Nothing)
                                                lstGroupCageParts.AddRange(lstCreatedTBRods)
                                                bNoTieBars = False
                                            ' FullGrid passes the same offsets and loop flag as
                                            ' OuterStraight but 0 as the extra value.
                                            Case TieBarStyle.FullGrid
                                                lstCreatedTBRods = CreateTieBars(m_sTieBarProfile,
                                                                             lstSortedPointsEnvelope,
                                                                             dBarDia / 2 + dBarTieDia / 2,
                                                                             -(dBarDia / 2 + dBarTieDia / 2),
                                                                             bCloseTieBarLoop,
                                                                             True,
                                                                             0,
                                                                             lstNewCreatedParts,
                                                                             iTieBarCounter,
                                                                             False,
                                                                             Nothing)
                                                lstGroupCageParts.AddRange(lstCreatedTBRods)
                                                bNoTieBars = False

                                            ' NoTieBar_Single differs from the other styles by
                                            ' passing False as the sixth argument.
                                            Case TieBarStyle.NoTieBar_Single 'added from the 2011
                                                lstCreatedTBRods = CreateTieBars(m_sTieBarProfile,
                                                                             lstSortedPointsEnvelope,
                                                                             dBarDia / 2 + dBarTieDia / 2,
                                                                             -(dBarDia / 2 + dBarTieDia / 2),
                                                                             bCloseTieBarLoop,
                                                                             False,
                                                                             0,
                                                                             lstNewCreatedParts,
                                                                             iTieBarCounter,
                                                                             False,
                                                                             Nothing)
                                                lstGroupCageParts.AddRange(lstCreatedTBRods)
                                                bNoTieBars = False

                                            ' NoTieBar adds no outer rod here and matches no case
                                            ' in the inner loop either, so bNoTieBars stays True
                                            ' for it.
                                            Case TieBarStyle.NoTieBar
                                        End Select
                                        ' Inner tie bars are built only when inner bolts are kept.
                                        ' GetPointsMiddlePerimeter returns one point list per
                                        ' segment, and each list becomes an open bar, because the
                                        ' closing argument is 0.
                                        If m_iIgnoreInner = 0 Then
                                            'Get tie bars points for each segmetn
                                            Dim lstEachSegementMiddleAndSortedPositions As List(Of List(Of Point3d)) = GetPointsMiddlePerimeter(lstPointsEnvelope, m_iCentersNX, m_iCentersNY)
                                            For Each lstSortedPointsSegment As List(Of Point3d) In lstEachSegementMiddleAndSortedPositions

                                                Select Case m_iTieBarType
                                                    Case TieBarStyle.OuterStraight, TieBarStyle.NoTieBar_Single
                                                        ' Both branches pass the same arguments, so inner
                                                        ' bars look the same for all three styles.
                                                        lstInnerCreatedTBRods.AddRange(CreateTieBars(m_sTieBarProfile,
                                                                             lstSortedPointsSegment,
                                                                             dBarDia / 2 + dBarTieDia / 2,
                                                                             -(dBarDia / 2 + dBarTieDia / 2),
                                                                             0,
                                                                             True,
                                                                             0,
                                                                             lstNewCreatedParts,
                                                                             iTieBarCounter,
                                                                             False,
                                                                             Nothing))
                                                    Case TieBarStyle.FullGrid
                                                        lstInnerCreatedTBRods.AddRange(CreateTieBars(m_sTieBarProfile,
                                                                             lstSortedPointsSegment,
                                                                             dBarDia / 2 + dBarTieDia / 2,
                                                                             -(dBarDia / 2 + dBarTieDia / 2),
                                                                             0,
                                                                             True,
                                                                             0,
                                                                             lstNewCreatedParts,
                                                                             iTieBarCounter,
                                                                             False,
                                                                             Nothing))
                                                End Select

                                            Next


                                            'add inner bars
                                            lstGroupCageParts.AddRange(lstInnerCreatedTBRods)
                                            ' Cleared so that the next level collects only its own
                                            ' inner rods; AddRange has already copied the
                                            ' references into the group.
                                            lstInnerCreatedTBRods.Clear()
                                        End If ' If inner bars
                                        ' Except drops rods already in the group, so no outer rod
                                        ' is listed twice.
                                        lstGroupCageParts.AddRange(lstCreatedTBRods.Except(lstGroupCageParts).ToList()) ' Outer, those not added above
                                    End If
                                Next
                            End If

                            'Low plate creation
                            dInitZTieBars = 0
                            ' The PlateType column of the selected row, not the Key itself,
                            ' chooses the lower plate layout.
                            Dim iLowPlateType As Integer = Convert.ToInt32(myDataLowPlateRow.Item("PlateType"))
                            Dim fXSizeDisp As Double
                            Dim fYSizeDisp As Double

                            If iLowPlateType <> LowPlateType.LowerPlateNone Then
                                ' SizeX and SizeY are token expressions evaluated against the bolt
                                ' profile and added to the cage box size.
                                fXSizeDisp = EvaluateTokenValues(myDataLowPlateRow.Item("SizeX").ToString(), m_sBoltProfile)
                                fYSizeDisp = EvaluateTokenValues(myDataLowPlateRow.Item("SizeY").ToString(), m_sBoltProfile)
                                'in bolt cage class, the plate creation methods are using outter box dimensions as input, a more logical are the inner box dimensions to fit the number of bolts defined
                                Dim fBoltCageInnerBoxDimX As Double = myBolts.GetCageSize(eCageDirection.CageDirection_X)
                                Dim fBoltCageInnerBoxDimY As Double = myBolts.GetCageSize(eCageDirection.CageDirection_Y)
                                ' Lower plate levels restart from the cage reference at 0 and step
                                ' down by the LowPlateCenters entries.
                                For Each dZoffset As Double In lstSpLP
                                    dInitZTieBars -= dZoffset
                                    Dim lastZLPPoint As Point3d = Nothing
                                    Dim lstPointsEnvelope As List(Of Point3d) = myBolts.GetPointsAtOffset(dInitZTieBars, lastZLPPoint)
                                    ' dZPlateOffset lifts the above fixtures by the plate
                                    ' thickness. dZPlateAdjustLPBases lowers the below fixtures
                                    ' and is set only for SplitByConst; in the other layouts the
                                    ' below fixtures sit at the bolt points themselves.
                                    Dim dZPlateOffset As Double = 0
                                    Dim dZPlateAdjustLPBases As Double = 0
                                    If lstPointsEnvelope.Count > 0 Then

                                        'assigments for the washers for the plate

                                        Dim lstSortedPointsEnvelope As List(Of Point3d) = GetPointsSortedForPerimeter(lstPointsEnvelope)
                                        Select Case iLowPlateType
                                            Case LowPlateType.SingleRect
                                                cHoleAtPointData.DrillPoints = lstSortedPointsEnvelope
                                                ' One plate sized cage box plus the extra size, for
                                                ' example a 200 box with SizeX 100 gives 300, placed
                                                ' at this level's point and aligned with the cage X
                                                ' and Y axes.
                                                Create.CreateRefPlateAtPoint(lstNewCreatedParts, fBoltCageInnerBoxDimX + fXSizeDisp, fBoltCageInnerBoxDimY + fYSizeDisp, Convert.ToDouble(myDataLowPlateRow.Item("Thickness")), lastZLPPoint, GetMatrixComponent(myBolts.InsertMatrix, norvalin_eMatrixVectors.norvalin_XVector), GetMatrixComponent(myBolts.InsertMatrix, norvalin_eMatrixVectors.norvalin_YVector), 0.0, 0.0, cHoleAtPointData, lstGroupCageParts, iCurrentIndexFillerPlates, eCageShape.CageRectangular)
                                                dZPlateOffset = Convert.ToDouble(myDataLowPlateRow.Item("Thickness"))
                                            Case LowPlateType.SplitByConst

                                                ' One list per position within a run of NY points,
                                                ' which collects the cross strips.
                                                Dim lstListDrillAtRowSegements(m_iCentersNY - 1) As List(Of Point3d)
                                                For i As Integer = 0 To (m_iCentersNY - 1)
                                                    lstListDrillAtRowSegements(i) = New List(Of Point3d)
                                                Next

                                                ' Takes the points in runs of NY, and each run
                                                ' becomes a strip plate. With NX 2 and NY 3, the six
                                                ' points give two strips of three, then three cross
                                                ' strips of two. The point count must be a multiple
                                                ' of NY, or GetRange throws.
                                                For iBpI = 0 To lstPointsEnvelope.Count - 1 Step m_iCentersNY
                                                    cHoleAtPointData.DrillPoints = lstPointsEnvelope.GetRange(iBpI, m_iCentersNY)
                                                    Create.CreateRefPlateBetweenPoints(lstNewCreatedParts, Convert.ToDouble(myDataLowPlateRow.Item("Thickness")), GetMatrixComponent(myBolts.InsertMatrix, norvalin_eMatrixVectors.norvalin_ZVector), fXSizeDisp, fYSizeDisp, 1, cHoleAtPointData, lstGroupCageParts, iCurrentIndexFillerPlates)
                                                    For iDPI = 0 To cHoleAtPointData.DrillPoints.Count - 1
                                                        lstListDrillAtRowSegements(iDPI).Add(cHoleAtPointData.DrillPoints.Item(iDPI))
                                                    Next
                                                Next

                                                ' Each position list becomes a cross strip plate,
                                                ' passing 0 where the first strips pass 1.
                                                For iBpI = 0 To lstListDrillAtRowSegements.Count - 1
                                                    cHoleAtPointData.DrillPoints = lstListDrillAtRowSegements(iBpI)
                                                    Create.CreateRefPlateBetweenPoints(lstNewCreatedParts, Convert.ToDouble(myDataLowPlateRow.Item("Thickness")), GetMatrixComponent(myBolts.InsertMatrix, norvalin_eMatrixVectors.norvalin_ZVector), fXSizeDisp, fYSizeDisp, 0, cHoleAtPointData, lstGroupCageParts, iCurrentIndexFillerPlates)
                                                Next
                                                dZPlateOffset = Convert.ToDouble(myDataLowPlateRow.Item("Thickness"))
                                                dZPlateAdjustLPBases = Convert.ToDouble(myDataLowPlateRow.Item("Thickness"))

                                            Case LowPlateType.SingleRectForEach
                                                cHoleAtPointData.DrillPoints = lstSortedPointsEnvelope
                                                ' Same as SingleRect, except the two extra arguments
                                                ' are twice the extra sizes instead of 0.
                                                Create.CreateRefPlateAtPoint(lstNewCreatedParts, fBoltCageInnerBoxDimX + fXSizeDisp, fBoltCageInnerBoxDimY + fYSizeDisp, Convert.ToDouble(myDataLowPlateRow.Item("Thickness")), lastZLPPoint, GetMatrixComponent(myBolts.InsertMatrix, norvalin_eMatrixVectors.norvalin_XVector), GetMatrixComponent(myBolts.InsertMatrix, norvalin_eMatrixVectors.norvalin_YVector), fXSizeDisp * 2, fYSizeDisp * 2, cHoleAtPointData, lstGroupCageParts, iCurrentIndexFillerPlates, eCageShape.CageRectangular)
                                                dZPlateOffset = Convert.ToDouble(myDataLowPlateRow.Item("Thickness"))
                                            Case LowPlateType.NoPlate
                                        End Select


                                        ' Fixtures above a lower plate sit on the bolt points
                                        ' moved up along the cage Z axis by the plate thickness.
                                        If m_iLowPlateFixtureAbove > 0 Then
                                            Create.CreateNutsWasher(m_sBoltProfile,
                                                    m_iLowPlateFixtureAbove,
                                                    eHDCageSide.Above,
                                                    GetPointsAdjustedByVector(lstPointsEnvelope, GetMatrixComponent(myBolts.InsertMatrix, norvalin_eMatrixVectors.norvalin_ZVector), dZPlateOffset), myBolts.InsertMatrix, dtPlFixtures, dtNuts, dtWashers, lstNewCreatedParts, iCurrentIndex, lstGroupCageParts
                                                    )

                                        End If
                                        ' Fixtures below move the opposite way along Z by
                                        ' dZPlateAdjustLPBases, which is zero except for split
                                        ' plates.
                                        If m_iLowPlateFixtureBelow > 0 Then
                                            Create.CreateNutsWasher(m_sBoltProfile,
                                                   m_iLowPlateFixtureBelow,
                                                   eHDCageSide.Below,
                                                   GetPointsAdjustedByVector(lstPointsEnvelope, GetVectorInverse(GetMatrixComponent(myBolts.InsertMatrix, norvalin_eMatrixVectors.norvalin_ZVector), False), dZPlateAdjustLPBases), myBolts.InsertMatrix, dtPlFixtures, dtNuts, dtWashers, lstNewCreatedParts, iCurrentIndex, lstGroupCageParts
                                                   )
                                        End If
                                    End If
                                Next
                            End If

                        End If

                        ' weld all createad bar groups to Plate
                        '' Weld to plate should be toward inside

                        If m_iProjectOrigin = eHDProjectionType.eNoBasePlateLowerNutFixing Then
                            lstGroupCageParts.Add(objPlate)
                            Create.CreateWeldAt(lstNewCreatedParts, eWeldType.weldTypeFilletBevel, 6.0, lstGroupCageParts.ToArray, myBolts.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, iCurrentIndexWeld)
                        Else
                            ' Without tie bars, each bolt group gets its own square slot weld at
                            ' its weld point. With tie bars, one weld joins the whole cage group,
                            ' which here does not include the base plate.
                            If bNoTieBars Then
                                ' bAllSegmentsCagedBolts is never changed from True, so this test
                                ' holds whenever bNoTieBars does.
                                If bNoTieBars = bAllSegmentsCagedBolts Then
                                    For Each boltGroupWeld As BoltGroup In myBolts.p_CreatedBolts
                                        Create.CreateWeldAt(lstNewCreatedParts, eWeldType.weldTypeSlotSquare, 3.0, boltGroupWeld.GetBoltGroupObjects.ToArray, boltGroupWeld.WeldPoint, Vector3d.kXAxis, Vector3d.kYAxis, iCurrentIndexWeld)
                                    Next
                                End If
                            Else
                                Create.CreateWeldAt(lstNewCreatedParts, eWeldType.weldTypeSlotSquare, 3.0, lstGroupCageParts.ToArray, myBolts.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, iCurrentIndexWeld)
                            End If

                        End If
                    End If
                End If
            End If


        Catch ex As Exception
            ' Parts created before the exception stay in the list and are still passed to the
            ' joint below.
            AcadToolFunctions.PrintMessage("Error/Exception Create Objects - " & ex.Message, True)
        End Try
        ' Runs outside the Try, so the joint always receives the list once this line is reached.
        objectJoint.SetCreatedObjects(lstNewCreatedParts, True)
    End Sub

#End Region
#Region "Name"
    ''' <summary>
    ''' The table name carries the AstorRules prefix, while loadDefaultValues reads the same table
    ''' by its bare name through AstorRules.Instance.
    ''' </summary>
    Public Function GetTableName() As String Implements IRule.GetTableName

        Return "AstorRules.RULE_HDBoltCage_2"

    End Function


#End Region
#Region "Property"
    Public Property JointId() As ObjectId Implements IRule.JointId
        Get
            Return mJointID
        End Get
        Set(ByVal value As ObjectId)
            mJointID = value
        End Set
    End Property


#End Region
#Region "DefaultValues"
    ''' <summary>
    ''' Tries three sources in order. First it uses the first table row whose column name and base
    ''' thickness match the picked objects; then the first row whose Comment is Default, default or
    ''' DEFAULT; then hard-coded values. Each path prints its own message, and any exception falls
    ''' through to the hard-coded values.
    ''' </summary>
    Private Sub loadDefaultValues()
        ' function to extract rules default argument values from the RULE_HDBoltCage_2 table
        ' it is called after rule creation

        Dim defaultValuesLoadedOK As Boolean = False 'flag

        'extract data from the database
        Try

            ' test if rule table exists
            If AstorRules.Instance.TableExist("RULE_HDBoltCage_2") Then

                ' Read Data from Database
                Dim myDataTable As DataTable = AstorRules.Instance.ReadTable("RULE_HDBoltCage_2")
                'initialize parameters
                Dim IsOKRow As DataRow = Nothing
                ' Filter 
                Dim myComment As String = AstCrtlDb.Instance.readGUI_PRP(190072)

                ' Test each ROW and return exactly one row as result
                '   at the end only one valid row will be selected for further processing 
                ' test each row
                For Each myRow As DataRow In myDataTable.Rows
                    ' get data fields from row
                    Dim tcolName As String = myRow.Item("ColumnName").ToString
                    ' Thickness is compared as text, so a row value must match exactly what
                    ' Double.ToString prints for the plate thickness.
                    Dim tbaseThick As String = myRow.Item("BaseThick").ToString

                    ' Overwritten for each row; after a match the loop exits, so it holds the
                    ' matched row's comment for the message.
                    myComment = myRow.Item("Comment").ToString

                    ' Clean Parameter for %
                    tcolName = tcolName.Replace("%", "")
                    ' A % wildcard is stripped. A ColumnName of % alone becomes empty and is
                    ' replaced by the picked name, so it always matches, while %200% matches any
                    ' name containing 200.
                    If tcolName = "" Then
                        ' all values invalid if data contains %
                        tcolName = m_sColumnName
                    End If

                    ' A % thickness is replaced by the plate's own value, so that row matches any
                    ' thickness.
                    If tbaseThick = "%" Then tbaseThick = m_dBasePlateThickness.ToString

                    ''''''''''''''''''''''
                    ' Test each selection
                    '
                    '   m_dBasePlateThickness
                    '
                    If (m_sColumnName.Contains(tcolName) AndAlso tbaseThick = m_dBasePlateThickness.ToString) Then
                        ' data OK 
                        IsOKRow = myRow
                        ' The first matching row wins, so row order in the table decides between
                        ' overlapping entries.
                        defaultValuesLoadedOK = True
                        ' finished in table
                        Exit For
                    End If
                Next
                'now test if results are OK
                '   if OK then load this table row into the joint
                '   if NOK then load default values into the joint

                ' All processed for this table
                '   Valid line is found in "IsOKRow"
                If (defaultValuesLoadedOK) Then
                    ' Valid data found 
                    ' Update New data to Joint
                    LoadValuesFromRow(IsOKRow)
                    ' Show Information to User
                    AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190069) + " - " + myComment, True)
                Else
                    ' Valid data not found - search for a Default line
                    Dim rows() As DataRow = myDataTable.[Select]("Comment = 'Default' OR Comment = 'default' OR Comment = 'DEFAULT'")
                    ' Only those three spellings of Default are recognised, and the first such row
                    ' is used.
                    If rows.Length > 0 Then
                        ' Valid default row found 
                        Dim ResultRow As DataRow = rows(0)
                        ' Update New data to Joint
                        LoadValuesFromRow(ResultRow)
                        defaultValuesLoadedOK = True
                        ' Show Information to User
                        AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190070), True)
                    End If
                End If
            End If
        Catch ex As Exception
            ' An exception, including a failed conversion in LoadValuesFromRow, discards any
            ' partial row values in favour of the hard-coded set below.
            defaultValuesLoadedOK = False
            AcadToolFunctions.PrintMessage("Error/Exception Load Defaults", True)
        End Try


        ' The hard-coded set covers every field except ColumnName and BaseThick, which keep the
        ' values taken from the picked objects.
        If Not defaultValuesLoadedOK Then
            'load factory values into the joint fields
            m_iInsertPlane = 0
            m_iBoltConfig = 1 ' Center Shape Only (1*3)
            m_iProjectOrigin = eHDProjectionType.Proj_USBP ' original
            m_iBoltShapeType = eHDCreateType.I_Type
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
            ' Spacing strings come from helpers that choose defaults according to the drawing
            ' units.
            m_sTieBarCenters = LoadSpacingDefaultsTBBasedOnUnits()

            m_iWasherPlates = 0 'no washer plate
            m_dWasherThickness = 5
            m_dWasherWidth = 100
            m_sWasherPlateCenters = LoadSpacingDefaultsWBasedOnUnits()

            m_iWasherPlateFixtureAbove = 0
            m_iWasherPlateFixtureBelow = 0

            m_iBarCase = 0 'no cassing
            m_sCasingProfile = "AS-NZS CHS - CF C250#@§@#CHS 33.7x4.0"

            m_iPlateFixtureAbove = 0
            m_iPlateFixtureBelow = 0


            m_iLowPlateType = 0 'no plate
            m_iLowPlateFixtureAbove = 0
            m_iLowPlateFixtureBelow = 0
            m_sLowPlateFixCenters = LoadSpacingDefaultsWBasedOnUnits()

            AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190071), True)
        End If
    End Sub

    Private Sub LoadValuesFromRow(ByVal MyDataRow As DataRow)
        'get parameters from the row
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
        m_sThreadNote = MyDataRow("ThreadLength1").ToString()

        m_sBoltProfile = MyDataRow("BoltProfile").ToString()

        m_dCentersDX = Convert.ToDouble(MyDataRow("CentersDX"))
        m_dCentersDY = Convert.ToDouble(MyDataRow("CentersDY"))
        m_iCentersNX = Convert.ToInt32(MyDataRow("CentersNX"))
        m_iCentersNY = Convert.ToInt32(MyDataRow("CentersNY"))

        m_iIgnoreInner = Convert.ToInt32(MyDataRow("IgnoreInner"))

        m_iTieBarType = Convert.ToInt32(MyDataRow("TieBarType"))
        m_sTieBarProfile = MyDataRow("TieBarProfile").ToString()
        m_sTieBarCenters = MyDataRow("TieBarCenters").ToString()

        m_iWasherPlates = Convert.ToInt32(MyDataRow("WasherPlates"))
        m_dWasherThickness = Convert.ToDouble(MyDataRow("WasherThickness"))
        m_dWasherWidth = Convert.ToDouble(MyDataRow("WasherWidth"))
        m_sWasherPlateCenters = MyDataRow("WasherPlateCenters").ToString()
        m_iWasherPlateFixtureAbove = Convert.ToInt32(MyDataRow("WasherPlateFixAbove"))
        m_iWasherPlateFixtureBelow = Convert.ToInt32(MyDataRow("WasherPlateFixBelow"))

        m_iBarCase = Convert.ToInt32(MyDataRow("BarCase"))
        m_sCasingProfile = MyDataRow("BarCasing").ToString()

        m_iPlateFixtureAbove = Convert.ToInt32(MyDataRow("PlateFixAbove"))
        m_iPlateFixtureBelow = Convert.ToInt32(MyDataRow("PlateFixBelow"))

        m_iLowPlateType = Convert.ToInt32(MyDataRow("LowPlateType"))
        m_iLowPlateFixtureAbove = Convert.ToInt32(MyDataRow("LowPlateFixAbove"))
        m_iLowPlateFixtureBelow = Convert.ToInt32(MyDataRow("LowPlateFixBelow"))
        m_sLowPlateFixCenters = MyDataRow("LowPlateCenters").ToString()

    End Sub
#End Region

End Class
