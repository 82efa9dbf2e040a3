' Builds a circular cage of U-shaped holding-down bolts under a column base plate as an Advance
' Steel joint rule, with nuts and washers, tie bars, lower plates and welds. Query takes the
' column and base plate the user picks, stores them on the joint as its inputs and seeds the
' properties from the rule table. Save and Load move the same properties through the filer under
' matching keys, and GetRulePages shows a subset of them on property pages under those keys.
' CreateObjects reopens the joint by JointId, reads configuration rows from the database, drives
' an HDCreator with the properties and hands every collected part back to the joint. The public
' fields are the shared state: Query, Load and loadDefaultValues fill them, and CreateObjects
' reads them, overwriting the column name, plate thickness and bolt profile from the inputs and
' the bolt table.
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DotNetRoots
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling


''' <summary>
''' Advance Steel creates the rule and calls its IRule members; the public fields carry every
''' property between those calls.
''' </summary>
Public Class HDBoltCageUCircular
    Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule

    ''' <summary>
    ''' Backing store for JointId; both Query and CreateObjects open the joint from the id held
    ''' here.
    ''' </summary>
    Private mJointID As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = Nothing

    'Properties Page 1
    Public m_sColumnName As String
    ''' <summary>
    ''' Together with m_sColumnName this is what loadDefaultValues matches table rows against; both
    ''' are set from the selected objects in Query and refreshed from the inputs on each
    ''' CreateObjects run.
    ''' </summary>
    Public m_dBasePlateThickness As Double
    Public m_iInsertPlane As Integer
    ''' <summary>
    ''' Key of a row in RULE_HDBoltCage_BoltConfig; CreateObjects takes the bolt profile, material,
    ''' hole clearance and radius from that row, so a key with no matching row stops creation before
    ''' any part is made.
    ''' </summary>
    Public m_iBoltConfig As Integer
    Public m_iBoltShapeType As Integer
    ''' <summary>
    ''' Passed unchanged to HDCreator.CageBoltArranger; Load resets it to 0 for data written before
    ''' version 1.
    ''' </summary>
    Public m_iBoltArranger As Integer '0=auto, 1 = vertices
    ''' <summary>
    ''' Compared with eHDProjectionType values: eNoBasePlateLowerNutFixing skips the upper fixture
    ''' height and welds the base plate into the cage, while Proj_TON adds that height to the plate
    ''' thickness used for the projection.
    ''' </summary>
    Public m_iProjectOrigin As Integer 'Base plate lower, weld points upper, conc
    Public m_dProjection1 As Double 'Projection
    Public m_dProjection2 As Double 'Inner leg
    Public m_dProjection3 As Double 'Outer leg
    Public m_dGrout As Double
    Public m_dEmbedment As Double
    Public m_sThreadNote As String
    ''' <summary>
    ''' Held in degrees; CreateObjects converts it with DegreesToRadians before handing it to
    ''' HDCreator.
    ''' </summary>
    Public m_dRotation As Double
    Public m_dXOffset As Double
    Public m_dYOffset As Double
    ''' <summary>
    ''' Overwritten in CreateObjects from the bolt config row, so at creation time the table value
    ''' wins over a value loaded or restored; the profile's DSTV H1 value is used as the bolt
    ''' diameter.
    ''' </summary>
    Public m_sBoltProfile As String

    'Properties Page 2
    Public m_dCentersDX As Double
    Public m_dCentersDY As Double
    ''' <summary>
    ''' The hard-coded default treats this as the total point count for the circular cage; saved
    ''' data older than version 1 with 2 or fewer is raised to 3 in Load.
    ''' </summary>
    Public m_iCentersNX As Integer
    ''' <summary>
    ''' Besides SetSpacing, lower plate type 1 uses this as the group size when it splits the layer
    ''' points, so it has to be at least 1 there.
    ''' </summary>
    Public m_iCentersNY As Integer
    ''' <summary>
    ''' Stored as an integer but used as a flag: CreateObjects converts it through Int16 to Boolean
    ''' for FlipCircularBoltVector, so any non-zero value means True.
    ''' </summary>
    Public m_iIgnoreInner As Integer

    Public m_iWasherPlates As Integer
    Public m_dWasherThickness As Double
    Public m_dWasherWidth As Double
    Public m_sWasherPlateCenters As String
    Public m_iWasherPlateFixtureAbove As Integer
    Public m_iWasherPlateFixtureBelow As Integer


    'Properties Page 4
    Public m_sCasingProfile As String
    Public m_iBarCase As Integer
    'Tie Bars
    Public m_sTieBarProfile As String 'tie x direction
    ''' <summary>
    ''' Text of spacings parsed by Strings.GetSpacings; each spacing moves the next tie bar layer
    ''' further down from the one before it.
    ''' </summary>
    Public m_sTieBarCenters As String
    ''' <summary>
    ''' 0 means no tie bars; 1 to 4 choose the arguments given to Common.CreateTieBars, and only
    ''' type 4 passes the layer centre.
    ''' </summary>
    Public m_iTieBarType As Integer

    ''' <summary>
    ''' Key in the fixture table, with 0 meaning none; the Above value sets the nuts made at each
    ''' bolt group's upper points and, unless the origin is eNoBasePlateLowerNutFixing, the stack
    ''' height added to the projection for Proj_TON.
    ''' </summary>
    Public m_iPlateFixtureAbove As Integer
    Public m_iPlateFixtureBelow As Integer

    'lower weld plate properties
    Public m_iLowPlateType As Integer 'See GUI
    ''' <summary>
    ''' Key of a RULE_HDBoltCage_PlateConfig row; the PlateType column of that row, not this key
    ''' itself, chooses the lower plate layout.
    ''' </summary>
    Public m_iLowPlateFixtureAbove As Integer
    Public m_iLowPlateFixtureBelow As Integer
    ''' <summary>
    ''' Spacings for the lower plate layers, accumulated downward the same way as the tie bar
    ''' centers.
    ''' </summary>
    Public m_sLowPlateFixCenters As String

    ''' <summary>
    ''' This function is called from Advance Steel to provide our rule's UI.
    ''' </summary>
    ''' <param name="UI"></param>
    Public Sub Query(ByVal UI As Autodesk.AdvanceSteel.ConstructionTypes.IUI) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.Query
        'auto start the first function then convert to code and manually add part and base points

        ' Select elements
        Dim eReturnState As eUIErrorCodes
        ' Cancelling either prompt throws with a message read from the GUI resources, so nothing
        ' is stored on the joint; only the first object of each selection is used afterwards.
        Dim vsfFilerColumn As Autodesk.AdvanceSteel.CADAccess.FilerObject() = UI.SelectObjects(eFilterType.kBeam, eReturnState)
        If (eReturnState = eUIErrorCodes.eCancel OrElse eReturnState = eUIErrorCodes.eRTCancel) Then
            Throw New Exception(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190060))
        End If

        ' Select Baseplate
        Dim eReturnState1 As eUIErrorCodes
        ' This pick uses a numeric filter instead of eFilterType; its first result is cast to
        ' Plate below, so the object picked must be a plate.
        Dim vsfBasePlate As Autodesk.AdvanceSteel.CADAccess.FilerObject() = UI.SelectObjects(30287, eReturnState1)
        If (eReturnState1 = eUIErrorCodes.eCancel OrElse eReturnState1 = eUIErrorCodes.eRTCancel) Then
            Throw New Exception(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190060))
        End If
        ' Column first and plate second; CreateObjects reads the inputs back in this same order,
        ' element 0 as the beam and element 1 as the plate.
        Dim vsfAllObjects = {vsfFilerColumn(0), vsfBasePlate(0)}
        If vsfAllObjects.Count = 2 Then 'The order of selection is the order of quering
            ' These two fields are set before loadDefaultValues runs at the end of Query, because
            ' its table lookup matches rows against them.
            m_sColumnName = DirectCast(vsfFilerColumn(0), StraightBeam).ProfName.ToString
            m_dBasePlateThickness = CType(vsfBasePlate(0), Plate).Thickness
            Dim oJoint As IJoint = TryCast(DatabaseManager.Open(JointId), IJoint)
            If Not IsNothing(oJoint) Then
                ' Repeat gives one flag of value 1 per input object, here {1, 1}.
                oJoint.SetInputObjects(vsfAllObjects, Linq.Enumerable.ToArray(Linq.Enumerable.Repeat(1, vsfAllObjects.Count)))
            End If
        Else
            Throw New Exception(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190046))
        End If
        ' Runs after every successful pair of picks, even when the joint could not be opened, so
        ' the fields are seeded from the table or the hard-coded fallback.
        loadDefaultValues()
    End Sub

    ''' <summary>
    ''' This function is called from Advance Steel to save our rule's properties in its filer.
    ''' </summary>
    ''' <param name="Filer">The filer to save our properties</param>
    Public Sub Save(ByVal Filer As Autodesk.AdvanceSteel.ConstructionTypes.IFiler) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.Save
        ' Load treats anything below version 1 as old data and resets some fields, so data written
        ' here is never reset that way.
        Filer.WriteVersion(1)
        ' Load reads these same keys in the same order; a new property needs a line here, one in
        ' Load, one in LoadValuesFromRow and, if it is shown on a page, a control using the same
        ' key.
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
        ' The thread note is stored under the ThreadLength1 key, which is also the name of the UI
        ' text box and of the rule table column.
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
    ''' This function is called from Advance Steel to read our rule's properties from its filer.
    ''' </summary>
    ''' <param name="Filer">The filer where our properties has been written</param>
    Public Sub Load(ByVal Filer As Autodesk.AdvanceSteel.ConstructionTypes.IFiler) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.Load

        ' Assigns the shared Common.JOINTNAME on every Load, before any item is read.
        Common.JOINTNAME = "HDBoltCageUCircular"

        ' True only for data saved before version 1; the reset at the end of Load upgrades it.
        Dim bOldVersion As Boolean = If(Filer.ReadVersion() < 1, True, False)
        ' If ReadItem returns Nothing, the Convert calls give 0 or an empty string, while the
        ' DirectCast reads further down keep Nothing.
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

        ' DirectCast throws if the stored item is not a String, unlike the Convert calls used for
        ' the other fields.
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

        'if something was load from old versions, reset defaults
        If bOldVersion Then
            ' This reset runs only for old data, so in that case the values just read for these
            ' fields are thrown away.
            m_iBoltShapeType = eHDCreateType.U_Type
            m_iIgnoreInner = 0 ' False
            m_iBoltArranger = 0 '0=auto, 1 = vertices
            m_iLowPlateType = 0 'none
            m_iBarCase = 0
            m_iWasherPlates = 0
            ' For example, a stored count of 2 becomes 3, while 3 or more is kept.
            If m_iCentersNX <= 2 Then m_iCentersNX = 3
        End If

    End Sub


    ''' <summary>
    ''' This function returns the pages builded on UI
    ''' </summary>
    ''' <param name="Builder"></param>
    Public Sub GetRulePages(ByVal Builder As Autodesk.AdvanceSteel.ConstructionTypes.IRuleUIBuilder) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.GetRulePages
        Builder.SheetPromptId = 190254 ' eRule_UI
        Builder.FirstPageBitmapIdx = 190030
        Builder.SheetDimension = Autodesk.AdvanceSteel.ConstructionTypes.IRuleUIBuilder.eSheetDimension.eSmall
        ' rule page 0 - no parts visibility
        Dim ipageBoltLayout As Integer = Builder.BuildRulePage(190420, -1, 190024)
        ' The third argument of each control is the property key, the same string that Save and
        ' Load use for that field.
        Builder.AddSelectorCustom(ipageBoltLayout, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190430), "BoltConfig", "RULE_HDBoltCage_BoltConfig")
        Builder.AddTextBox(ipageBoltLayout, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190431), "CentersDX", GetType(Double), Autodesk.AdvanceSteel.DotNetRoots.Units.Unit.eUnitType.kDistance)
        Builder.AddTextBox(ipageBoltLayout, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190432), "CentersDY", GetType(Double), Autodesk.AdvanceSteel.DotNetRoots.Units.Unit.eUnitType.kDistance)
        ' Only CentersNX is offered here; CentersNY and the washer, casing and lower plate
        ' properties have no control on these pages and come from the table or from saved data.
        Builder.AddTextBox(ipageBoltLayout, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190433), "CentersNX", GetType(Integer))
        Builder.AddTextBox(ipageBoltLayout, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190434), "Rotation", GetType(Double), Autodesk.AdvanceSteel.DotNetRoots.Units.Unit.eUnitType.kAngle)
        Builder.AddTextBox(ipageBoltLayout, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190435), "XOffset", GetType(Double), Autodesk.AdvanceSteel.DotNetRoots.Units.Unit.eUnitType.kDistance)
        Builder.AddTextBox(ipageBoltLayout, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190436), "YOffset", GetType(Double), Autodesk.AdvanceSteel.DotNetRoots.Units.Unit.eUnitType.kDistance)
        ' The check box writes IgnoreInner, which CreateObjects reads as a flag.
        Builder.AddCheckBox(ipageBoltLayout, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190437), "IgnoreInner")
        'Bolt Properties
        Dim ipageBoltProp As Integer = Builder.BuildRulePage(190421, -1, 190012) 'Bolt Properties
        Builder.AddSelectorCustom(ipageBoltProp, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190440), "ProjectionOrigin", "RULE_HDBoltCage_ProjectionOrigin")
        Builder.AddTextBox(ipageBoltProp, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190441), "Projection1", GetType(Double), Autodesk.AdvanceSteel.DotNetRoots.Units.Unit.eUnitType.kDistance)
        Builder.AddTextBox(ipageBoltProp, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190442), "GroutThickness", GetType(Double), Autodesk.AdvanceSteel.DotNetRoots.Units.Unit.eUnitType.kDistance)
        Builder.AddTextBox(ipageBoltProp, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190443), "Embedment", GetType(Double), Autodesk.AdvanceSteel.DotNetRoots.Units.Unit.eUnitType.kDistance)
        Builder.AddTextBox(ipageBoltProp, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190444), "ThreadLength1", GetType(String))

        Dim ipageFixtures As Integer = Builder.BuildRulePage(190422, -1, 190013)
        Builder.AddSelectorCustom(ipageFixtures, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190445), "PlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(ipageFixtures, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190446), "PlateFixBelow", "RULE_HDBoltCage_PlateFixture")

        'Ties
        Dim ipageTieBars As Integer = Builder.BuildRulePage(190423, -1, 190014)
        ' This single-item list is passed as the allowed shape restriction for the tie bar profile
        ' selector.
        Dim strlstSOItems As New List(Of String) From {"D"}
        Builder.AddSelectorCustom(ipageTieBars, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190447), "TieBarType", "RULE_HDBoltCage_TieBarTypesCirc") 'Type of tie bar
        Builder.AddSelector(ipageTieBars, Autodesk.AdvanceSteel.ConstructionTypes.IRuleUIBuilder.eSelectorType.selectorProfile, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190448), "TieBarProfile", Common.GetJointsGUIAllowedShapeRestriction("HDBoltCage", "TieBarProfile", strlstSOItems)) 'Tie bar profile
        Builder.AddTextBox(ipageTieBars, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190449), "TieBarCenters", GetType(String)) 'Centers
    End Sub

    ''' <summary>
    ''' This function is called from Advance Steel every time the system needs to calculate the rule's geometry.
    ''' </summary>
    Public Sub CreateObjects() Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.CreateObjects
        Dim bWeldPerGroup As Boolean = True 'If all bolts are done first time then don't redo. This has to be significantly tested before eliminating. It was causing error in audits
        Dim jointFiler As Autodesk.AdvanceSteel.ConstructionTypes.IJoint = TryCast(DatabaseManager.Open(JointId), IJoint)
        ' The joint opened here is also the one that receives the created parts at the end of this
        ' method.
        Dim oInputObjects As IEnumerable(Of Autodesk.AdvanceSteel.CADAccess.FilerObject) = jointFiler.InputObjects
        ' One counter of each kind is handed to every creation call of that kind, across all bolt
        ' groups, layers and welds.
        Dim iNutWasherIndex As Integer = 0
        Dim iPlatesCount As Integer = 0
        Dim iHDFixNum As Integer = 0
        ' Collects the created part information that SetCreatedObjects receives, whether creation
        ' finishes or stops on an exception.
        Dim CreatedADSParts As New List(Of CreatedObjectInformation)

        ' Every exception below is reported. The parts gathered up to that point are still handed
        ' to the joint afterwards.
        Try
            ' Any other input count builds nothing, and the joint receives an empty part list.
            If oInputObjects.Count = 2 Then
                Dim oBeamFO As Autodesk.AdvanceSteel.CADAccess.FilerObject = oInputObjects.ElementAt(0)
                Dim oPlateFo As Autodesk.AdvanceSteel.CADAccess.FilerObject = oInputObjects.ElementAt(1)

                If Not (oBeamFO Is Nothing) AndAlso Not (oPlateFo Is Nothing) Then

                    ' First throws when no row has Key = m_iBoltConfig. The catch below then
                    ' reports the error, and the joint receives only the parts made so far, which
                    ' is none at this point.
                    Dim rowHDBoltConfig As DataRow = Common.GetDatabaseData("RULE_HDBoltCage_BoltConfig").AsEnumerable.Where(Function(myRow) myRow.Field(Of Integer)("Key") = Me.m_iBoltConfig).Select(Function(myRow) myRow).First 'bolt table as specified
                    Dim datNuts As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Nut")
                    Dim datWashers As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Washer")
                    Dim datFixtures As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_PlateFixture")
                    ' As with the bolt config lookup, First throws when no plate config row has
                    ' Key = m_iLowPlateType, which also ends creation before any part exists.
                    Dim rowPlateLow As DataRow = Common.GetDatabaseData("RULE_HDBoltCage_PlateConfig").AsEnumerable.Where(Function(myRow) myRow.Field(Of Integer)("Key") = Me.m_iLowPlateType).Select(Function(myRow) myRow).First

                    'Find fixture height proejects below concrete, not needed for some cases
                    Dim dProjectNutAndFixtures As Double = 0.0 'Projection below concrete
                    ' This is the height of the nuts and washers of the upper fixture. It is added
                    ' to the projection only when the origin is Proj_TON.
                    If Me.m_iProjectOrigin <> eHDProjectionType.eNoBasePlateLowerNutFixing Then
                        dProjectNutAndFixtures = Common.GetNutsWasherHeight(Me.m_iPlateFixtureAbove, datFixtures, datNuts, datWashers)
                    End If
                    ' Both spacing lists are parsed once here and used later by the tie bar loop
                    ' and the lower plate loop.
                    Dim tieBarCenters As List(Of Double) = Strings.GetSpacings(m_sTieBarCenters) ' for Circular
                    Dim lowerFixSpacing As List(Of Double) = Strings.GetSpacings(m_sLowPlateFixCenters)
                    m_sBoltProfile = rowHDBoltConfig("BoltProfile").ToString 'give preference to table input
                    Dim sMaterial As String = rowHDBoltConfig("BoltMaterial").ToString 'give preference to table input
                    ' H1 of the bolt profile's DSTV values serves as the bolt diameter for the
                    ' hole size and for the tie bar offsets.
                    Dim dBoltDia As Double = Autodesk.AdvanceSteel.Profiles.ProfilesManager.GetProfileType(New Autodesk.AdvanceSteel.Profiles.ProfileName(m_sBoltProfile)).GetDSTVValues.H1
                    Dim iRayFaceNumber As Integer = 0

                    Dim aSteelCol As StraightBeam = TryCast(oBeamFO, StraightBeam)
                    Dim aBasePlate As Plate = TryCast(oPlateFo, Plate)
                    ' The stored column name and thickness are refreshed from the current inputs
                    ' on each run, so they follow changes to the picked objects.
                    m_sColumnName = aSteelCol.ProfName.ToString
                    m_dBasePlateThickness = aBasePlate.Thickness

                    'future need to select a point on plate
                    Dim holeDetail As New HoleData
                    'CreateHoles
                    holeDetail.Diameter = dBoltDia + Convert.ToDouble(rowHDBoltConfig("HoleClear"))
                    ' A 1 by 1 arranger at an identity matrix; the real hole positions come from
                    ' DrillPoints, set before each plate is made. The diameter above is the bolt
                    ' diameter plus the row's HoleClear, for example 20 + 4 gives 24.
                    holeDetail.HoleArranger = New Autodesk.AdvanceSteel.Arrangement.RectangularArranger(New Autodesk.AdvanceSteel.Geometry.Matrix2d, 0.0, 0.0, 1, 1)
                    holeDetail.HoleType = Autodesk.AdvanceSteel.Contours.Hole.eHoleType.kRound

                    ' The ray runs along the column axis, from its start point towards its end,
                    ' against the base plate; if it misses, no bolts are made and the joint gets
                    ' an empty list.
                    Dim column_ray As New IntersectionRay(aBasePlate, Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.kNormal, 500.0, 500.0)
                    If column_ray.IntersectWith(aSteelCol.GetPointAtStart(), GetVectorBetweenPoints(aSteelCol.GetPointAtStart(), aSteelCol.GetPointAtEnd()), iRayFaceNumber) Then
                        ' The lowest Z hit point becomes the reference point for the whole cage.
                        Dim ptMiddle As Autodesk.AdvanceSteel.Geometry.Point3d = column_ray.GetLowestZPoint

                        Dim HDCreator As New HDCreator(m_iBoltShapeType, m_iProjectOrigin, ptMiddle)
                        Dim vBoltEnd As Beam.eEnd = Beam.eEnd.kBoth
                        ' Finds which column end lies closest to that point; the physical
                        ' coordinate system at that end orients the cage.
                        Geometry.GetCloesetEndPoint(aSteelCol, ptMiddle, vBoltEnd)
                        Dim matInsert As Matrix3d = Nothing
                        Select Case vBoltEnd
                            Case Beam.eEnd.kStart
                                matInsert = aSteelCol.PhysCSStart
                            Case Beam.eEnd.kEnd
                                matInsert = aSteelCol.PhysCSEnd
                        End Select
                        HDCreator.SetInsertVectors(matInsert)
                        HDCreator.BasePlateThickness = aBasePlate.Thickness
                        ' For example, 90 degrees becomes about 1.5708 radians.
                        HDCreator.Rotation_Rad = DegreesToRadians(m_dRotation)
                        HDCreator.SetOffset(Me.m_dXOffset, Me.m_dYOffset)
                        HDCreator.LegExtension = Me.m_dProjection2
                        ' RadiusType 0 takes Radius as a plain number and 1 evaluates it as a
                        ' formula in the bolt size; any other value leaves Radius as HDCreator
                        ' already has it.
                        Dim iRadiusType As Integer = Convert.ToInt32(rowHDBoltConfig("RadiusType"))
                        Select Case iRadiusType
                            Case 0
                                HDCreator.Radius = Convert.ToDouble(rowHDBoltConfig("Radius"))
                            Case 1 '"3*M,1*M, user enters multiple with M. GetDiameter or M will then be multiplied to radius
                                HDCreator.Radius = Strings.GetDiameterFromFormula(rowHDBoltConfig("Radius").ToString, m_sBoltProfile) 'bolt diameter
                        End Select

                        HDCreator.SetSpacing(Me.m_dCentersDX, Me.m_dCentersDY, Me.m_iCentersNX, Me.m_iCentersNY)
                        HDCreator.SetItemNote = Me.m_sThreadNote
                        ' For Proj_TON, the nut and washer stack height is added to the
                        ' plate thickness passed on. For example, a 25 plate with a 40 stack
                        ' passes 65.
                        HDCreator.ProjectionFromUBP = Common.GetProjectionFromUBP(m_iProjectOrigin, m_dProjection1, aBasePlate.Thickness + If(m_iProjectOrigin = eHDProjectionType.Proj_TON, dProjectNutAndFixtures, 0), m_dGrout)
                        ' Embedment is measured from the same reference as the projection, so the
                        ' grout is added: with the hard-coded defaults, 300 + 30 gives 330.
                        HDCreator.EmbedmentFromUBP = m_dEmbedment + m_dGrout
                        HDCreator.BarProfile = Me.m_sBoltProfile

                        'Bolt material
                        HDCreator.Material = sMaterial

                        ' A stored 0 gives False and 1 gives True.
                        HDCreator.FlipCircularBoltVector = Convert.ToBoolean(Convert.ToInt16(Me.m_iIgnoreInner))
                        HDCreator.SetCageShape = eCageShape.CageCircular
                        HDCreator.CageBoltArranger = m_iBoltArranger
                        Dim CreatedChildrenObjectIDs As New List(Of Autodesk.AdvanceSteel.CADAccess.FilerObject)
                        Dim CreatedBolts As New List(Of PolyBeam)

                        Dim bNoTieBars As Boolean = True
                        ' Fixtures, tie bars and lower plates are built only if Create reports
                        ' success; the welding step after this block runs either way.
                        If HDCreator.Create(CreatedBolts) Then 'Create bolts
                            Dim count As Integer = 0
                            For Each oPolyBeam As PolyBeam In CreatedBolts
                                CreatedChildrenObjectIDs.Add(oPolyBeam)
                                ' count numbers the bolts from 0 in the order HDCreator returned
                                ' them.
                                FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(oPolyBeam, CreatedADSParts, "Anchor_Bolt", count)
                                count += 1
                            Next

                            ' Fixtures are made per bolt group from that group's upper and lower
                            ' points, attached to the group as extra parts and also added to the
                            ' child list that the cage weld uses.
                            For Each oBoltGroup As BoltGroup In HDCreator.p_CreatedBolts
                                If Me.m_iPlateFixtureAbove > 0 Then
                                    Dim oUpperGroupObjects As New List(Of Autodesk.AdvanceSteel.CADAccess.FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureAbove, eHDCageSide.Above, oBoltGroup.GetUpperPoints, HDCreator.InsertMatrix, datFixtures, datNuts, datWashers, CreatedADSParts, iNutWasherIndex, oUpperGroupObjects)
                                    If oUpperGroupObjects.Count > 0 Then
                                        CreatedChildrenObjectIDs.AddRange(oUpperGroupObjects)
                                        oBoltGroup.AddParts = oUpperGroupObjects
                                    End If
                                End If
                                If Me.m_iPlateFixtureBelow > 0 Then
                                    Dim oLowerGroupObject As New List(Of Autodesk.AdvanceSteel.CADAccess.FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureBelow, eHDCageSide.Below, oBoltGroup.GetLowerPoints, HDCreator.InsertMatrix, datFixtures, datNuts, datWashers, CreatedADSParts, iNutWasherIndex, oLowerGroupObject)
                                    If oLowerGroupObject.Count > 0 Then
                                        CreatedChildrenObjectIDs.AddRange(oLowerGroupObject)
                                        oBoltGroup.AddParts = oLowerGroupObject

                                    End If
                                End If
                            Next

                            'Tie Bars
                            Dim Offset As Double = 0.0
                            Dim iTieBarCount As Integer = 0
                            Dim dTieBarDia As Double = Autodesk.AdvanceSteel.Profiles.ProfilesManager.GetProfileType(New Autodesk.AdvanceSteel.Profiles.ProfileName(m_sTieBarProfile)).GetDSTVValues.H1

                            ' Offsets accumulate downward: spacings of 100 and 200 ask for layers
                            ' at -100 and then -300 from the cage reference.
                            If Me.m_iTieBarType > 0 Then
                                For Each dSpacing As Double In tieBarCenters
                                    Offset -= dSpacing
                                    Dim ptLayerCentre As Point3d = Nothing 'Pass Nothing for Rectangular and Continuous
                                    ' ptLayerCentre goes in as Nothing. Type 4 hands whatever it
                                    ' holds afterwards to CreateTieBars.
                                    Dim vUniqueLayerPoints As List(Of Point3d) = HDCreator.GetPointsAtOffset(Offset, ptLayerCentre)
                                    ' A layer with no points makes no tie bars for that spacing,
                                    ' but the offset still moves on for the next one.
                                    If vUniqueLayerPoints.Count > 0 Then
                                        Select Case m_iTieBarType
                                            Case 0 'No tie bars, types 1, 2 , 3 follow
                                            Case 1 'D both seg
                                                ' Every type passes the bolt radius plus the tie bar
                                                ' radius as both distances, for example 10 + 5 = 15
                                                ' for a 20 bolt and a 10 bar; the types differ only
                                                ' in the two flags, the extra distance (half the
                                                ' bolt diameter for type 1, 0 otherwise) and, for
                                                ' type 4, the layer centre.
                                                Dim oTieBarObjects = Common.CreateTieBars(m_sTieBarProfile, vUniqueLayerPoints, dBoltDia / 2 + dTieBarDia / 2, dBoltDia / 2 + dTieBarDia / 2, True, True, dBoltDia / 2, CreatedADSParts, iTieBarCount, False, Nothing)
                                                CreatedChildrenObjectIDs.AddRange(oTieBarObjects)
                                                ' Any tie bar type that reaches CreateTieBars clears
                                                ' this flag, which later switches welding from one
                                                ' weld per bolt group to a single weld at the cage
                                                ' origin.
                                                bNoTieBars = False
                                            Case 2 'O left outer, Inner right
                                                Dim oTieBarObjects = Common.CreateTieBars(m_sTieBarProfile, vUniqueLayerPoints, dBoltDia / 2 + dTieBarDia / 2, dBoltDia / 2 + dTieBarDia / 2, True, True, 0.0, CreatedADSParts, iTieBarCount, False, Nothing)
                                                CreatedChildrenObjectIDs.AddRange(oTieBarObjects)
                                                bNoTieBars = False
                                            Case 3 'O
                                                Dim oTieBarObjects = Common.CreateTieBars(m_sTieBarProfile, vUniqueLayerPoints, dBoltDia / 2 + dTieBarDia / 2, dBoltDia / 2 + dTieBarDia / 2, True, False, 0.0, CreatedADSParts, iTieBarCount, False, Nothing)
                                                CreatedChildrenObjectIDs.AddRange(oTieBarObjects)
                                                bNoTieBars = False
                                            Case 4
                                                Dim oTieBarObjects = Common.CreateTieBars(m_sTieBarProfile, vUniqueLayerPoints, dBoltDia / 2 + dTieBarDia / 2, dBoltDia / 2 + dTieBarDia / 2, True, False, 0.0, CreatedADSParts, iTieBarCount, True, ptLayerCentre)
                                                CreatedChildrenObjectIDs.AddRange(oTieBarObjects)
                                                bNoTieBars = False
                                        End Select

                                    End If
                                Next
                            End If

                            'Out here is the Lower Square Plate Section
                            Dim OffsetAtBLowerPlate As Double = 0.0
                            ' The PlateType column of the plate config row chooses the layout;
                            ' LowerPlateNone skips this whole section.
                            Dim iPlateType = Convert.ToInt32(rowPlateLow("PlateType"))
                            If iPlateType <> LowPlateType.LowerPlateNone Then
                                Dim dPlateSizeX As Double = Strings.EvaluateTokenValues(rowPlateLow("SizeX").ToString, m_sBoltProfile)
                                Dim dPlateSizeY As Double = Strings.EvaluateTokenValues(rowPlateLow("SizeY").ToString, m_sBoltProfile)
                                ' Plate sizes from the row are evaluated against the bolt profile
                                ' and added to the cage width, so in cases 0 and 2 a 400 cage with
                                ' SizeX 100 gives a plate 500 wide.
                                Dim dCageWidthX As Double = HDCreator.GetCageSize(eCageDirection.CageDirection_X)
                                Dim dCageWidthY = HDCreator.GetCageSize(eCageDirection.CageDirection_Y)

                                For Each dSpacing As Double In lowerFixSpacing
                                    OffsetAtBLowerPlate -= dSpacing
                                    Dim ptLayerCentre As Point3d = Nothing
                                    ' ptLayerCentre goes in as Nothing and holds the layer centre
                                    ' afterwards; cases 0 and 2 place their plate at it.
                                    Dim vUniqueLayerPoints As List(Of Point3d) = HDCreator.GetPointsAtOffset(OffsetAtBLowerPlate, ptLayerCentre)
                                    ' These two distances shift the fixture points above and below
                                    ' by the plate thickness; they stay 0 when no plate is made at
                                    ' the layer, as for type 3.
                                    Dim dPlateToSameZ As Double = 0.0
                                    Dim dPlateToSameZ2 As Double = 0.0
                                    If vUniqueLayerPoints.Count > 0 Then
                                        ' Cases 0 and 2 drill through the points in perimeter
                                        ' order, while case 1 groups the points in their unsorted
                                        ' order.
                                        Dim vUniqueLayerPointsSorted As List(Of Point3d) = GetPointsSortedForPerimeter(vUniqueLayerPoints)
                                        Select Case iPlateType
                                            Case 0
                                                holeDetail.DrillPoints = vUniqueLayerPointsSorted
                                                ' Case 0 passes zero for the two trailing sizes and
                                                ' case 2 passes twice the row sizes there; otherwise
                                                ' both make one plate at the layer centre.
                                                Create.CreateRefPlateAtPoint(CreatedADSParts, dCageWidthX + dPlateSizeX, dCageWidthY + dPlateSizeY, Convert.ToDouble(rowPlateLow("Thickness")), ptLayerCentre, Geometry.GetMatrixComponent(HDCreator.InsertMatrix, norvalin_eMatrixVectors.norvalin_XVector), Geometry.GetMatrixComponent(HDCreator.InsertMatrix, norvalin_eMatrixVectors.norvalin_YVector), 0, 0, holeDetail, CreatedChildrenObjectIDs, iHDFixNum, eCageShape.CageCircular)
                                                dPlateToSameZ = Convert.ToDouble(rowPlateLow("Thickness"))
                                            Case 1 'With x
                                                'Divide circle in chunks and create bars of length = to small group

                                                Dim oPointLists(m_iCentersNY - 1) As List(Of Point3d)
                                                For Counter As Integer = 0 To m_iCentersNY - 1
                                                    oPointLists(Counter) = New List(Of Point3d)
                                                Next

                                                ' m_iCentersNY must be at least 1. For example, 12
                                                ' points with 6 per group give groups 0-5 and 6-11;
                                                ' 8 points give 0-5 and a last group 6-7.
                                                For iStep As Integer = 0 To vUniqueLayerPoints.Count - 1 Step m_iCentersNY 'Circular group size = m_iCentersNY, Rectangular Group size = m_iCentersNy -1

                                                    ' The last group can be shorter, so Math.Min keeps
                                                    ' GetRange inside the list.
                                                    holeDetail.DrillPoints = vUniqueLayerPoints.GetRange(iStep, Math.Min(m_iCentersNY, vUniqueLayerPoints.Count - iStep))
                                                    ' One plate is made between the points of each
                                                    ' group; the loop below then makes plates across the
                                                    ' groups.
                                                    Create.CreateRefPlateBetweenPoints(CreatedADSParts, Convert.ToDouble(rowPlateLow("Thickness")), GetMatrixComponent(HDCreator.InsertMatrix, norvalin_eMatrixVectors.norvalin_ZVector), dPlateSizeX, dPlateSizeY, 1, holeDetail, CreatedChildrenObjectIDs, iHDFixNum)

                                                    For i As Integer = 0 To holeDetail.DrillPoints.Count - 1
                                                        oPointLists(i).Add(holeDetail.DrillPoints(i))
                                                    Next
                                                Next
                                                'bars in other dir for circular; a single point has no other to span to
                                                For iStep As Integer = 0 To oPointLists.Count - 1
                                                    holeDetail.DrillPoints = oPointLists(iStep)
                                                    If holeDetail.DrillPoints.Count > 1 Then
                                                        Create.CreateRefPlateBetweenPoints(CreatedADSParts, Convert.ToDouble(rowPlateLow("Thickness")), GetMatrixComponent(HDCreator.InsertMatrix, norvalin_eMatrixVectors.norvalin_ZVector), dPlateSizeX, dPlateSizeY, 0, holeDetail, CreatedChildrenObjectIDs, iHDFixNum)
                                                    End If
                                                Next

                                                ' Type 1 sets both shifts, so fixtures below are
                                                ' moved by the plate thickness too; cases 0 and 2
                                                ' move only the fixtures above.
                                                dPlateToSameZ = Convert.ToDouble(rowPlateLow("Thickness"))
                                                dPlateToSameZ2 = Convert.ToDouble(rowPlateLow("Thickness"))
                                            Case 2
                                                holeDetail.DrillPoints = vUniqueLayerPointsSorted
                                                Create.CreateRefPlateAtPoint(CreatedADSParts, dCageWidthX + dPlateSizeX, dCageWidthY + dPlateSizeY, Convert.ToDouble(rowPlateLow("Thickness")), ptLayerCentre, Geometry.GetMatrixComponent(HDCreator.InsertMatrix, norvalin_eMatrixVectors.norvalin_XVector), Geometry.GetMatrixComponent(HDCreator.InsertMatrix, norvalin_eMatrixVectors.norvalin_YVector), dPlateSizeX * 2, dPlateSizeY * 2, holeDetail, CreatedChildrenObjectIDs, iHDFixNum, eCageShape.CageCircular)
                                                dPlateToSameZ = Convert.ToDouble(rowPlateLow("Thickness"))
                                            Case 3
                                        End Select

                                        'Fixtures

                                        If Me.m_iLowPlateFixtureAbove > 0 Then
                                            ' Points move along the insert Z axis by dPlateToSameZ
                                            ' for fixtures above, and along the inverted Z axis by
                                            ' dPlateToSameZ2 for fixtures below; these fixtures go
                                            ' straight into the child list and are not attached to
                                            ' a bolt group.
                                            Create.CreateNutsWasher(Me.m_sBoltProfile, Me.m_iLowPlateFixtureAbove, eHDCageSide.Above, Geometry.GetPointsAdjustedByVector(vUniqueLayerPoints, Geometry.GetMatrixComponent(HDCreator.InsertMatrix, norvalin_eMatrixVectors.norvalin_ZVector), dPlateToSameZ), HDCreator.InsertMatrix, datFixtures, datNuts, datWashers, CreatedADSParts, iNutWasherIndex, CreatedChildrenObjectIDs)
                                        End If
                                        If Me.m_iLowPlateFixtureBelow > 0 Then
                                            Create.CreateNutsWasher(Me.m_sBoltProfile, Me.m_iLowPlateFixtureBelow, eHDCageSide.Below, Geometry.GetPointsAdjustedByVector(vUniqueLayerPoints, Geometry.GetVectorInverse(Geometry.GetMatrixComponent(HDCreator.InsertMatrix, norvalin_eMatrixVectors.norvalin_ZVector), False), dPlateToSameZ2), HDCreator.InsertMatrix, datFixtures, datNuts, datWashers, CreatedADSParts, iNutWasherIndex, CreatedChildrenObjectIDs)
                                        End If
                                    End If
                                Next

                            End If
                        End If

                        ' eNoBasePlateLowerNutFixing welds everything, including the base plate itself, at the
                        ' cage origin.
                        If Me.m_iProjectOrigin = eHDProjectionType.eNoBasePlateLowerNutFixing Then 'add base plate to the weld
                            CreatedChildrenObjectIDs.Add(oPlateFo)
                            Create.CreateWeldAt(CreatedADSParts, 9, 6, CreatedChildrenObjectIDs.ToArray, HDCreator.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, iPlatesCount)
                        Else
                            If bNoTieBars = True Then
                                ' bWeldPerGroup is always True, so with no tie bars each bolt
                                ' group is welded on its own at its WeldPoint, using only that
                                ' group's objects.
                                If bNoTieBars = bWeldPerGroup Then 'Avoiding welding twice at same place
                                    For Each oBoltGroup As BoltGroup In HDCreator.p_CreatedBolts
                                        Create.CreateWeldAt(CreatedADSParts, 22, 1.0 / 8.0 * 24, oBoltGroup.GetBoltGroupObjects.ToArray, oBoltGroup.WeldPoint, Vector3d.kXAxis, Vector3d.kYAxis, iPlatesCount)
                                    Next
                                End If
                            Else
                                ' With tie bars, one weld joins every child collected so far,
                                ' including bolts, fixtures, tie bars and lower plates, at the
                                ' cage origin.
                                Create.CreateWeldAt(CreatedADSParts, 22, 1.0 / 8.0 * 24, CreatedChildrenObjectIDs.ToArray, HDCreator.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, iPlatesCount)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' The message goes to the command line, and creation is not retried.
            AcadToolFunctions.PrintMessage("Error/Exception Create Objects - " & ex.Message, True)

        End Try
        ' Called after the Try in every case, so a partly built cage keeps the parts made before a
        ' failure.
        jointFiler.SetCreatedObjects(CreatedADSParts, True)
    End Sub

    Public Function GetTableName() As String Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.GetTableName
        ' loadDefaultValues reads this same rule table, named there without the prefix.
        Return "AstorRules.RULE_HDBoltCage_5"
    End Function

    Public Property JointId As Autodesk.AdvanceSteel.CADLink.Database.ObjectId Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.JointId
        Get
            Return mJointID
        End Get
        Set(ByVal value As Autodesk.AdvanceSteel.CADLink.Database.ObjectId)
            mJointID = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses where the properties come from, in this order: the first table row matching the
    ''' selected column and plate, then a row whose Comment is Default in one of three casings, then
    ''' the hard-coded values below; an exception at any point also ends in the hard-coded values.
    ''' </summary>
    Private Sub loadDefaultValues()
        Dim bValueLoaded As Boolean = False
        Try
            If Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstorRules.Instance.TableExist("RULE_HDBoltCage_5") Then 'Try read the table we need data from
                Dim dataTable As DataTable = Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess.AstorRules.Instance.ReadTable("RULE_HDBoltCage_5")
                Dim connRow As DataRow = Nothing
                Dim sComment As String = DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190072)
                For iloopindex As Integer = 0 To dataTable.Rows.Count - 1 Step 1
                    Dim row As DataRow = dataTable.Rows(iloopindex)
                    Dim sColumnName = row("ColumnName").ToString
                    Dim sBasePlateThickness = row("BaseThick").ToString
                    sComment = row("Comment").ToString

                    ' A % in the stored column name acts as a wildcard: once removed, an empty
                    ' name is replaced by the current one, so the Contains test passes for it; a
                    ' row of ABC also matches a column named ABC123.
                    sColumnName = sColumnName.Replace("%", "")
                    If sColumnName = "" Then sColumnName = m_sColumnName
                    ' Thickness is compared as text, so a row of 25 matches a plate of 25 but a
                    ' row of 25.0 does not.
                    If sBasePlateThickness = "%" Then sBasePlateThickness = m_dBasePlateThickness.ToString 'in .res file it always has a % sign
                    If m_sColumnName.Contains(sColumnName) AndAlso sBasePlateThickness = m_dBasePlateThickness.ToString Then 'check for equality of datatype
                        connRow = row
                        bValueLoaded = True
                        Exit For
                    End If
                Next
                If bValueLoaded Then
                    LoadValuesFromRow(connRow) 'all defined
                    AcadToolFunctions.PrintMessage(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190069) & " - " & sComment, True) ' restored from table
                Else 'or load the 1st row which should be the default. 
                    ' If several Default rows exist, only the first is used.
                    Dim selectedRows As DataRow() = dataTable.Select("Comment = 'Default' OR Comment = 'default' OR Comment = 'DEFAULT'")
                    If selectedRows.Length > 0 Then
                        LoadValuesFromRow(selectedRows(0)) 'try to restore from first row in every case
                        bValueLoaded = True
                        AcadToolFunctions.PrintMessage(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190070), True) 'loaded default
                    End If
                End If
            End If
        Catch ex As Exception
            bValueLoaded = False
            AcadToolFunctions.PrintMessage("Error/Exception Load Defaults", True)
        End Try
        ' Only the fields listed here are reset; the column name, plate thickness, rotation and
        ' offsets keep whatever they held.
        If bValueLoaded = False Then
            m_iInsertPlane = 0
            m_iBoltConfig = 1 '0-lj 1-ou
            m_iProjectOrigin = eHDProjectionType.Proj_USBP
            m_iBoltShapeType = eHDCreateType.U_Type
            m_iBoltArranger = 0 '0=auto, 1 = vertices
            m_dProjection1 = 50
            m_dProjection2 = 150
            m_dProjection3 = 100
            m_dGrout = 30

            m_dEmbedment = 300
            m_sThreadNote = ""
            m_sBoltProfile = "NZS_Round#@§@#RMS20"

            m_dCentersDX = 200
            m_dCentersDY = 300
            m_iCentersNX = 6 'Number of total points for circular
            m_iCentersNY = 6 'Number of points for rect in columnar dir
            m_iIgnoreInner = 0 'False

            m_iTieBarType = 0
            m_sTieBarProfile = "NZS_Round#@§@#RMS10"
            m_sTieBarCenters = Strings.LoadSpacingDefaultsTBBasedOnUnits() 'for 90 deg case

            m_iWasherPlates = 0 'no
            m_dWasherThickness = 5
            m_dWasherWidth = 100
            m_sWasherPlateCenters = Strings.LoadSpacingDefaultsWBasedOnUnits()
            m_iWasherPlateFixtureAbove = 0
            m_iWasherPlateFixtureBelow = 0

            m_iBarCase = 0
            m_sCasingProfile = "AS-NZS CHS - CF C250#@§@#CHS 33.7x4.0" 'Just to add whatever is in the table.Not intended to be here if we provide default in table

            m_iPlateFixtureAbove = 0
            m_iPlateFixtureBelow = 0

            'lower weld plate properties
            m_iLowPlateType = 0 'lower circle
            m_iLowPlateFixtureAbove = 0 'no fix
            m_iLowPlateFixtureBelow = 0 'no fix
            m_sLowPlateFixCenters = Strings.LoadSpacingDefaultsWBasedOnUnits()

            AcadToolFunctions.PrintMessage(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190071), True) 'No default line
        End If

    End Sub

    ''' <summary>
    ''' Column names match the filer keys of Save and Load; rotation, offsets, column name and plate
    ''' thickness are not taken from the row. A DBNull in a numeric column makes Convert throw,
    ''' which loadDefaultValues catches and answers with its hard-coded values.
    ''' </summary>
    Private Sub LoadValuesFromRow(ByVal MyDataRow As DataRow)
        m_iInsertPlane = Convert.ToInt32(MyDataRow("InsertPlane"))
        m_iBoltConfig = Convert.ToInt32(MyDataRow("BoltConfig")) '0-lj 1-ou
        m_iBoltShapeType = Convert.ToInt32(MyDataRow("BoltShapeType"))
        m_iBoltArranger = Convert.ToInt32(MyDataRow("BoltArranger")) '0=auto, 1 = vertices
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
        m_sTieBarCenters = MyDataRow("TieBarCenters").ToString 'for 90 deg case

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

        'lower weld plate properties
        m_iLowPlateType = Convert.ToInt32(MyDataRow("LowPlateType"))
        m_iLowPlateFixtureAbove = Convert.ToInt32(MyDataRow("LowPlateFixAbove"))
        m_iLowPlateFixtureBelow = Convert.ToInt32(MyDataRow("LowPlateFixBelow"))
        m_sLowPlateFixCenters = MyDataRow("LowPlateCenters").ToString()
    End Sub
End Class
