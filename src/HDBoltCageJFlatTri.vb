' Builds an Advance Steel rule joint: a triangular anchor bolt cage with flat J-shaped bolts below
' a column base plate, plus optional nuts and washers, tie bars, lower connection plates and
' welds. Query asks for a column and a base plate, records the column profile name and plate
' thickness, registers both as joint inputs and then fills every parameter from the rule table or
' built-in defaults. GetRulePages binds dialog controls to the same string keys that Save writes
' and Load reads, so a key renamed in one place must be renamed in all three. CreateObjects reads
' the stored parameters and lookup tables and drives an HDCreator to produce the cage. It then
' adds fittings and welds and hands every recorded object back to the joint.
Imports Autodesk.AdvanceSteel
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.Profiles
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Contours
Imports Autodesk.AdvanceSteel.Arrangement

Public Class HDBoltCageJFlatTri
    Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule

#Region "Init Variables and Default Values"

    ''' <summary>
    ''' Backing store for the JointId property; Query and CreateObjects both open the host joint
    ''' through this id.
    ''' </summary>
    Dim mJointID As ObjectId = Nothing

    ''' <summary>
    ''' Column profile name and base plate thickness are refreshed from the selected objects in
    ''' Query and again in CreateObjects; loadDefaultValues matches rule table rows against these
    ''' two values.
    ''' </summary>
    Public m_sColumnName As String
    Public m_dBasePlateThickness As Double
    Public m_iInsertPlane As Integer
    Public m_iBoltConfig As Integer
    Public m_iBoltShapeType As Integer
    Public m_iBoltArranger As Integer
    Public m_iProjectOrigin As Integer

    ''' <summary>
    ''' In CreateObjects the first projection feeds the projection above the base plate, the second
    ''' becomes the cage leg extension and the third the projection on the flat J.
    ''' </summary>
    Public m_dProjection1 As Double
    Public m_dProjection2 As Double
    Public m_dProjection3 As Double

    Public m_dGrout As Double
    Public m_dEmbedment As Double
    ''' <summary>
    ''' Saved and loaded under the key "ThreadLength1" and passed to the cage as its item note.
    ''' </summary>
    Public m_sThreadNote As String
    Public m_dRotation As Double
    Public m_dXOffset As Double
    Public m_dYOffset As Double

    ''' <summary>
    ''' CreateObjects overwrites this from the selected bolt configuration row, so after any build
    ''' the saved value is that row's profile, not the last loaded or default one.
    ''' </summary>
    Public m_sBoltProfile As String

    Public m_dCentersDX As Double
    Public m_dCentersDY As Double
    Public m_iCentersNX As Integer
    Public m_iCentersNY As Integer
    Public m_iIgnoreInner As Integer

    Public m_iWasherPlates As Integer
    Public m_dWasherThickness As Double
    Public m_dWasherWidth As Double
    Public m_sWasherPlateCenters As String
    Public m_iWasherPlateFixtureAbove As Integer
    Public m_iWasherPlateFixtureBelow As Integer
    Public m_sCasingProfile As String
    Public m_iBarCase As Integer

    ''' <summary>
    ''' Tie bar type 0 creates no bars and types 1 to 3 choose how CreateTieBars is called; the
    ''' centres string is parsed into successive downward spacings.
    ''' </summary>
    Public m_sTieBarProfile As String
    Public m_sTieBarCenters As String
    Public m_iTieBarType As Integer
    Public m_iPlateFixtureAbove As Integer
    Public m_iPlateFixtureBelow As Integer

    ''' <summary>
    ''' The lower plate type is a key into the RULE_HDBoltCage_PlateConfig table; the plate shape
    ''' itself comes from that row's PlateType column.
    ''' </summary>
    Public m_iLowPlateType As Integer
    Public m_iLowPlateFixtureAbove As Integer
    Public m_iLowPlateFixtureBelow As Integer
    Public m_sLowPlateFixCenters As String
#End Region

#Region "Query"
    Public Sub Query(ByVal UI As IUI) Implements IRule.Query


        Dim err As eUIErrorCodes

        ' Only the first object of each selection is used, and a cancel at either prompt aborts
        ' with an exception carrying a localised message.
        Dim pcols() As FilerObject = UI.SelectObjects(163, err)
        If (err = eUIErrorCodes.eCancel Or err = eUIErrorCodes.eRTCancel) Then
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190060))
        End If

        Dim pplates() As FilerObject = UI.SelectObjects(30287, err)
        If (err = eUIErrorCodes.eCancel Or err = eUIErrorCodes.eRTCancel) Then
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190060))
        End If
        ' Order matters: CreateObjects reads element 0 as the column and element 1 as the base
        ' plate, so the column must stay first.
        Dim mySelectedObjs As IEnumerable(Of FilerObject) = New FilerObject() {pcols(0), pplates(0)}

        If mySelectedObjs.Count = 2 Then
            ' get beam name
            Dim myColumnBeam As Modelling.StraightBeam = TryCast(pcols(0), Modelling.StraightBeam)
            ' Captured before loadDefaultValues runs at the end of this method, because the
            ' default lookup matches table rows on this profile name and on the plate thickness
            ' read below.
            m_sColumnName = myColumnBeam.ProfName.ToString()

            ' plate thickness
            Dim myBaseplate As Modelling.PlateBase = TryCast(pplates(0), Modelling.PlateBase)
            m_dBasePlateThickness = myBaseplate.Thickness

            ' set input objects based on users selection
            Dim myJoint As IJoint
            ' The joint is only updated when the stored id opens as an IJoint; each input object
            ' is registered with the same flag value 1.
            myJoint = TryCast(DatabaseManager.Open(JointId), IJoint)
            If Not IsNothing(myJoint) Then
                myJoint.SetInputObjects(mySelectedObjs, Enumerable.Repeat(1, mySelectedObjs.Count).ToArray)
            End If
        Else
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190046))
        End If

        ' initial settings for rule
        loadDefaultValues()
    End Sub
#End Region

