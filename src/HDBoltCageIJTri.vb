' Defines an Advance Steel joint rule that builds a triangular bolt cage under a column base
' plate. Query picks the column and the plate, stores them on the joint in that order, and fills
' the public fields from a rules table row or from hard-coded values. Save and Load persist the
' same fields under fixed keys, and GetRulePages exposes a subset of them as dialog controls named
' with those keys. CreateObjects reads the two stored inputs back and builds bolts, nuts and
' washers, tie bars, lower plates and welds through the helper modules. It collects every part in
' one list and hands that list to the joint at the end, even if creation stops partway.
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.CADLink
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Modeler
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Arrangement
Imports Autodesk.AdvanceSteel.Contours
Imports Autodesk.AdvanceSteel.Profiles
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DotNetRoots.Units
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports SelectorType = Autodesk.AdvanceSteel.ConstructionTypes.IRuleUIBuilder.eSelectorType
Imports System.Runtime.InteropServices
Imports Autodesk.AdvanceSteel.DotNetRoots


''' <summary>
''' Each instance holds the settings of one joint. JointId must be set before Query or
''' CreateObjects, because both open the joint through it.
''' </summary>
Public Class HDBoltCageIJTri

    'HDBoltCage-9-Tri

    ' Standard data members for all Rule types
    ' an Interface which contains the different methods which makes part of the construction process.
    Implements IRule

    ''' <summary>
    ''' Backing store for JointId. It keeps the default ObjectId until the host assigns one.
    ''' </summary>
    Dim mJointID As Database.ObjectId = Nothing

    'data members collected from UI
    Public m_sColumnName As String
    ''' <summary>
    ''' m_sColumnName and this thickness come from the picked column and plate in Query and are
    ''' refreshed in CreateObjects. loadDefaultValues matches them against the ColumnName and
    ''' BaseThick columns of the rules table.
    ''' </summary>
    Public m_dBasePlateThickness As Double
    Public m_iInsertPlane As Integer
    Public m_iBoltConfig As Integer
    Public m_iBoltShapeType As Integer
    Public m_iBoltArranger As Integer
    Public m_iProjectOrigin As Integer
    ''' <summary>
    ''' Projection1 feeds the projection calculation in CreateObjects, Projection2 becomes the
    ''' creator's LegExtension, and Projection3 is only saved, loaded and defaulted.
    ''' </summary>
    Public m_dProjection1 As Double
    Public m_dProjection2 As Double
    Public m_dProjection3 As Double
    ''' <summary>
    ''' Grout is added to the embedment, so 300 embedment with 30 grout gives 330 measured from the
    ''' underside of the base plate. It is also passed to the projection calculation.
    ''' </summary>
    Public m_dGrout As Double
    Public m_dEmbedment As Double
    ''' <summary>
    ''' Stored under the key ThreadLength1 and passed to the creator as its item note.
    ''' </summary>
    Public m_sThreadNote As String
    Public m_dRotation As Double
    Public m_dXOffset As Double
    Public m_dYOffset As Double
    ''' <summary>
    ''' CreateObjects overwrites this from the BoltProfile column of the chosen bolt configuration
    ''' row, so a value loaded from a file or table is replaced on every build.
    ''' </summary>
    Public m_sBoltProfile As String
    ''' <summary>
    ''' DX, DY, NX and NY go to SetSpacing unchanged. If NX or NY is 1, CreateObjects leaves the tie
    ''' bar loop open.
    ''' </summary>
    Public m_dCentersDX As Double
    Public m_dCentersDY As Double
    Public m_iCentersNX As Integer
    Public m_iCentersNY As Integer
    ''' <summary>
    ''' Any nonzero value turns into True through Int16 and Boolean conversion, for example 1 or -1.
    ''' </summary>
    Public m_iIgnoreInner As Integer
    ''' <summary>
    ''' The washer plate and casing settings are saved, loaded and defaulted. Load forces
    ''' m_iWasherPlates and m_iBarCase to 0 for data written before version 1.
    ''' </summary>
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
    ''' A spacing string parsed by Strings.GetSpacings. Each spacing moves the next tie bar row
    ''' further from the cage origin.
    ''' </summary>
    Public m_sTieBarCenters As String
    ''' <summary>
    ''' 0 creates no tie bars. Values 1 to 3 choose among three CreateTieBars argument sets, and any
    ''' of them switches welding from per bolt group to one weld over all parts.
    ''' </summary>
    Public m_iTieBarType As Integer
    ''' <summary>
    ''' These are keys into the PlateFixture table, and 0 or less skips the nuts and washers on that
    ''' side of each bolt group.
    ''' </summary>
    Public m_iPlateFixtureAbove As Integer
    Public m_iPlateFixtureBelow As Integer
    ''' <summary>
    ''' Key into the PlateConfig table. The PlateType column of the matched row, not this key,
    ''' decides which lower plate shape is built.
    ''' </summary>
    Public m_iLowPlateType As Integer
    Public m_iLowPlateFixtureAbove As Integer
    Public m_iLowPlateFixtureBelow As Integer
    ''' <summary>
    ''' Spacing string for lower plate rows, applied cumulatively in the same way as the tie bar
    ''' centers.
    ''' </summary>
    Public m_sLowPlateFixCenters As String


    ''' <summary>
    ''' Runs when the joint is placed. The column is picked first and the plate second, and
    ''' CreateObjects relies on that order when it reads ElementAt(0) and ElementAt(1).
    ''' </summary>
    Public Sub Query(ByVal UI As IUI) Implements IRule.Query

        Dim selectError As eUIErrorCodes = Nothing
        'asks for a column/beam
        Dim colBeams() As FilerObject
        ' The number passed to SelectObjects is a prompt resource id. Cancelling either prompt
        ' throws, which aborts placement before anything is stored on the joint.
        colBeams = UI.SelectObjects(163, selectError)
        If selectError = eUIErrorCodes.eCancel OrElse selectError = eUIErrorCodes.eRTCancel Then
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190060))
        End If

        'asks for a base plate
        selectError = Nothing
        Dim basePlates() As FilerObject
        basePlates = UI.SelectObjects(30287, selectError)
        If selectError = eUIErrorCodes.eCancel OrElse selectError = eUIErrorCodes.eRTCancel Then
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190060))
        End If
        ' Both selections are reduced to their first object, so extra picks in either prompt are
        ' ignored.
        Dim allObjectsPicked As IEnumerable(Of FilerObject) = New FilerObject() {colBeams(0), basePlates(0)}
        '' Make sure we have two objects before proceeding.
        If allObjectsPicked.Count() = 2 Then

            'may not be necessary since grips will be created in Rule in ASModeler from these entries
            m_sColumnName = DirectCast(colBeams(0), StraightBeam).ProfName.ToString
            ' The column profile name and plate thickness are stored before loadDefaultValues
            ' runs, because that method matches table rows against these two values.
            m_dBasePlateThickness = DirectCast(basePlates(0), Plate).Thickness

            Dim iJoint As IJoint

            ' TryCast gives Nothing when the id does not open as an IJoint, and then no input
            ' objects are stored.
            iJoint = TryCast(DatabaseManager.Open(JointId), IJoint)
            ' Enumerable.Repeat gives one flag of 1 per input, here the array {1, 1}.
            If Not IsNothing(iJoint) Then iJoint.SetInputObjects(allObjectsPicked, Enumerable.Repeat(1, allObjectsPicked.Count()).ToArray())
        Else
            'throw exception
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190046))
        End If
        ' Overwrites most fields with table or hard-coded defaults, so user values from earlier
        ' are not kept past this call.
        loadDefaultValues()
    End Sub

    ''' <summary>
    ''' Writes version 1 and then every field under its key. Load reads by key name, so a renamed
    ''' key here must be renamed there too. Some keys differ from the field names, such as
    ''' ThreadLength1 for the thread note and BarCasing for the casing profile.
    ''' </summary>
    Public Sub Save(ByVal Filer As Autodesk.AdvanceSteel.ConstructionTypes.IFiler) Implements IRule.Save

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
    ''' Restores the fields written by Save, then repairs values that older data or unsupported
    ''' shapes could leave behind.
    ''' </summary>
    Public Sub Load(ByVal Filer As Autodesk.AdvanceSteel.ConstructionTypes.IFiler) Implements IRule.Load
        ' Sets a shared name on the Common module whenever a joint of this rule is loaded, which
        ' other Common code can read.
        Common.JOINTNAME = "HDBoltCageIJTri"
        ' True only for data saved before version 1.
        Dim isOldRule As Boolean = (Filer.ReadVersion() < 1)
        ' Convert.ToString turns a missing item into an empty string. The DirectCast reads further
        ' down, for the profile and centers strings, instead need the stored item to be a String
        ' or Nothing.
        m_sColumnName = Convert.ToString(Filer.ReadItem("ColumnName"))
        m_dBasePlateThickness = Convert.ToDouble(Filer.ReadItem("BaseThick"))
        m_iInsertPlane = Convert.ToInt32(Filer.ReadItem("InsertPlane"))
        m_iBoltConfig = Convert.ToInt32(Filer.ReadItem("BoltConfig"))
        m_iProjectOrigin = Convert.ToInt32(Filer.ReadItem("ProjectionOrigin"))
        m_iBoltShapeType = Convert.ToInt32(Filer.ReadItem("BoltShapeType"))
        ' Only shape types 1, 2 and 4 are accepted for this triangular cage. Any other stored
        ' value, for example 3, falls back to eHDCreateType.I_Type.
        Dim TripleCheckShapeTypeList As List(Of Integer) = New List(Of Integer)(New Integer() {1, 2, 4})
        If Not TripleCheckShapeTypeList.Contains(m_iBoltShapeType) Then m_iBoltShapeType = eHDCreateType.I_Type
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

        ' For data saved before version 1, these fields are forced back. Bar casing and washer
        ' plates are turned off, the grid is reset to 2 x 2, tie bar type 4 becomes 3 and
        ' arranger -1 becomes 0, whatever the joint had saved.
        If isOldRule Then
            m_iBarCase = 0
            m_iWasherPlates = 0
            m_iCentersNX = 2
            m_iCentersNY = 2
            If m_iTieBarType = 4 Then m_iTieBarType = 3

            ' Maps the None arranger to Left for old data, in step with the tie bar type change
            ' above.
            If m_iBoltArranger = eCageBoltArranger.None Then m_iBoltArranger = eCageBoltArranger.Left

        End If

    End Sub

    ''' <summary>
    ''' Builds five dialog pages. Each control is bound by a name that matches a Save and Load key,
    ''' so renaming a key without changing its control name cuts the link. CentersNX, CentersNY,
    ''' IgnoreInner, Projection3 and the washer and casing fields get no control here and keep their
    ''' loaded or default values.
    ''' </summary>
    Public Sub GetRulePages(ByVal Builder As IRuleUIBuilder) Implements IRule.GetRulePages

        'List of all rule pages (strings) with rule data.
        Dim theGroup As Integer
        ' The numeric arguments here and below are resource and bitmap ids read by the host, not
        ' sizes.
        Builder.SheetPromptId = 190258 ' Cage design project（HD Bolt Cage)
        Builder.FirstPageBitmapIdx = 190034 'define the symbol on the first page with index
        Builder.SheetDimension = IRuleUIBuilder.eSheetDimension.eSmall
        theGroup = Builder.BuildRulePage(190580, -1, 190019) 'Module titles, Bitmap index
        ' Custom selectors fill their lists from the named database tables. BoltConfig and
        ' PlateConfig are the same tables CreateObjects queries by Key.
        Builder.AddSelectorCustom(theGroup, AstCrtlDb.Instance.readUPS_PRP(190590), "BoltConfig", "RULE_HDBoltCage_BoltConfig") 'Bolt configuration
        Builder.AddSelectorCustom(theGroup, AstCrtlDb.Instance.readUPS_PRP(190591), "BoltShapeType", "RULE_HDBoltCage_2_ShapeType") 'circular/square
        Builder.AddTextBox(theGroup, AstCrtlDb.Instance.readUPS_PRP(190592), "CentersDX", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(theGroup, AstCrtlDb.Instance.readUPS_PRP(190593), "CentersDY", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(theGroup, AstCrtlDb.Instance.readUPS_PRP(190594), "Rotation", GetType(Double), Unit.eUnitType.kAngle)
        Builder.AddTextBox(theGroup, AstCrtlDb.Instance.readUPS_PRP(190595), "XOffset", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(theGroup, AstCrtlDb.Instance.readUPS_PRP(190596), "YOffset", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(theGroup, AstCrtlDb.Instance.readUPS_PRP(190597), "Projection2", GetType(Double), Unit.eUnitType.kDistance)
        theGroup = Builder.BuildRulePage(190581, -1, 190012) 'Module title, Bitmap index
        Builder.AddSelectorCustom(theGroup, AstCrtlDb.Instance.readUPS_PRP(190598), "ProjectionOrigin", "RULE_HDBoltCage_ProjectionOrigin")
        Builder.AddTextBox(theGroup, AstCrtlDb.Instance.readUPS_PRP(190599), "Projection1", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(theGroup, AstCrtlDb.Instance.readUPS_PRP(190600), "GroutThickness", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(theGroup, AstCrtlDb.Instance.readUPS_PRP(190601), "Embedment", GetType(Double), Unit.eUnitType.kDistance)
        ' The thread note is a free string, so its control is typed String with no unit.
        Builder.AddTextBox(theGroup, AstCrtlDb.Instance.readUPS_PRP(190602), "ThreadLength1", GetType(String))
        Builder.AddSelectorCustom(theGroup, AstCrtlDb.Instance.readUPS_PRP(190603), "BoltArranger", "RULE_HDBoltCage_Arranger")
        theGroup = Builder.BuildRulePage(190582, -1, 190013) 'Module title, Bitmap index
        Builder.AddSelectorCustom(theGroup, AstCrtlDb.Instance.readUPS_PRP(190604), "PlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(theGroup, AstCrtlDb.Instance.readUPS_PRP(190605), "PlateFixBelow", "RULE_HDBoltCage_PlateFixture")
        theGroup = Builder.BuildRulePage(190583, -1, 190014) 'Module title, Bitmap index
        ' The one-column list is passed to the shape restriction helper for the tie bar profile
        ' selector.
        Dim reqDBCol As New List(Of String)
        reqDBCol.Add("D")
        Builder.AddSelectorCustom(theGroup, AstCrtlDb.Instance.readUPS_PRP(190606), "TieBarType", "RULE_HDBoltCage_TieBarTypes") 'tie bar options
        Builder.AddSelector(theGroup, SelectorType.selectorProfile, AstCrtlDb.Instance.readUPS_PRP(190607), "TieBarProfile", Common.GetJointsGUIAllowedShapeRestriction("HDBoltCage", "TieBarProfile", reqDBCol)) 'tie bar profile
        Builder.AddTextBox(theGroup, AstCrtlDb.Instance.readUPS_PRP(190608), "TieBarCenters", GetType(String)) 'tie bar centers
        theGroup = Builder.BuildRulePage(190584, -1, 190015) 'Module title, Bitmap index
        Builder.AddSelectorCustom(theGroup, AstCrtlDb.Instance.readUPS_PRP(190609), "LowPlateType", "RULE_HDBoltCage_PlateConfig")
        Builder.AddSelectorCustom(theGroup, AstCrtlDb.Instance.readUPS_PRP(190610), "LowPlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(theGroup, AstCrtlDb.Instance.readUPS_PRP(190611), "LowPlateFixBelow", "RULE_HDBoltCage_PlateFixture")
        Builder.AddTextBox(theGroup, AstCrtlDb.Instance.readUPS_PRP(190612), "LowPlateCenters", GetType(String))

    End Sub

    ''' <summary>
    ''' Builds all cage parts for the joint. The stored beam and plate place a cage origin where the
    ''' column axis hits the plate. The bolt configuration row drives the bolt profile, material,
    ''' hole clearance and bend radius, the lower plate row drives the plate shape, and fixture, tie
    ''' bar and weld choices follow from the fields. Any exception is printed rather than rethrown,
    ''' and the parts recorded so far are still handed to the joint.
    ''' </summary>
    Public Sub CreateObjects() Implements IRule.CreateObjects
        Dim success As Boolean = True
        ' Opened again here rather than kept from Query, so the inputs stored on the joint are the
        ' single source of the beam and plate.
        Dim iJointBase As IJoint = TryCast(DatabaseManager.Open(JointId), IJoint)
        Dim GetObjects As IEnumerable(Of FilerObject) = iJointBase.InputObjects
        ' These counters are passed to the create helpers to number the parts they register.
        ' plateCount, weldBoltCount and nutWasherCount run across all loops below.
        Dim plateCount As Integer = 0
        Dim weldBoltCount As Integer = 0
        Dim nutWasherCount As Integer = 0
        Dim listCreatedObjectInformation As New List(Of CreatedObjectInformation)()
        Try
            ' With any count other than two inputs nothing is built, and the joint still receives
            ' an empty list.
            If GetObjects.Count() = 2 Then
                Dim filerObjBM As FilerObject = GetObjects.ElementAt(0)
                Dim filerObjPL As FilerObject = GetObjects.ElementAt(1)
                If Not IsNothing(filerObjBM) AndAlso Not IsNothing(filerObjPL) Then
                    ' First throws if no row has Key = m_iBoltConfig. The Catch below reports
                    ' it, so nothing is created for this joint.
                    Dim MyRowBolts As DataRow = (From myRow In Common.GetDatabaseData("RULE_HDBoltCage_BoltConfig") Where myRow.Field(Of Integer)("Key") = m_iBoltConfig Select myRow).First
                    Dim NutData As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Nut")
                    Dim WasherData As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Washer")
                    Dim PlateFixData As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_PlateFixture")


                    ' Same lookup pattern for the lower plate configuration. A missing key throws
                    ' before any bolt is made.
                    Dim MyRowLowPlate As DataRow = (From myRow In Common.GetDatabaseData("RULE_HDBoltCage_PlateConfig") Where myRow.Field(Of Integer)("Key") = m_iLowPlateType Select myRow).First


                    Dim abovePlateFixtureHeight As Double = 0
                    ' The height of the nuts and washers above the plate is only computed when a
                    ' base plate fixing applies. It is used later only for the Proj_TON origin.
                    If Not m_iProjectOrigin = eHDProjectionType.eNoBasePlateLowerNutFixing Then abovePlateFixtureHeight = Common.GetNutsWasherHeight(m_iPlateFixtureAbove, PlateFixData, NutData, WasherData)

                    ' Both spacing lists are parsed up front and drive the tie bar and lower plate
                    ' row loops.
                    Dim tieBarXDim As List(Of Double) = Strings.GetSpacings(m_sTieBarCenters)
                    Dim lowerPlateYDim As List(Of Double) = Strings.GetSpacings(m_sLowPlateFixCenters)

                    'bolt Parameters
                    m_sBoltProfile = MyRowBolts("BoltProfile").ToString
                    ' The bolt profile is taken from the configuration row first, so the DSTV
                    ' lookup below uses the table's profile, not the saved one.
                    Dim sMatBolt As String = MyRowBolts("BoltMaterial").ToString
                    'get size of bolt head
                    Dim BoltDia As Double = ProfilesManager.GetProfileType(New ProfileName(m_sBoltProfile)).GetDSTVValues().H1

                    'updating data through linkages
                    Dim ColBeam As StraightBeam = TryCast(filerObjBM, StraightBeam)
                    Dim BasePlate As Plate = TryCast(filerObjPL, Plate)

                    Dim iNumHits As Integer = 0
                    m_sColumnName = ColBeam.ProfName.ToString
                    m_dBasePlateThickness = BasePlate.Thickness

                    'create the bolt holes...
                    Dim myHoleData As Common.HoleData
                    ' Hole diameter is bolt diameter plus the row's clearance, for example 20 + 2
                    ' = 22. The 1 by 1 arranger places one hole at each drill point set later.
                    myHoleData.Diameter = BoltDia + Convert.ToDouble(MyRowBolts("HoleClear"))
                    myHoleData.HoleArranger = New RectangularArranger(New Matrix2d(), 0.0, 0.0, 1, 1)
                    myHoleData.HoleType = Hole.eHoleType.kRound

                    ' The ray tests the base plate body. It is cast from the column start along
                    ' the column direction, and the lowest hit point becomes the cage origin. If
                    ' it misses, nothing is built and no weld is made.
                    Dim myIntersectionRayDown As New IntersectionRay(BasePlate, BodyContext.eBodyContext.kNormal, 500, 500)
                    Dim VectorToIntersect As Vector3d = Geometry.GetVectorBetweenPoints(ColBeam.GetPointAtStart, ColBeam.GetPointAtEnd)

                    If myIntersectionRayDown.IntersectWith(ColBeam.GetPointAtStart, VectorToIntersect, iNumHits) Then
                        Dim bottomPoint As Point3d = myIntersectionRayDown.GetLowestZPoint
                        Dim myHDCreator As New HDCreator(CType(m_iBoltShapeType, Enums.eHDCreateType), CType(m_iProjectOrigin, Enums.eHDProjectionType), bottomPoint)


                        'Finds the plane from Column...
                        Dim MyColEnd As Beam.eEnd = Beam.eEnd.kBoth
                        ' Picks the column end nearest the hit point, so the cage uses the
                        ' physical coordinate system at the base end whichever way the column was
                        ' drawn.
                        Geometry.GetCloesetEndPoint(ColBeam, bottomPoint, MyColEnd)
                        Dim MyBaseCS As Matrix3d = Nothing
                        Select Case MyColEnd
                            Case Is = Beam.eEnd.kStart
                                MyBaseCS = ColBeam.PhysCSStart
                            Case Is = Beam.eEnd.kEnd
                                MyBaseCS = ColBeam.PhysCSEnd
                        End Select

                        ' Must come before the offsets, spacing and projection are set, since
                        ' those are taken in this insert system.
                        myHDCreator.SetInsertVectors(MyBaseCS)

                        myHDCreator.BasePlateThickness = BasePlate.Thickness
                        myHDCreator.Rotation_Rad = Geometry.DegreesToRadians(m_dRotation)
                        myHDCreator.SetOffset(m_dXOffset, m_dYOffset)
                        myHDCreator.LegExtension = m_dProjection2
                        ' The row either stores the radius as a number or as a formula that is
                        ' evaluated against the bolt profile.
                        Dim RadiusType As Integer = Convert.ToInt32(MyRowBolts("RadiusType"))
                        Select Case RadiusType
                            Case HDCreator.eRadiusType.Constant
                                myHDCreator.Radius = Convert.ToDouble(MyRowBolts("Radius"))
                            Case HDCreator.eRadiusType.FromFormula
                                myHDCreator.Radius = Strings.GetDiameterFromFormula(MyRowBolts("Radius").ToString, m_sBoltProfile)
                        End Select
                        myHDCreator.SetSpacing(m_dCentersDX, m_dCentersDY, m_iCentersNX, m_iCentersNY)
                        myHDCreator.SetItemNote = m_sThreadNote
                        ' For Proj_TON the reference thickness includes the nut and washer stack
                        ' above the plate. For example, a 25 plate with 30 of fixtures gives 55,
                        ' while other origins pass only the 25 plate thickness.
                        myHDCreator.ProjectionFromUBP = Common.GetProjectionFromUBP(CType(m_iProjectOrigin, Enums.eHDProjectionType), m_dProjection1, BasePlate.Thickness + If(m_iProjectOrigin = eHDProjectionType.Proj_TON, abovePlateFixtureHeight, 0.0), m_dGrout)
                        myHDCreator.EmbedmentFromUBP = m_dEmbedment + m_dGrout
                        myHDCreator.BarProfile = m_sBoltProfile
                        myHDCreator.Material = sMatBolt
                        myHDCreator.IgnoreInnerBolts = Convert.ToBoolean(Convert.ToInt16(m_iIgnoreInner))
                        ' Fixes this rule to the triangular cage whatever shape type was stored,
                        ' and the arranger picks how the bolts are laid out on it.
                        myHDCreator.SetCageShape = Enums.eCageShape.CageTriangular
                        myHDCreator.CageBoltArranger = CType(m_iBoltArranger, Enums.eCageBoltArranger)
                        Dim CreatedObjects As New List(Of FilerObject)
                        Dim CreatedBolts As New List(Of PolyBeam)
                        ' Stays True unless a tie bar case runs, and then it selects the per bolt
                        ' group weld branch at the end.
                        Dim weldEachBoltGroup As Boolean = True
                        ' Create fills CreatedBolts with the bent bars. When it fails, the tie
                        ' bars, plates and fixtures are skipped, but the weld step below still
                        ' runs with whatever CreatedObjects holds.
                        If myHDCreator.Create(CreatedBolts) Then   'Bolt
                            Dim boltCount As Integer = 0
                            For Each MyPolyBeam As PolyBeam In CreatedBolts
                                CreatedObjects.Add(MyPolyBeam)
                                ' Each bar is registered as Anchor_Bolt with a running index
                                ' starting at 0.
                                FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(MyPolyBeam, listCreatedObjectInformation, "Anchor_Bolt", boltCount)
                                boltCount += 1
                            Next

                            'Plate fixture
                            For Each iBoltGroup As BoltGroup In myHDCreator.p_CreatedBolts
                                If m_iPlateFixtureAbove > 0 Then
                                    'these should be generic penetrations, holes and refplates...based upon the Rule data
                                    Dim CreatedObjectsInner As New List(Of FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureAbove, eHDCageSide.Above, iBoltGroup.GetUpperPoints, myHDCreator.InsertMatrix, PlateFixData, NutData, WasherData, listCreatedObjectInformation, nutWasherCount, CreatedObjectsInner)
                                    If CreatedObjectsInner.Count > 0 Then
                                        CreatedObjects.AddRange(CreatedObjectsInner)
                                        iBoltGroup.AddParts = CreatedObjectsInner
                                    End If


                                End If

                                If m_iPlateFixtureBelow > 0 Then
                                    'these should be generic penetrations, holes and refplates...based upon the Rule data
                                    Dim CreatedObjectsInner As New List(Of FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureBelow, eHDCageSide.Below, iBoltGroup.GetLowerPoints, myHDCreator.InsertMatrix, PlateFixData, NutData, WasherData, listCreatedObjectInformation, nutWasherCount, CreatedObjectsInner)
                                    If CreatedObjectsInner.Count > 0 Then
                                        CreatedObjects.AddRange(CreatedObjectsInner)
                                        iBoltGroup.AddParts = CreatedObjectsInner
                                    End If
                                End If
                            Next


                            Dim iTieBarOffset As Double = 0.0
                            Dim iTieBarCount As Integer = 0
                            ' The tie bar diameter is looked up before the type check, so it is
                            ' computed even when no tie bars are made.
                            Dim TieBarDia As Double = ProfilesManager.GetProfileType(New ProfileName(m_sTieBarProfile)).GetDSTVValues().H1

                            'TieBar...
                            If m_iTieBarType > 0 Then
                                For Each iSpacing As Double In tieBarXDim
                                    ' Offsets accumulate below the origin. For spacings 100 and
                                    ' 200 the rows sit at -100 and then -300.
                                    iTieBarOffset -= iSpacing
                                    Dim rowPoint As Point3d = Nothing
                                    ' Returns the bolt points at this offset and sets rowPoint. An
                                    ' offset beyond the bolts can give an empty list, and that row
                                    ' is then skipped.
                                    Dim pts As List(Of Point3d) = myHDCreator.GetPointsAtOffset(iTieBarOffset, rowPoint)
                                    ' The tie loop is closed only when both NX and NY are above
                                    ' 1.
                                    Dim closeTieLoop As Boolean = CType(If(m_iCentersNX = 1 Or m_iCentersNY = 1, 0, 1), Boolean)
                                    If pts.Count > 0 Then
                                        ' Perimeter order makes consecutive points adjacent around
                                        ' the triangle before bars are drawn between them.
                                        Dim sortedPoints As List(Of Point3d) = Geometry.GetPointsSortedForPerimeter(pts)

                                        Select Case m_iTieBarType
                                            Case 0
                                            Case 1
                                                ' Both offsets are half the bolt diameter plus half
                                                ' the tie bar diameter, for example 20/2 + 10/2 =
                                                ' 15, so the bar's axis clears the bolt's axis by
                                                ' that distance. Case 1 passes BoltDia/2 where case
                                                ' 2 passes 0, and case 3 also passes False for the
                                                ' sixth argument.
                                                Dim iobjects As List(Of FilerObject) = Common.CreateTieBars(m_sTieBarProfile, sortedPoints, BoltDia / 2 + TieBarDia / 2, -(BoltDia / 2 + TieBarDia / 2), closeTieLoop, True, BoltDia / 2, listCreatedObjectInformation, iTieBarCount, False, Nothing)
                                                CreatedObjects.AddRange(iobjects)
                                                weldEachBoltGroup = False
                                            Case 2
                                                Dim iobjects As List(Of FilerObject) = Common.CreateTieBars(m_sTieBarProfile, sortedPoints, BoltDia / 2 + TieBarDia / 2, -(BoltDia / 2 + TieBarDia / 2), closeTieLoop, True, 0, listCreatedObjectInformation, iTieBarCount, False, Nothing)
                                                CreatedObjects.AddRange(iobjects)
                                                weldEachBoltGroup = False
                                            Case 3
                                                Dim iobjects As List(Of FilerObject) = Common.CreateTieBars(m_sTieBarProfile, sortedPoints, BoltDia / 2 + TieBarDia / 2, -(BoltDia / 2 + TieBarDia / 2), closeTieLoop, False, 0, listCreatedObjectInformation, iTieBarCount, False, Nothing)
                                                CreatedObjects.AddRange(iobjects)
                                                weldEachBoltGroup = False
                                        End Select


                                    End If
                                Next
                            End If

                            Dim iPlateOffset As Double = 0.0
                            ' The plate shape comes from the configuration row's PlateType column.
                            ' Case 3 and any unlisted value build no plate but still place
                            ' fixtures.
                            Dim iPlateType As Integer = Convert.ToInt32(MyRowLowPlate("PlateType"))
                            'Low Plate Section.....Plates
                            If Not iPlateType = LowPlateType.LowerPlateNone Then
                                ' Margins are token expressions evaluated against the bolt profile
                                ' and added to the cage size in each direction.
                                Dim plateMarginX As Double = Strings.EvaluateTokenValues(MyRowLowPlate("SizeX").ToString, m_sBoltProfile)
                                Dim plateMarginY As Double = Strings.EvaluateTokenValues(MyRowLowPlate("SizeY").ToString, m_sBoltProfile)
                                Dim CageSizeX As Double = myHDCreator.GetCageSize(Enums.eCageDirection.CageDirection_X)
                                Dim CageSizeY As Double = myHDCreator.GetCageSize(Enums.eCageDirection.CageDirection_Y)

                                ' Rows step down cumulatively from the origin, like the tie bar
                                ' rows.
                                For Each iSpacing As Double In lowerPlateYDim
                                    iPlateOffset -= iSpacing
                                    Dim rowPoint As Point3d = Nothing
                                    Dim pts As List(Of Point3d) = myHDCreator.GetPointsAtOffset(iPlateOffset, rowPoint)
                                    ' pLineThick and pLineThickDown are the plate thickness above
                                    ' and below the row that the fixture points are shifted by.
                                    ' They stay 0 when no plate is built.
                                    Dim pLineThick As Double = 0
                                    Dim pLineThickDown As Double = 0
                                    Dim triBeamDirection As Boolean = False
                                    If pts.Count > 0 Then
                                        Dim sortedPoints As List(Of Point3d) = Geometry.GetPointsSortedForPerimeter(pts)
                                        Select Case iPlateType
                                            Case 0
                                                ' myHoleData is shared by all plate calls, so
                                                ' DrillPoints must be reset before each one.
                                                myHoleData.DrillPoints = sortedPoints
                                                ' One rectangular plate centred at rowPoint along
                                                ' the insert X and Y axes, sized cage size plus
                                                ' margin in each direction.
                                                Create.CreateRefPlateAtPoint(listCreatedObjectInformation, CageSizeX + plateMarginX, CageSizeY + plateMarginY, Convert.ToDouble(MyRowLowPlate("Thickness")), rowPoint, Geometry.GetMatrixComponent(myHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector), Geometry.GetMatrixComponent(myHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector), 0, 0, myHoleData, CreatedObjects, plateCount, Enums.eCageShape.CageRectangular)
                                                pLineThick = Convert.ToDouble(MyRowLowPlate("Thickness"))
                                            Case 1
                                                triBeamDirection = True
                                                ' Case 1 makes three plates along the triangle's
                                                ' sides from the unsorted points, so the row must
                                                ' yield at least three points.
                                                Dim BeamDirection As Vector3d = Geometry.GetMatrixComponent(myHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector)
                                                pLineThick = Convert.ToDouble(MyRowLowPlate("Thickness"))
                                                pLineThickDown = Convert.ToDouble(MyRowLowPlate("Thickness"))

                                                'Direction 1
                                                myHoleData.DrillPoints = New List(Of Point3d)({pts(0), pts(1)})
                                                Create.CreateRefPlateBetweenPoints(listCreatedObjectInformation, Convert.ToDouble(MyRowLowPlate("Thickness")), BeamDirection, plateMarginX, plateMarginY, 0, myHoleData, CreatedObjects, plateCount)
                                                'Direction 2
                                                myHoleData.DrillPoints = New List(Of Point3d)({Geometry.GetPointInDirection(pts(1), BeamDirection, pLineThick), Geometry.GetPointInDirection(pts(2), BeamDirection, pLineThick)})
                                                Create.CreateRefPlateBetweenPoints(listCreatedObjectInformation, Convert.ToDouble(MyRowLowPlate("Thickness")), BeamDirection, plateMarginX, plateMarginY, 0, myHoleData, CreatedObjects, plateCount)
                                                'Direction 3
                                                myHoleData.DrillPoints = New List(Of Point3d)({Geometry.GetPointInDirection(pts(2), BeamDirection, (-pLineThickDown)), Geometry.GetPointInDirection(pts(0), BeamDirection, (-pLineThickDown))})
                                                Create.CreateRefPlateBetweenPoints(listCreatedObjectInformation, Convert.ToDouble(MyRowLowPlate("Thickness")), BeamDirection, plateMarginX, plateMarginY, 0, myHoleData, CreatedObjects, plateCount)

                                            Case 2
                                                myHoleData.DrillPoints = sortedPoints
                                                ' Same plate as case 0, except that twice each
                                                ' margin is passed in the two arguments that case 0
                                                ' leaves at 0.
                                                Create.CreateRefPlateAtPoint(listCreatedObjectInformation, CageSizeX + plateMarginX, CageSizeY + plateMarginY, Convert.ToDouble(MyRowLowPlate("Thickness")), rowPoint, Geometry.GetMatrixComponent(myHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector), Geometry.GetMatrixComponent(myHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector), plateMarginX * 2, plateMarginY * 2, myHoleData, CreatedObjects, plateCount, Enums.eCageShape.CageRectangular)
                                                pLineThick = Convert.ToDouble(MyRowLowPlate("Thickness"))
                                            Case 3
                                        End Select

                                        ' The triangular variants move the points to the stacked
                                        ' plate levels of case 1. Other plate types shift all
                                        ' points by pLineThick, so the nuts sit on top of the
                                        ' plate.
                                        If m_iLowPlateFixtureAbove > 0 Then
                                            If triBeamDirection Then
                                                Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureAbove, eHDCageSide.Above, Geometry.GetPointsAdjustedByVectorTriUp(pts, Geometry.GetMatrixComponent(myHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), pLineThick), myHDCreator.InsertMatrix, PlateFixData, NutData, WasherData, listCreatedObjectInformation, nutWasherCount, CreatedObjects)
                                            Else
                                                Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureAbove, eHDCageSide.Above, Geometry.GetPointsAdjustedByVector(pts, Geometry.GetMatrixComponent(myHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), pLineThick), myHDCreator.InsertMatrix, PlateFixData, NutData, WasherData, listCreatedObjectInformation, nutWasherCount, CreatedObjects)

                                            End If
                                        End If

                                        ' Below fixtures are shifted along the inverse Z axis by
                                        ' pLineThickDown, which is 0 for cases 0 and 2, so those
                                        ' nuts sit at row level.
                                        If m_iLowPlateFixtureBelow > 0 Then
                                            If triBeamDirection Then
                                                Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureBelow, eHDCageSide.Below, Geometry.GetPointsAdjustedByVectorTriDn(pts, Geometry.GetVectorInverse(Geometry.GetMatrixComponent(myHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False), pLineThickDown), myHDCreator.InsertMatrix, PlateFixData, NutData, WasherData, listCreatedObjectInformation, nutWasherCount, CreatedObjects)
                                            Else
                                                Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureBelow, eHDCageSide.Below, Geometry.GetPointsAdjustedByVector(pts, Geometry.GetVectorInverse(Geometry.GetMatrixComponent(myHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False), pLineThickDown), myHDCreator.InsertMatrix, PlateFixData, NutData, WasherData, listCreatedObjectInformation, nutWasherCount, CreatedObjects)

                                            End If
                                        End If
                                    End If

                                Next
                            End If
                        End If

                        ' With no base plate fixing, the base plate is added to the welded set and
                        ' a single weld is made at the cage origin. The numeric arguments are
                        ' passed through to CreateWeldAt.
                        If m_iProjectOrigin = eHDProjectionType.eNoBasePlateLowerNutFixing Then

                            CreatedObjects.Add(filerObjPL)
                            'add weld parts
                            Create.CreateWeldAt(listCreatedObjectInformation, 9, 6.0, CreatedObjects.ToArray, myHDCreator.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, weldBoltCount)
                        ElseIf weldEachBoltGroup Then

                            ' success is still True here, so this check passes whenever the ElseIf
                            ' does, and one weld is made per bolt group at its weld point.
                            If weldEachBoltGroup = success Then
                                For Each iBoltGroup As BoltGroup In myHDCreator.p_CreatedBolts
                                    Create.CreateWeldAt(listCreatedObjectInformation, 22, 3, iBoltGroup.GetBoltGroupObjects.ToArray, iBoltGroup.WeldPoint, Vector3d.kXAxis, Vector3d.kYAxis, weldBoltCount)
                                Next
                            End If
                        Else
                            ' When tie bars were made, a single weld joins everything created at
                            ' the cage origin.
                            Create.CreateWeldAt(listCreatedObjectInformation, 22, 3, CreatedObjects.ToArray, myHDCreator.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, weldBoltCount)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are only printed, so a failing lookup or helper leaves the joint with the
            ' parts recorded up to that point.
            AcadToolFunctions.PrintMessage("Error/Exception Create Objects - " & ex.Message, True)
        End Try
        ' Always runs after the Try block, replacing the joint's created objects with the
        ' collected list.
        iJointBase.SetCreatedObjects(listCreatedObjectInformation, True)
    End Sub

    Public Function GetTableName() As String Implements IRule.GetTableName
        ' Same table that loadDefaultValues reads, given here with its AstorRules prefix.
        Return "AstorRules.RULE_HDBoltCage_9"
    End Function

    ''' <summary>
    ''' The host assigns this before calling Query or CreateObjects. Both open the joint through it.
    ''' </summary>
    Public Property JointId As Database.ObjectId Implements IRule.JointId
        Get
            Return mJointID
        End Get
        Set(ByVal value As Database.ObjectId)
            mJointID = value
        End Set
    End Property

    ''' <summary>
    ''' Fills the fields in three tiers. First comes the first table row matching the picked column
    ''' and plate, then a row whose Comment is Default in one of three spellings, and finally
    ''' hard-coded values. Any exception during the first two tiers falls through to the hard-coded
    ''' values, overwriting anything partly loaded.
    ''' </summary>
    Private Sub loadDefaultValues()
        Dim valuesLoaded As Boolean = False
        Try
            If AstorRules.Instance.TableExist("RULE_HDBoltCage_9") Then
                Dim dt As DataTable = AstorRules.Instance.ReadTable("RULE_HDBoltCage_9")
                Dim selectedRow As DataRow = Nothing

                Dim comments As String
                ' Replaced by each scanned row's comment. Because the loop exits on a match, the
                ' message then shows the matched row's comment.
                comments = AstCrtlDb.Instance.readGUI_PRP(190072)

                ' Load default values based on ColumnName ( could be more than one, so check for BasePlate 
                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim myRow As System.Data.DataRow = dt.Rows(i)
                    ' Both cells are read as text, so the thickness test below is a string
                    ' comparison.
                    Dim readColName As String = myRow("ColumnName").ToString
                    Dim readBasePlateThi As String = myRow("BaseThick").ToString
                    comments = myRow("Comment").ToString

                    'try to find first and then load values
                    readColName = readColName.Replace("%", "")


                    ' After % signs are removed, an empty name matches any column. For example,
                    ' %310UC% becomes 310UC and matches a column profile 310UC118 by Contains.
                    If readColName = "" Then readColName = m_sColumnName
                    ' A lone % in BaseThick matches any plate. Otherwise the cell must equal the
                    ' Double's ToString exactly, so 20 matches a 20 plate but 20.0 does not.
                    If readBasePlateThi = "%" Then readBasePlateThi = m_dBasePlateThickness.ToString ' plate Thicness Checks...


                    If m_sColumnName.Contains(readColName) AndAlso readBasePlateThi = m_dBasePlateThickness.ToString Then ' plate Thicness Checks...

                        selectedRow = myRow
                        valuesLoaded = True

                        ' The first matching row wins, so more specific rows must come before
                        ' general ones in the table.
                        Exit For
                    End If
                Next

                ' Load values from selected row
                If valuesLoaded Then
                    Dim DataRowToRead As System.Data.DataRow = selectedRow
                    LoadValuesFromRow(DataRowToRead)
                    AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190069) + " - " + comments, True)
                Else
                    ' Try to load values from "Default" row
                    Dim defaultRows() = dt.Select("Comment = 'Default' OR Comment = 'default' OR Comment = 'DEFAULT'")
                    If defaultRows.Length > 0 Then
                        Dim DataRowToRead As System.Data.DataRow = defaultRows(0)
                        LoadValuesFromRow(DataRowToRead)
                        valuesLoaded = True
                        AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190070), True)
                    End If
                End If
            End If

        Catch ex As Exception
            valuesLoaded = False
            AcadToolFunctions.PrintMessage("Error/Exception Load Defaults", True)
        End Try

        ' Reached when the table is absent, no row matched, or loading threw. The values below are
        ' then written over every loaded field.
        If valuesLoaded = False Then
            ' set default values
            m_iInsertPlane = 0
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
            ' Profile strings combine a section table and a section name with a fixed separator,
            ' and the DSTV lookups in CreateObjects rely on that form.
            m_sBoltProfile = "NZS_Round#@§@#RMS20"
            m_dCentersDX = 200
            m_dCentersDY = 300
            m_iCentersNX = 2
            m_iCentersNY = 2
            m_iIgnoreInner = 0
            m_iTieBarType = 0
            m_sTieBarProfile = "NZS_Round#@§@#RMS10"
            m_sTieBarCenters = Strings.LoadSpacingDefaultsTBBasedOnUnits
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
            AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190071), True)
        End If
    End Sub

    ''' <summary>
    ''' Copies every field except the column name and plate thickness from a rules table row. A
    ''' missing column or an unconvertible cell throws, and the caller's Catch then switches to the
    ''' hard-coded defaults.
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