#Region "Saved"
    ''' <summary>
    ''' Writes version 1 and then every parameter under a fixed key; Load treats anything older than
    ''' version 1 as legacy data, so raising this number needs a matching check there, and each key
    ''' must match Load and GetRulePages exactly.
    ''' </summary>
    Public Sub Save(ByVal Filer As Autodesk.AdvanceSteel.ConstructionTypes.IFiler) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.Save
        Filer.WriteVersion(1)
        'write all data here' 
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
#End Region

#Region "Loaded"
    ''' <summary>
    ''' Restores every parameter written by Save, first setting the shared Common.JOINTNAME to this
    ''' rule's name.
    ''' </summary>
    Public Sub Load(ByVal Filer As Autodesk.AdvanceSteel.ConstructionTypes.IFiler) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.Load
        Common.JOINTNAME = "HDBoltCageJFlatTri"

        ' Every key below must exist in the saved data under the same name Save wrote. For data
        ' saved before version 1, the values read below are normalised for this triangular cage
        ' by the isOldVersion block.
        Dim isOldVersion As Boolean = Filer.ReadVersion() < 1
        'read all data here' 
        m_sColumnName = Convert.ToString(Filer.ReadItem("ColumnName"))
        m_dBasePlateThickness = Convert.ToDouble(Filer.ReadItem("BaseThick"))
        m_iInsertPlane = Convert.ToInt32(Filer.ReadItem("InsertPlane"))
        m_iBoltConfig = Convert.ToInt32(Filer.ReadItem("BoltConfig"))
        m_iProjectOrigin = Convert.ToInt32(Filer.ReadItem("ProjectionOrigin"))
        m_iBoltShapeType = Convert.ToInt32(Filer.ReadItem("BoltShapeType"))
        ' Whatever shape type was saved, this rule only builds flat J bolts, so any other value is
        ' replaced before CreateObjects hands it to HDCreator.
        If m_iBoltShapeType <> eHDCreateType.J_FlatType Then
            m_iBoltShapeType = eHDCreateType.J_FlatType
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

        ' DirectCast keeps a stored Nothing as Nothing for the string fields, whereas
        ' Convert.ToString would give an empty string; a stored value that is not a string makes
        ' DirectCast throw InvalidCastException.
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

        ' Normalised only for data saved before version 1: no casing and no washer plates, a
        ' 2 x 2 centre count, tie bar type 4 mapped to 3, and bolt arranger -1 mapped to 0.
        If isOldVersion Then
            m_iBarCase = 0
            m_iWasherPlates = 0
            m_iCentersNX = 2
            m_iCentersNY = 2
            If m_iTieBarType = 4 Then
                m_iTieBarType = 3
            End If
            If m_iBoltArranger = eCageBoltArranger.None Then
                m_iBoltArranger = eCageBoltArranger.Left
            End If
        End If
    End Sub
#End Region

#Region "Build GUI"
    ''' <summary>
    ''' Builds five dialog pages; BuildRulePage returns a page handle used by every control added
    ''' after it, and each control's key string binds it to the parameter saved under that key.
    ''' </summary>
    Public Sub GetRulePages(ByVal Builder As Autodesk.AdvanceSteel.ConstructionTypes.IRuleUIBuilder) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.GetRulePages

        ' Set ribbon prompt title
        Builder.SheetPromptId = 190259

        Builder.FirstPageBitmapIdx = 190035
        Builder.SheetDimension = IRuleUIBuilder.eSheetDimension.eSmall

        Dim pgConfiguration As Integer = Builder.BuildRulePage(190620, -1, 190023)
        'select bolt configuration
        Builder.AddSelectorCustom(pgConfiguration, AstCrtlDb.Instance.readUPS_PRP(190630), "BoltConfig", "RULE_HDBoltCage_BoltConfig")
        'rows
        Builder.AddTextBox(pgConfiguration, AstCrtlDb.Instance.readUPS_PRP(190631), "CentersDX", GetType(Double), 0)

        'columns
        Builder.AddTextBox(pgConfiguration, AstCrtlDb.Instance.readUPS_PRP(190632), "CentersDY", GetType(Double), 0)

        'rotation about origin
        Builder.AddTextBox(pgConfiguration, AstCrtlDb.Instance.readUPS_PRP(190633), "Rotation", GetType(Double), 1)

        'internal x offset
        Builder.AddTextBox(pgConfiguration, AstCrtlDb.Instance.readUPS_PRP(190634), "XOffset", GetType(Double), 0)

        'internal y offset
        Builder.AddTextBox(pgConfiguration, AstCrtlDb.Instance.readUPS_PRP(190635), "YOffset", GetType(Double), 0)

        'height of bolt sticking out
        Builder.AddTextBox(pgConfiguration, AstCrtlDb.Instance.readUPS_PRP(190636), "Projection2", GetType(Double), 0)

        'cage edge to bolt face (skew)
        Builder.AddTextBox(pgConfiguration, AstCrtlDb.Instance.readUPS_PRP(190637), "Projection3", GetType(Double), 0)

        ' This page groups the vertical settings: projection origin, bolt length, grout,
        ' embedment, thread note and bolt arranger.
        Dim pgParameter As Integer = Builder.BuildRulePage(190621, -1, 190012)

        'select projection Origin
        Builder.AddSelectorCustom(pgParameter, AstCrtlDb.Instance.readUPS_PRP(190640), "ProjectionOrigin", "RULE_HDBoltCage_ProjectionOrigin")
        'bolt length
        Builder.AddTextBox(pgParameter, AstCrtlDb.Instance.readUPS_PRP(190641), "Projection1", GetType(Double), 0)

        'grout thickness
        Builder.AddTextBox(pgParameter, AstCrtlDb.Instance.readUPS_PRP(190642), "GroutThickness", GetType(Double), 0)

        'embedment
        Builder.AddTextBox(pgParameter, AstCrtlDb.Instance.readUPS_PRP(190643), "Embedment", GetType(Double), 0)

        'BoltLength note
        Builder.AddTextBox(pgParameter, AstCrtlDb.Instance.readUPS_PRP(190644), "ThreadLength1", GetType(String))

        'BoltArranger
        Builder.AddSelectorCustom(pgParameter, AstCrtlDb.Instance.readUPS_PRP(190645), "BoltArranger", "RULE_HDBoltCage_Arranger")

        ' Fixtures above and below the base plate share the RULE_HDBoltCage_PlateFixture table,
        ' which CreateObjects also reads when sizing nuts and washers.
        Dim pgPlateFix As Integer = Builder.BuildRulePage(190622, -1, 190013)

        'Base plate fixtures
        Builder.AddSelectorCustom(pgPlateFix, AstCrtlDb.Instance.readUPS_PRP(190646), "PlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(pgPlateFix, AstCrtlDb.Instance.readUPS_PRP(190647), "PlateFixBelow", "RULE_HDBoltCage_PlateFixture")


        Dim pgTieBars As Integer = Builder.BuildRulePage(190623, -1, 190014)

        ' The tie bar profile selector is narrowed through
        ' Common.GetJointsGUIAllowedShapeRestriction, using the HDBoltCage rule name and this
        ' one-entry list.
        Dim allowedList As New System.Collections.Generic.List(Of String)
        allowedList.Add("D")

        ' The selector lists values from RULE_HDBoltCage_TieBarTypes; CreateObjects acts on 1, 2
        ' and 3 and creates nothing for 0.
        Builder.AddSelectorCustom(pgTieBars, AstCrtlDb.Instance.readUPS_PRP(190648), "TieBarType", "RULE_HDBoltCage_TieBarTypes")
        ' profile
        Builder.AddSelector(pgTieBars, IRuleUIBuilder.eSelectorType.selectorProfile, AstCrtlDb.Instance.readUPS_PRP(190649), "TieBarProfile", Common.GetJointsGUIAllowedShapeRestriction("HDBoltCage", "TieBarProfile", allowedList))

        'centers
        Builder.AddTextBox(pgTieBars, AstCrtlDb.Instance.readUPS_PRP(190650), "TieBarCenters", GetType(String))

        ' The lower plate selector lists RULE_HDBoltCage_PlateConfig keys, which CreateObjects
        ' resolves to a plate shape, margins and thickness.
        Dim pgLowPlateFix As Integer = Builder.BuildRulePage(190624, -1, 190015)
        'Bottom plate config
        Builder.AddSelectorCustom(pgLowPlateFix, AstCrtlDb.Instance.readUPS_PRP(190651), "LowPlateType", "RULE_HDBoltCage_PlateConfig")
        'bottom plate fixtures above
        Builder.AddSelectorCustom(pgLowPlateFix, AstCrtlDb.Instance.readUPS_PRP(190652), "LowPlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        'bottom plate fixtures below
        Builder.AddSelectorCustom(pgLowPlateFix, AstCrtlDb.Instance.readUPS_PRP(190653), "LowPlateFixBelow", "RULE_HDBoltCage_PlateFixture")
        'centers
        Builder.AddTextBox(pgLowPlateFix, AstCrtlDb.Instance.readUPS_PRP(190654), "LowPlateCenters", GetType(String))
    End Sub

#End Region

#Region "Build Element"
    Public Sub CreateObjects() Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.CreateObjects
        ' Compared against AddBoltConnWeld at the weld step; because it is True, the
        ' per-bolt-group welds are made whenever that branch is reached.
        Dim DoHandleCage As Boolean = True
        Dim myJoint As IJoint
        myJoint = TryCast(DatabaseManager.Open(JointId), IJoint)
        Dim mySelectedObjs As IEnumerable(Of FilerObject) = myJoint.InputObjects

        ' Running counters handed to the Create and FinaliseObjects helpers as they number created
        ' nuts, plates and welds.
        Dim NumOfStackedObjects As Integer = 0

        '  created structures counting / declaration
        Dim NumOfCreatedWelds As Integer = 0
        Dim NumOfCreatedStructures As Integer = 0

        ' initiate output created objects
        Dim myCreatedObjects As List(Of CreatedObjectInformation) = New List(Of CreatedObjectInformation)

        ' Any exception inside is only printed, including First finding no matching table row or a
        ' failed cast of an input; the joint still receives whatever objects were recorded before
        ' the failure.
        Try
            If mySelectedObjs.Count = 2 Then

                Dim myColumnBeam As FilerObject = mySelectedObjs.ElementAt(0)
                Dim myBasePlate As FilerObject = mySelectedObjs.ElementAt(1)

                If myColumnBeam IsNot Nothing AndAlso myBasePlate IsNot Nothing Then

                    ' create bolt cage
                    Dim CageConfigRow = (From myRow In Common.GetDatabaseData("RULE_HDBoltCage_BoltConfig").AsEnumerable()
                                   Where myRow.Field(Of Integer)("Key") = m_iBoltConfig
                                   Select myRow).First

                    ' Nut, washer and fixture tables are read once and passed to every nut and
                    ' washer creation call below.
                    Dim NutData As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Nut")
                    Dim WasherData As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Washer")

                    Dim PlateFixData As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_PlateFixture")

                    ' The lower plate row is looked up even when no lower plate is wanted, so an
                    ' unknown key aborts the whole build the same way.
                    Dim tempBasePlateRow = (From myRow In Common.GetDatabaseData("RULE_HDBoltCage_PlateConfig").AsEnumerable()
                                                   Where myRow.Field(Of Integer)("Key") = m_iLowPlateType
                                                   Select myRow).First

                    Dim nutWasherHeight As Double = 0.0
                    ' With no base plate and lower nut fixing the nut and washer stack is not
                    ' counted; otherwise its height comes from the above-plate fixture choice and
                    ' the nut and washer tables.
                    nutWasherHeight = If(m_iProjectOrigin <> eHDProjectionType.eNoBasePlateLowerNutFixing, Common.GetNutsWasherHeight(m_iPlateFixtureAbove, PlateFixData, NutData, WasherData), 0.0)

                    ' Both centre strings are parsed up front; an empty spacing list means the
                    ' matching loop below creates no levels.
                    Dim tiebarCentersVector As List(Of Double) = Strings.GetSpacings(m_sTieBarCenters)
                    Dim lowplateCentersVector As List(Of Double) = Strings.GetSpacings(m_sLowPlateFixCenters)

                    ' The configuration row decides the bolt profile and material, overriding any
                    ' profile loaded or defaulted earlier.
                    m_sBoltProfile = CageConfigRow.Item("BoltProfile").ToString
                    Dim sBoltMaterial As String = CageConfigRow.Item("BoltMaterial").ToString
                    ' The DSTV H1 value of the bolt profile serves as the bolt diameter for holes
                    ' and tie bar offsets.
                    Dim boltDiameter As Double = ProfilesManager.GetProfileType(New ProfileName(m_sBoltProfile)).GetDSTVValues.H1

                    ' Specialise the input objects used in the joint 
                    Dim columnBeam As Modelling.StraightBeam = TryCast(myColumnBeam, Modelling.StraightBeam)
                    ' TryCast yields Nothing when the inputs are not a straight beam and a plate;
                    ' the property reads that follow then throw into the Catch.
                    Dim basePlateBeam As Modelling.Plate = TryCast(myBasePlate, Modelling.Plate)

                    Dim hitPointCount As Integer = 0

                    'set parameters
                    m_sColumnName = columnBeam.ProfName.ToString
                    m_dBasePlateThickness = basePlateBeam.Thickness

                    'create default holedata
                    Dim holedata As Common.HoleData
                    ' Hole diameter is bolt diameter plus the row's clearance, for example 20 + 2
                    ' = 22; the 1 x 1 arranger and round type are shared by every lower plate, and
                    ' only DrillPoints is changed per plate.
                    holedata.Diameter = boltDiameter + Convert.ToDouble(CageConfigRow.Item("HoleClear"))
                    holedata.HoleArranger = New RectangularArranger(New Matrix2d, 0, 0, 1, 1)
                    holedata.HoleType = Hole.eHoleType.kRound

                    ' insert height positions for the different planes
                    Dim myIntersectionRay As IntersectionRay = New IntersectionRay(basePlateBeam, 0, 500, 500)

                    If myIntersectionRay.IntersectWith(columnBeam.GetPointAtStart(), Geometry.GetVectorBetweenPoints(columnBeam.GetPointAtStart(), columnBeam.GetPointAtEnd()), hitPointCount) Then
                        ' The hit point with the lowest Z becomes the cage insertion origin.
                        Dim insertorigin As Point3d = myIntersectionRay.GetLowestZPoint

                        ' The creator receives shape type, projection origin and insertion point
                        ' first; every setter below tunes it before Create is called.
                        Dim myBoltCageAdv As HDCreator = New HDCreator(m_iBoltShapeType, m_iProjectOrigin, insertorigin)

                        Dim snapEnd As Modelling.Beam.eEnd = 3
                        ' The column end nearest the insertion origin chooses which physical
                        ' coordinate system orients the cage; if neither end is reported,
                        ' matrixVectors stays Nothing.
                        Geometry.GetCloesetEndPoint(columnBeam, insertorigin, snapEnd)

                        Dim matrixVectors As Matrix3d = Nothing
                        Select Case snapEnd
                            Case Modelling.Beam.eEnd.kStart
                                matrixVectors = columnBeam.PhysCSStart
                            Case Modelling.Beam.eEnd.kEnd
                                matrixVectors = columnBeam.PhysCSEnd
                        End Select

                        myBoltCageAdv.SetInsertVectors(matrixVectors)

                        'base plate thickness
                        myBoltCageAdv.BasePlateThickness = basePlateBeam.Thickness

                        'rotation
                        myBoltCageAdv.Rotation_Rad = Geometry.DegreesToRadians(m_dRotation)

                        'xy-offset
                        myBoltCageAdv.SetOffset(m_dXOffset, m_dYOffset)

                        'projection 2
                        myBoltCageAdv.LegExtension = m_dProjection2

                        ' radius
                        Dim iRadiusType As Integer = Convert.ToInt32(CageConfigRow.Item("RadiusType"))
                        ' The radius is either taken straight from the row or computed from the
                        ' row's formula text and the bolt profile; any other RadiusType leaves the
                        ' creator's radius untouched.
                        Select Case iRadiusType
                            Case HDCreator.eRadiusType.Constant
                                myBoltCageAdv.Radius = Convert.ToDouble(CageConfigRow.Item("Radius"))
                            Case HDCreator.eRadiusType.FromFormula
                                myBoltCageAdv.Radius = Strings.GetDiameterFromFormula(CageConfigRow.Item("Radius").ToString(), m_sBoltProfile)
                        End Select

                        ' cage spacing properties
                        myBoltCageAdv.SetSpacing(m_dCentersDX, m_dCentersDY, m_iCentersNX, m_iCentersNY)
                        'set item note
                        myBoltCageAdv.SetItemNote = m_sThreadNote

                        ' set projections
                        myBoltCageAdv.ProjectionFromUBP = Common.GetProjectionFromUBP(m_iProjectOrigin, m_dProjection1, basePlateBeam.Thickness + If(m_iProjectOrigin = eHDProjectionType.Proj_TON, nutWasherHeight, 0.0), m_dGrout)
                        myBoltCageAdv.ProjectionOnFlatJ = m_dProjection3
                        ' Embedment is measured from the plate underside, so grout is added: the
                        ' defaults of 300 and 30 give 330.
                        myBoltCageAdv.EmbedmentFromUBP = m_dEmbedment + m_dGrout

                        'set bolt and cage properties
                        myBoltCageAdv.BarProfile = m_sBoltProfile
                        myBoltCageAdv.Material = sBoltMaterial
                        ' Any nonzero stored value becomes True; 0 gives False.
                        myBoltCageAdv.IgnoreInnerBolts = Convert.ToBoolean(Convert.ToInt16(m_iIgnoreInner))

                        'set type of cage tricage
                        myBoltCageAdv.SetCageShape = Enums.eCageShape.CageTriangular
                        myBoltCageAdv.CageBoltArranger = m_iBoltArranger

                        'variables used to create objects
                        Dim createdstructuralObjects As List(Of FilerObject) = New List(Of FilerObject)
                        Dim createdCageParts As List(Of Modelling.PolyBeam) = New List(Of Modelling.PolyBeam)
                        ' Stays True unless a tie bar case runs, which switches the weld step from
                        ' per-bolt-group welds to one weld across all created objects.
                        Dim AddBoltConnWeld As Boolean = True

                        ' When Create fails, bolts, fixtures, tie bars and plates are skipped, yet
                        ' the weld step below still runs on the lists as they stand.
                        If myBoltCageAdv.Create(createdCageParts) Then
                            'create bolt cage and output created polybeams for completing object information
                            Dim NumOfCageBolts As Integer = 0
                            For Each CageBolt In createdCageParts
                                createdstructuralObjects.Add(CageBolt)
                                ' Each polybeam is finalised as an anchor bolt with a running
                                ' index starting at 0 and recorded in myCreatedObjects.
                                Call FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(CageBolt, myCreatedObjects, "Anchor_Bolt", NumOfCageBolts)
                                NumOfCageBolts += 1
                            Next

                            'create bolt washers / nuts per bolt
                            For Each Bolt As BoltGroup In myBoltCageAdv.p_CreatedBolts

                                If m_iPlateFixtureAbove > 0 Then
                                    Dim createdstructuralNuts As List(Of FilerObject) = New List(Of FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureAbove, eHDCageSide.Above, Bolt.GetUpperPoints(), myBoltCageAdv.InsertMatrix, PlateFixData, NutData, WasherData, myCreatedObjects, NumOfStackedObjects, createdstructuralNuts)
                                    If createdstructuralNuts.Count > 0 Then
                                        createdstructuralObjects.AddRange(createdstructuralNuts)
                                        Bolt.AddParts = createdstructuralNuts
                                    End If
                                End If

                                If m_iPlateFixtureBelow > 0 Then
                                    Dim createdstructuralNuts As List(Of FilerObject) = New List(Of FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureBelow, eHDCageSide.Below, Bolt.GetLowerPoints(), myBoltCageAdv.InsertMatrix, PlateFixData, NutData, WasherData, myCreatedObjects, NumOfStackedObjects, createdstructuralNuts)
                                    If createdstructuralNuts.Count > 0 Then
                                        createdstructuralObjects.AddRange(createdstructuralNuts)
                                        Bolt.AddParts = createdstructuralNuts
                                    End If
                                End If
                            Next

                            ' offset for plate fixtures
                            Dim ZcageDirection As Double = 0
                            Dim NumOfTieBars As Integer = 0
                            ' The tie bar profile's DSTV H1 value is taken as its width for the
                            ' offsets below.
                            Dim TieBarWidth As Double = ProfilesManager.GetProfileType(New ProfileName(m_sTieBarProfile)).GetDSTVValues.H1

                            'create tieBars
                            If m_iTieBarType > 0 Then
                                ' Spacings accumulate downward from the cage origin, so spacings
                                ' of 100 and 200 place tie bars at offsets -100 and -300.
                                For Each tieBarSpacing As Double In tiebarCentersVector
                                    ZcageDirection -= tieBarSpacing
                                    Dim insertpoint As Point3d = Nothing
                                    ' GetPointsAtOffset returns the bolt points at that depth and
                                    ' sets insertpoint; an empty result skips that level.
                                    Dim tiebarLocations As List(Of Point3d) = myBoltCageAdv.GetPointsAtOffset(ZcageDirection, insertpoint)

                                    'check if square buts flats
                                    Dim isSquare As Boolean = If(m_iCentersNX = 1 Or m_iCentersNY = 1, False, True)

                                    If tiebarLocations.Count > 0 Then
                                        ' Points are put into perimeter order before bars are laid
                                        ' between them.
                                        Dim tiebarLocationsordered As List(Of Point3d) = Geometry.GetPointsSortedForPerimeter(tiebarLocations)

                                        ' All three types offset the bar by plus and minus half
                                        ' the bolt diameter plus half the bar width, e.g. bolt 20
                                        ' and bar 10 give 15 and -15; they differ only in the next
                                        ' flag and value (True with half the bolt diameter, True
                                        ' with 0, False with 0).
                                        Select Case m_iTieBarType
                                            Case 0

                                            Case 1
                                                Dim myTiebars As List(Of FilerObject)
                                                myTiebars = Common.CreateTieBars(m_sTieBarProfile, tiebarLocationsordered, (boltDiameter / 2 + TieBarWidth / 2), -(boltDiameter / 2 + TieBarWidth / 2), isSquare, True, (boltDiameter / 2), myCreatedObjects, NumOfTieBars, False, Nothing)
                                                createdstructuralObjects.AddRange(myTiebars)
                                                AddBoltConnWeld = False
                                            Case 2
                                                Dim myTiebars As List(Of FilerObject)
                                                myTiebars = Common.CreateTieBars(m_sTieBarProfile, tiebarLocationsordered, (boltDiameter / 2 + TieBarWidth / 2), -(boltDiameter / 2 + TieBarWidth / 2), isSquare, True, 0.0, myCreatedObjects, NumOfTieBars, False, Nothing)
                                                createdstructuralObjects.AddRange(myTiebars)
                                                AddBoltConnWeld = False
                                            Case 3
                                                Dim myTiebars As List(Of FilerObject)
                                                myTiebars = Common.CreateTieBars(m_sTieBarProfile, tiebarLocationsordered, (boltDiameter / 2 + TieBarWidth / 2), -(boltDiameter / 2 + TieBarWidth / 2), isSquare, False, 0.0, myCreatedObjects, NumOfTieBars, False, Nothing)
                                                createdstructuralObjects.AddRange(myTiebars)
                                                AddBoltConnWeld = False
                                        End Select
                                    End If
                                Next
                            End If

                            'create plate fixtures
                            ZcageDirection = 0
                            Dim LowerPlateType As Integer = Convert.ToInt32(tempBasePlateRow.Item("PlateType"))
                            ' PlateType from the configuration row, not m_iLowPlateType, picks the
                            ' shape; LowerPlateNone skips every lower plate and its fixtures.
                            If LowerPlateType <> LowPlateType.LowerPlateNone Then
                                ' Plate margins may be token expressions evaluated against the
                                ' bolt profile, so they can scale with bolt size.
                                Dim lowplateSizeX As Double = Strings.EvaluateTokenValues(tempBasePlateRow.Item("SizeX").ToString, m_sBoltProfile)
                                Dim lowplateSizeY As Double = Strings.EvaluateTokenValues(tempBasePlateRow.Item("SizeY").ToString, m_sBoltProfile)
                                'retrieve boltcage Lengths from custom rule output
                                Dim cageSizeX As Double = myBoltCageAdv.GetCageSize(Enums.eCageDirection.CageDirection_X)
                                Dim cageSizeY As Double = myBoltCageAdv.GetCageSize(Enums.eCageDirection.CageDirection_Y)

                                For Each lowPlatespacing As Double In lowplateCentersVector
                                    ZcageDirection -= lowPlatespacing
                                    Dim insertpoint As Point3d = Nothing
                                    Dim locations As List(Of Point3d) = myBoltCageAdv.GetPointsAtOffset(ZcageDirection, insertpoint)
                                    Dim abovePlateOffset As Double = 0.0
                                    Dim belowPlateOffset As Double = 0.0
                                    Dim isTriangularPlate As Boolean = False
                                    If locations.Count > 0 Then
                                        ' Sorted points drill the rectangular plates; the
                                        ' triangular case indexes the unsorted list instead.
                                        Dim locationssorted As List(Of Point3d) = Geometry.GetPointsSortedForPerimeter(locations)
                                        Select Case LowerPlateType
                                            Case 0
                                                'create rectangular plate
                                                holedata.DrillPoints = locationssorted
                                                ' Plate size is cage extent plus margin, e.g. cage
                                                ' 200 and margin 100 give 300, laid in the cage X
                                                ' and Y axes with holes at every sorted point; its
                                                ' thickness becomes the upward offset for fixtures
                                                ' above.
                                                Create.CreateRefPlateAtPoint(myCreatedObjects, cageSizeX + lowplateSizeX, cageSizeY + lowplateSizeY, Convert.ToDouble(tempBasePlateRow.Item("Thickness")), insertpoint, Geometry.GetMatrixComponent(myBoltCageAdv.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector), Geometry.GetMatrixComponent(myBoltCageAdv.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector), 0.0, 0.0, holedata, createdstructuralObjects, NumOfCreatedStructures, Enums.eCageShape.CageRectangular)
                                                abovePlateOffset = Convert.ToDouble(tempBasePlateRow.Item("Thickness"))

                                            Case 1
                                                ' Three edge plates are made between points 0-1, 1-2
                                                ' and 2-0, so at least three locations are needed;
                                                ' an index past the list end throws into the outer
                                                ' Catch.
                                                isTriangularPlate = True
                                                'create triangular plate
                                                Dim maindirection As Vector3d = Geometry.GetMatrixComponent(myBoltCageAdv.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector)

                                                ' Both offsets equal the plate thickness, so
                                                ' fixtures above and below each shift by one
                                                ' thickness.
                                                abovePlateOffset = Convert.ToDouble(tempBasePlateRow.Item("Thickness"))
                                                belowPlateOffset = Convert.ToDouble(tempBasePlateRow.Item("Thickness"))
                                                'create triangular plates, by create three plates
                                                'create 1st edge plates
                                                holedata.DrillPoints = New List(Of Point3d)({locations(0), locations(1)})
                                                Create.CreateRefPlateBetweenPoints(myCreatedObjects, Convert.ToDouble(tempBasePlateRow.Item("Thickness")), maindirection, lowplateSizeX, lowplateSizeY, 0, holedata, createdstructuralObjects, NumOfCreatedStructures)
                                                'create 2nd edge plates
                                                holedata.DrillPoints = New List(Of Point3d)({Geometry.GetPointInDirection(locations(1), maindirection, abovePlateOffset), Geometry.GetPointInDirection(locations(2), maindirection, abovePlateOffset)})
                                                Create.CreateRefPlateBetweenPoints(myCreatedObjects, Convert.ToDouble(tempBasePlateRow.Item("Thickness")), maindirection, lowplateSizeX, lowplateSizeY, 0, holedata, createdstructuralObjects, NumOfCreatedStructures)
                                                'create 3rd edge plates
                                                holedata.DrillPoints = New List(Of Point3d)({Geometry.GetPointInDirection(locations(2), maindirection, -belowPlateOffset), Geometry.GetPointInDirection(locations(0), maindirection, -belowPlateOffset)})
                                                Create.CreateRefPlateBetweenPoints(myCreatedObjects, Convert.ToDouble(tempBasePlateRow.Item("Thickness")), maindirection, lowplateSizeX, lowplateSizeY, 0, holedata, createdstructuralObjects, NumOfCreatedStructures)

                                            Case 2
                                                'create side length plate
                                                holedata.DrillPoints = locationssorted
                                                ' Same as the rectangular case, with twice each
                                                ' margin passed as the two further size arguments.
                                                Create.CreateRefPlateAtPoint(myCreatedObjects, cageSizeX + lowplateSizeX, cageSizeY + lowplateSizeY, Convert.ToDouble(tempBasePlateRow.Item("Thickness")), insertpoint, Geometry.GetMatrixComponent(myBoltCageAdv.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector), Geometry.GetMatrixComponent(myBoltCageAdv.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector), lowplateSizeX * 2, lowplateSizeY * 2, holedata, createdstructuralObjects, NumOfCreatedStructures, Enums.eCageShape.CageRectangular)
                                                abovePlateOffset = Convert.ToDouble(tempBasePlateRow.Item("Thickness"))

                                            ' Type 3 makes no plate, but the fixture steps below
                                            ' still run with both offsets at 0, placing fittings
                                            ' at the location points.
                                            Case 3

                                        End Select


                                        'create plate fixtures for above and below connection plate
                                        If m_iLowPlateFixtureAbove > 0 Then
                                            If isTriangularPlate Then
                                                Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureAbove, eHDCageSide.Above, Geometry.GetPointsAdjustedByVectorTriUp(locations, Geometry.GetMatrixComponent(myBoltCageAdv.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), abovePlateOffset), myBoltCageAdv.InsertMatrix, PlateFixData, NutData, WasherData, myCreatedObjects, NumOfStackedObjects, createdstructuralObjects)
                                            Else
                                                Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureAbove, eHDCageSide.Above, Geometry.GetPointsAdjustedByVector(locations, Geometry.GetMatrixComponent(myBoltCageAdv.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), abovePlateOffset), myBoltCageAdv.InsertMatrix, PlateFixData, NutData, WasherData, myCreatedObjects, NumOfStackedObjects, createdstructuralObjects)
                                            End If
                                        End If

                                        ' Lower fixtures are offset by belowPlateOffset, which is
                                        ' nonzero only for triangular plates. For rectangular
                                        ' plates they sit at the location points.
                                        If m_iLowPlateFixtureBelow > 0 Then
                                            If isTriangularPlate Then
                                                Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureBelow, eHDCageSide.Below, Geometry.GetPointsAdjustedByVectorTriDn(locations, Geometry.GetVectorInverse(Geometry.GetMatrixComponent(myBoltCageAdv.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False), belowPlateOffset), myBoltCageAdv.InsertMatrix, PlateFixData, NutData, WasherData, myCreatedObjects, NumOfStackedObjects, createdstructuralObjects)
                                            Else
                                                Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureBelow, eHDCageSide.Below, Geometry.GetPointsAdjustedByVector(locations, Geometry.GetVectorInverse(Geometry.GetMatrixComponent(myBoltCageAdv.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False), belowPlateOffset), myBoltCageAdv.InsertMatrix, PlateFixData, NutData, WasherData, myCreatedObjects, NumOfStackedObjects, createdstructuralObjects)
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                        End If

                        'create fillet welds
                        If m_iProjectOrigin = eHDProjectionType.eNoBasePlateLowerNutFixing Then
                            'create welds at baseplate
                            createdstructuralObjects.Add(basePlateBeam)
                            'create weld at insertorigin of cage
                            Create.CreateWeldAt(myCreatedObjects, 9, 6, createdstructuralObjects.ToArray, myBoltCageAdv.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, NumOfCreatedWelds)
                        ElseIf AddBoltConnWeld Then
                            If AddBoltConnWeld = DoHandleCage Then
                                'create welds at bolt cage with partial bolt group of cage
                                For Each BoltGp As BoltGroup In myBoltCageAdv.p_CreatedBolts
                                    ' Each bolt group is welded at its own weld point to its own
                                    ' objects, using the same weld arguments as the final
                                    ' cage-origin weld.
                                    Create.CreateWeldAt(myCreatedObjects, 22, 3, BoltGp.GetBoltGroupObjects.ToArray, BoltGp.WeldPoint, Vector3d.kXAxis, Vector3d.kYAxis, NumOfCreatedWelds)
                                Next
                            End If
                        Else
                            'create weld at insertorigin of cage
                            Create.CreateWeldAt(myCreatedObjects, 22, 3, createdstructuralObjects.ToArray, myBoltCageAdv.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, NumOfCreatedWelds)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Only the exception text is reported; objects already recorded are kept and still
            ' handed to the joint below.
            AcadToolFunctions.PrintMessage("Error/Exception Create Objects - " & ex.Message, True)
        End Try

        'set created objects to host joint -- used to erase objects when rule joint is erased
        myJoint.SetCreatedObjects(myCreatedObjects, True)
    End Sub
#End Region

#Region "DoNotTouch"
    ''' <summary>
    ''' Rule table for this joint; loadDefaultValues reads the same table by its short name.
    ''' </summary>
    Public Function GetTableName() As String Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.GetTableName
        Return "AstorRules.RULE_HDBoltCage_10"
    End Function

    Public Property JointId() As Autodesk.AdvanceSteel.CADLink.Database.ObjectId Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.JointId
        Get
            Return mJointID
        End Get
        Set(ByVal Value As Autodesk.AdvanceSteel.CADLink.Database.ObjectId)
            mJointID = Value
        End Set
    End Property

#End Region

#Region "Extra Functions"
    ''' <summary>
    ''' Picks starting values in three tiers: the first RULE_HDBoltCage_10 row matching the selected
    ''' column and plate thickness, else a row commented Default, else hard-coded values; any
    ''' exception drops straight to the hard-coded values.
    ''' </summary>
    Private Sub loadDefaultValues()
        Dim dataLoaded As Boolean = False
        Try
            ' Without the table, the hard-coded defaults are used.
            If AstorRules.Instance.TableExist("RULE_HDBoltCage_10") Then
                Dim HDBoltCageData As DataTable
                HDBoltCageData = AstorRules.Instance.ReadTable("RULE_HDBoltCage_10")

                Dim rowFound As DataRow = Nothing
                ' Overwritten by each row scanned, so after a match it holds that row's comment
                ' for the message below.
                Dim boltcommentString As String = AstCrtlDb.Instance.readGUI_PRP(190072)
                For i As Integer = 0 To HDBoltCageData.Rows.Count - 1
                    Dim myRow As DataRow = HDBoltCageData.Rows(i)

                    Dim ColSectName As String = myRow("ColumnName").ToString()
                    Dim baseThick As String = myRow("BaseThick").ToString()
                    boltcommentString = myRow("Comment").ToString()
                    'replace the user symbol if present
                    ColSectName = ColSectName.Replace("%", "")

                    ' A name that is empty or only % symbols becomes the selected name, so
                    ' Contains is true and the row matches any column.
                    If ColSectName = "" Then ' if nothing found, set it tempVar for default check
                        ColSectName = m_sColumnName
                    End If

                    ' A % thickness matches any plate; otherwise thicknesses compare as text in
                    ' the current culture, so a selected 20 ("20") does not match a row holding
                    ' "20.0".
                    If baseThick = "%" Then
                        baseThick = m_dBasePlateThickness.ToString
                    End If
                    ' Contains lets a partial name match any profile that includes it; the first
                    ' matching row wins, so row order sets priority.
                    If (m_sColumnName.Contains(ColSectName) AndAlso baseThick = m_dBasePlateThickness.ToString) Then
                        rowFound = myRow
                        dataLoaded = True
                        Exit For
                    End If
                Next

                If dataLoaded Then
                    LoadValuesFromRow(rowFound)
                    Call AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190069) & " - " & boltcommentString, True)
                Else 'found rule but not corresponding data
                    ' Only these three spellings of Default match, and the first such row is used.
                    Dim foundRows() As DataRow = HDBoltCageData.Select("Comment = 'Default' OR Comment = 'default' OR Comment = 'DEFAULT'")
                    If foundRows.Length > 0 Then
                        Dim foundRow As DataRow = foundRows(0)
                        LoadValuesFromRow(foundRow)
                        dataLoaded = True
                        Call AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190070), True)
                    End If
                End If
            End If
        Catch ex As Exception
            'issue trying to load defaults
            dataLoaded = False
            Call AcadToolFunctions.PrintMessage("Error/Exception Load Defaults", True)
        End Try

        ' Reached with no table, no matching or default row, or any exception; it also replaces
        ' every field LoadValuesFromRow may have partly set before failing.
        If Not dataLoaded Then
            'general defaults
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
            ' Spacing strings come from helpers that choose defaults by the current units.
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

            Call AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190071), True)

        End If

    End Sub

    ''' <summary>
    ''' Copies every parameter except column name and base plate thickness, which stay as taken from
    ''' the selection; unlike Load it does not force the bolt shape type, and a Convert call on an
    ''' empty cell throws into loadDefaultValues' Catch.
    ''' </summary>
    Private Sub LoadValuesFromRow(ByVal MyDataRow As DataRow)

        m_iInsertPlane = Convert.ToInt32(MyDataRow.Item("InsertPlane"))
        m_iBoltConfig = Convert.ToInt32(MyDataRow.Item("BoltConfig"))
        m_iBoltShapeType = Convert.ToInt32(MyDataRow.Item("BoltShapeType"))
        m_iBoltArranger = Convert.ToInt32(MyDataRow.Item("BoltArranger"))
        m_iProjectOrigin = Convert.ToInt32(MyDataRow.Item("ProjectionOrigin"))

        m_dProjection1 = Convert.ToDouble(MyDataRow.Item("Projection1"))
        m_dProjection2 = Convert.ToDouble(MyDataRow.Item("Projection2"))
        m_dProjection3 = Convert.ToDouble(MyDataRow.Item("Projection3"))
        m_dGrout = Convert.ToDouble(MyDataRow.Item("GroutThickness"))
        m_dEmbedment = Convert.ToDouble(MyDataRow.Item("Embedment"))
        m_sThreadNote = MyDataRow.Item("ThreadLength1").ToString()
        m_sBoltProfile = MyDataRow.Item("BoltProfile").ToString()

        m_dCentersDX = Convert.ToDouble(MyDataRow.Item("CentersDX"))
        m_dCentersDY = Convert.ToDouble(MyDataRow.Item("CentersDY"))
        m_iCentersNX = Convert.ToInt32(MyDataRow.Item("CentersNX"))
        m_iCentersNY = Convert.ToInt32(MyDataRow.Item("CentersNY"))

        m_iIgnoreInner = Convert.ToInt32(MyDataRow.Item("IgnoreInner"))

        m_iTieBarType = Convert.ToInt32(MyDataRow.Item("TieBarType"))
        m_sTieBarProfile = MyDataRow.Item("TieBarProfile").ToString()
        m_sTieBarCenters = MyDataRow.Item("TieBarCenters").ToString()

        m_iWasherPlates = Convert.ToInt32(MyDataRow.Item("WasherPlates"))
        m_dWasherThickness = Convert.ToDouble(MyDataRow.Item("WasherThickness"))
        m_dWasherWidth = Convert.ToDouble(MyDataRow.Item("WasherWidth"))
        m_sWasherPlateCenters = MyDataRow.Item("WasherPlateCenters").ToString()
        m_iWasherPlateFixtureAbove = Convert.ToInt32(MyDataRow.Item("WasherPlateFixAbove"))
        m_iWasherPlateFixtureBelow = Convert.ToInt32(MyDataRow.Item("WasherPlateFixBelow"))
        m_iBarCase = Convert.ToInt32(MyDataRow.Item("BarCase"))
        m_sCasingProfile = MyDataRow.Item("BarCasing").ToString()

        m_iPlateFixtureAbove = Convert.ToInt32(MyDataRow.Item("PlateFixAbove"))
        m_iPlateFixtureBelow = Convert.ToInt32(MyDataRow.Item("PlateFixBelow"))

        m_iLowPlateType = Convert.ToInt32(MyDataRow.Item("LowPlateType"))
        m_iLowPlateFixtureAbove = Convert.ToInt32(MyDataRow.Item("LowPlateFixAbove"))
        m_iLowPlateFixtureBelow = Convert.ToInt32(MyDataRow.Item("LowPlateFixBelow"))
        m_sLowPlateFixCenters = MyDataRow.Item("LowPlateCenters").ToString()

    End Sub

#End Region

End Class
