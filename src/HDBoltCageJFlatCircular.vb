' Builds a circular flat-J anchor bolt cage for an Advance Steel joint, set under a column's base
' plate. Query takes a column beam and a plate from the user and registers them as the joint's
' inputs. It then fills the public fields from a defaults table row that matches the column
' profile and plate thickness, else from a row commented "Default", else from fixed values. Save
' and Load write and read those fields under named keys at version 1, and GetRulePages binds
' dialog controls to the same key names. CreateObjects finds where the column axis meets the
' plate, builds the bolts through HDCreator, adds nuts, tie bars, lower plates and welds, and
' hands every recorded object to the joint. JointId must be set before Query or CreateObjects,
' because both open the joint through it.
Imports Autodesk.AdvanceSteel
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.CADLink
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.Modeler.BodyContext
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Contours
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.DotNetRoots.Units
Imports Autodesk.AdvanceSteel.Arrangement
Imports Autodesk.AdvanceSteel.Profiles
Imports Autodesk.AdvanceSteel.DotNetRoots.StringGenerator

Public Class HDBoltCageJFlatCircular
    Implements IRule

    ''' <summary>
    ''' Backing store for JointId. Query and CreateObjects both open the joint through it, so it
    ''' must be set before either runs.
    ''' </summary>
    Private mJointID As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = Nothing

    'Main References
    Public m_sColumnName As String
    ''' <summary>
    ''' Set from the selected plate in Query and again in CreateObjects. loadDefaultValues compares
    ''' its ToString text with a row's BaseThick text, so the match depends on exact number
    ''' formatting.
    ''' </summary>
    Public m_dBasePlateThickness As Double

    'Bolt 1
    Public m_iInsertPlane As Integer
    ''' <summary>
    ''' Key looked up in RULE_HDBoltCage_BoltConfig by CreateObjects. That row supplies the bolt
    ''' profile, material, hole clearance and radius, and the lookup throws if no row has this key.
    ''' </summary>
    Public m_iBoltConfig As Integer
    ''' <summary>
    ''' Load forces this to J_FlatType, but LoadValuesFromRow copies the table value unchanged, and
    ''' CreateObjects passes it straight to the HDCreator constructor.
    ''' </summary>
    Public m_iBoltShapeType As Integer
    Public m_iBoltArranger As Integer
    ''' <summary>
    ''' Chooses the projection type. eNoBasePlateLowerNutFixing sets the upper nut height to zero
    ''' and switches welding to one weld that includes the base plate. Proj_TON adds the nut height
    ''' to the plate thickness in the projection.
    ''' </summary>
    Public m_iProjectOrigin As Integer
    Public m_dProjection1 As Double
    Public m_dProjection2 As Double
    Public m_dProjection3 As Double
    Public m_dGrout As Double
    Public m_dEmbedment As Double
    ''' <summary>
    ''' Saved, loaded and bound in the dialog under the key ThreadLength1, and passed to
    ''' HDCreator.SetItemNote.
    ''' </summary>
    Public m_sThreadNote As String
    Public m_dRotation As Double
    Public m_dXOffset As Double
    Public m_dYOffset As Double
    ''' <summary>
    ''' CreateObjects overwrites this from the selected bolt config row, so a value from Load or
    ''' from the defaults is replaced before that method uses it.
    ''' </summary>
    Public m_sBoltProfile As String
    Public m_dCentersDX As Double
    Public m_dCentersDY As Double
    Public m_iCentersNX As Integer
    ''' <summary>
    ''' Besides bolt spacing, CreateObjects uses this as the run length that splits bolt points
    ''' between tower plates in the SplitByConst lower plate case.
    ''' </summary>
    Public m_iCentersNY As Integer
    ''' <summary>
    ''' Stored as an integer. CreateObjects turns it into a Boolean through Int16, so any nonzero
    ''' value sets FlipCircularBoltVector.
    ''' </summary>
    Public m_iIgnoreInner As Integer

    'Washers
    Public m_iWasherPlates As Integer
    Public m_dWasherThickness As Double
    Public m_dWasherWidth As Double
    Public m_sWasherPlateCenters As String
    Public m_iWasherPlateFixtureAbove As Integer
    Public m_iWasherPlateFixtureBelow As Integer

    'Casing Bars
    Public m_sCasingProfile As String
    Public m_iBarCase As Integer

    'Tie Bars
    Public m_sTieBarProfile As String
    ''' <summary>
    ''' Text parsed by Strings.GetSpacings into a list of distances. Each distance moves the next
    ''' tie bar level further along the negative offset from the cage reference.
    ''' </summary>
    Public m_sTieBarCenters As String
    ''' <summary>
    ''' Any value above zero enters the tie bar loop and counts as ties requested, even when no case
    ''' below matches or no points come back.
    ''' </summary>
    Public m_iTieBarType As Integer

    'Plates
    Public m_iPlateFixtureAbove As Integer
    Public m_iPlateFixtureBelow As Integer

    'Low Plate
    Public m_iLowPlateType As Integer
    Public m_iLowPlateFixtureAbove As Integer
    Public m_iLowPlateFixtureBelow As Integer
    ''' <summary>
    ''' Spacing text for the lower plate levels. It is parsed the same way as the tie bar centers,
    ''' starting again from a zero offset.
    ''' </summary>
    Public m_sLowPlateFixCenters As String

    ''' <summary>
    ''' The column must be picked first and the plate second. CreateObjects reads the inputs in that
    ''' order, with index 0 as the beam and index 1 as the plate.
    ''' </summary>
    Public Sub Query(UI As ConstructionTypes.IUI) Implements ConstructionTypes.IRule.Query

        ' Column
        Dim eUIError As eUIErrorCodes = eUIErrorCodes.eNoError
        ' Only the first object of each selection is used. Either cancel code aborts by throwing
        ' with a localized message.
        Dim oObjs1 As CADAccess.FilerObject() = UI.SelectObjects(163, eUIError)
        If eUIError = eUIErrorCodes.eCancel OrElse eUIError = eUIErrorCodes.eRTCancel Then Throw New System.InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190060))

        ' Plate
        eUIError = eUIErrorCodes.eNoError
        Dim oObjs2 As CADAccess.FilerObject() = UI.SelectObjects(30287, eUIError)
        If eUIError = eUIErrorCodes.eCancel OrElse eUIError = eUIErrorCodes.eRTCancel Then Throw New System.InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190060))

        'Add Objects
        Dim oObjsAll = New CADAccess.FilerObject() {oObjs1(0), oObjs2(0)}
        If oObjsAll.Count = 2 Then
            ' CType to a class type throws InvalidCastException if the picked object is not a
            ' StraightBeam or Plate.
            m_sColumnName = CType(oObjs1(0), Modelling.StraightBeam).ProfName.ToString()
            m_dBasePlateThickness = CType(oObjs2(0), Modelling.Plate).Thickness

            ' TryCast gives Nothing when the opened object is not an IJoint. Inputs are then not
            ' registered, but the defaults below still load.
            Dim oJoint As IJoint = TryCast(Autodesk.AdvanceSteel.CADAccess.DatabaseManager.Open(JointId), ConstructionTypes.IJoint)
            If Not IsNothing(oJoint) Then
                ' Each input object is paired with the flag value 1.
                oJoint.SetInputObjects(oObjsAll, oObjsAll.Select(Function(x) 1).ToArray())
            End If
        Else
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190046))
        End If

        ' This must come after the column name and plate thickness are set, because row matching
        ' in loadDefaultValues compares against both.
        loadDefaultValues()
    End Sub

    ''' <summary>
    ''' Every key written here must match the key read in Load and the name bound in GetRulePages. A
    ''' new field needs all three, plus a column read in LoadValuesFromRow.
    ''' </summary>
    Public Sub Save(Filer As ConstructionTypes.IFiler) Implements ConstructionTypes.IRule.Save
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
        ' The thread note travels under the key ThreadLength1, the same name the dialog text box
        ' and the defaults table column use.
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
    ''' bOldVersion is True for data saved before version 1.
    ''' </summary>
    Public Sub Load(Filer As ConstructionTypes.IFiler) Implements ConstructionTypes.IRule.Load
        ' Issue 145406 -- This is a hack
        Common.JOINTNAME = "HDBoltCageJFlatCircular"
        ' Any stored version below 1 marks old data. That flag only matters after all items are
        ' read.
        Dim bOldVersion As Boolean = (Filer.ReadVersion() < 1)

        m_sColumnName = Convert.ToString(Filer.ReadItem("ColumnName"))
        m_dBasePlateThickness = Convert.ToDouble(Filer.ReadItem("BaseThick"))
        m_iInsertPlane = Convert.ToInt32(Filer.ReadItem("InsertPlane"))
        m_iBoltConfig = Convert.ToInt32(Filer.ReadItem("BoltConfig"))
        m_iProjectOrigin = Convert.ToInt32(Filer.ReadItem("ProjectionOrigin"))
        m_iBoltShapeType = Convert.ToInt32(Filer.ReadItem("BoltShapeType"))
        ' This class builds only circular flat-J cages, so any stored shape is forced to J_FlatType.
        If m_iBoltShapeType <> Enums.eHDCreateType.J_FlatType Then
            m_iBoltShapeType = Enums.eHDCreateType.J_FlatType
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
        ' Unlike the Convert reads, DirectCast passes Nothing through unchanged and throws if the
        ' stored item is not a String. Fields read this way can therefore be Nothing.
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
        ' Applies only to data saved before version 1. Both values are read first and
        ' then overwritten.
        If bOldVersion Then 'This line fixes a null reference if the washer plate or the tie bar case has a blank value
            m_iBarCase = Enums.eBarCasings.BarCasingNone
            m_iWasherPlates = Enums.eWasherPlates.WasherPlateNone
        End If
    End Sub

    ''' <summary>
    ''' Builds five dialog pages. Each control is bound by a string name that must equal a key used
    ''' in Save and Load, and the numeric arguments are resource ids for prompts and images.
    ''' </summary>
    Public Sub GetRulePages(Builder As ConstructionTypes.IRuleUIBuilder) Implements ConstructionTypes.IRule.GetRulePages
        Builder.SheetPromptId = 190256
        Builder.FirstPageBitmapIdx = 190032
        Builder.SheetDimension = ConstructionTypes.IRuleUIBuilder.eSheetDimension.eSmall

        Dim rulePage1 = Builder.BuildRulePage(190500, -1, 190022)
        ' The custom selector names RULE_HDBoltCage_BoltConfig, the same table CreateObjects
        ' queries by Key for the bolt row.
        Builder.AddSelectorCustom(rulePage1, AstCrtlDb.Instance.readUPS_PRP(190510), "BoltConfig", "RULE_HDBoltCage_BoltConfig")
        Builder.AddTextBox(rulePage1, AstCrtlDb.Instance.readUPS_PRP(190511), "CentersDX", GetType(Double), Unit.eUnitType.kDistance)
        ' Only the X spacing and count have controls. CentersDY and CentersNY keep their loaded or
        ' default values.
        Builder.AddTextBox(rulePage1, AstCrtlDb.Instance.readUPS_PRP(190512), "CentersNX", GetType(Integer))
        Builder.AddTextBox(rulePage1, AstCrtlDb.Instance.readUPS_PRP(190513), "Rotation", GetType(Double), Unit.eUnitType.kAngle)
        Builder.AddTextBox(rulePage1, AstCrtlDb.Instance.readUPS_PRP(190514), "XOffset", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(rulePage1, AstCrtlDb.Instance.readUPS_PRP(190515), "YOffset", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(rulePage1, AstCrtlDb.Instance.readUPS_PRP(190516), "Projection2", GetType(Double), Unit.eUnitType.kDistance)

        Builder.AddTextBox(rulePage1, AstCrtlDb.Instance.readUPS_PRP(190517), "Projection3", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddCheckBox(rulePage1, AstCrtlDb.Instance.readUPS_PRP(190518), "IgnoreInner")

        Dim rulePage2 = Builder.BuildRulePage(190501, -1, 190012)
        Builder.AddSelectorCustom(rulePage2, AstCrtlDb.Instance.readUPS_PRP(190525), "ProjectionOrigin", "RULE_HDBoltCage_ProjectionOrigin")
        Builder.AddTextBox(rulePage2, AstCrtlDb.Instance.readUPS_PRP(190526), "Projection1", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(rulePage2, AstCrtlDb.Instance.readUPS_PRP(190527), "GroutThickness", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(rulePage2, AstCrtlDb.Instance.readUPS_PRP(190528), "Embedment", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(rulePage2, AstCrtlDb.Instance.readUPS_PRP(190529), "ThreadLength1", GetType(String))

        Dim rulePage3 = Builder.BuildRulePage(190502, -1, 190013)
        Builder.AddSelectorCustom(rulePage3, AstCrtlDb.Instance.readUPS_PRP(190530), "PlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(rulePage3, AstCrtlDb.Instance.readUPS_PRP(190531), "PlateFixBelow", "RULE_HDBoltCage_PlateFixture")

        Dim rulePage4 = Builder.BuildRulePage(190503, -1, 190014)
        ' Holds the single shape code "D". It is passed to the profile selector through
        ' Common.GetJointsGUIAllowedShapeRestriction under the HDBoltCage joint name.
        Dim lAllowedShapes As New List(Of String)
        lAllowedShapes.Add("D")
        Builder.AddSelectorCustom(rulePage4, AstCrtlDb.Instance.readUPS_PRP(190532), "TieBarType", "RULE_HDBoltCage_TieBarTypesCirc")
        Builder.AddSelector(rulePage4, IRuleUIBuilder.eSelectorType.selectorProfile, AstCrtlDb.Instance.readUPS_PRP(190533), "TieBarProfile", Common.GetJointsGUIAllowedShapeRestriction("HDBoltCage", "TieBarProfile", lAllowedShapes))
        Builder.AddTextBox(rulePage4, AstCrtlDb.Instance.readUPS_PRP(190534), "TieBarCenters", GetType(String))

        Dim rulePage5 = Builder.BuildRulePage(190504, -1, 190015)
        ' Lower plate page. The type selector lists RULE_HDBoltCage_PlateConfig, the table whose
        ' row CreateObjects reads for PlateType, sizes and thickness.
        Builder.AddSelectorCustom(rulePage5, AstCrtlDb.Instance.readUPS_PRP(190535), "LowPlateType", "RULE_HDBoltCage_PlateConfig")
        Builder.AddSelectorCustom(rulePage5, AstCrtlDb.Instance.readUPS_PRP(190536), "LowPlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(rulePage5, AstCrtlDb.Instance.readUPS_PRP(190537), "LowPlateFixBelow", "RULE_HDBoltCage_PlateFixture")
        Builder.AddTextBox(rulePage5, AstCrtlDb.Instance.readUPS_PRP(190538), "LowPlateCenters", GetType(String))
    End Sub

    ''' <summary>
    ''' Reads the two joint inputs and the lookup tables, places the cage where the column axis
    ''' meets the plate, and creates bolts, then fixings, tie bars and lower plates, then welds.
    ''' Every helper records what it makes into nCreated, which goes to the joint at the end.
    ''' </summary>
    Public Sub CreateObjects() Implements ConstructionTypes.IRule.CreateObjects
        ' Always True. It is only compared with bNoTies in the weld selection below.
        Dim bDebug = True
        Dim oJoint As IJoint = TryCast(Autodesk.AdvanceSteel.CADAccess.DatabaseManager.Open(JointId), ConstructionTypes.IJoint)
        Dim InputObjects As IEnumerable(Of CADAccess.FilerObject) = oJoint.InputObjects

        Dim nNutPos As Integer = 0
        Dim nWeldPos As Integer = 0
        Dim nPlatePos As Integer = 0
        ' Shared record of created objects. The three counters above are handed to every creation
        ' helper so that numbering continues across bolts, nuts, plates and welds.
        Dim nCreated As New List(Of CreatedObjectInformation)

        ' Any exception below is reported, and whatever was already added to nCreated still
        ' reaches SetCreatedObjects.
        Try
            ' Nothing is built unless exactly two inputs exist. SetCreatedObjects still runs
            ' afterwards with an empty list.
            If InputObjects.Count = 2 Then
                Dim oFrame As CADAccess.FilerObject = InputObjects.ElementAt(0)
                Dim oPlate As CADAccess.FilerObject = InputObjects.ElementAt(1)
                If Not oFrame Is Nothing AndAlso Not oPlate Is Nothing Then

                    ' First throws when no row has the selected key. The catch below reports it,
                    ' and nothing is created.
                    Dim nBoltRow = (From myRow In Common.GetDatabaseData("RULE_HDBoltCage_BoltConfig")
                                    Where myRow.Field(Of Integer)("Key") = m_iBoltConfig
                                    Select myRow).First

                    Dim oNutTable As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Nut")
                    Dim oWasherTable As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Washer")
                    Dim oFixTable As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_PlateFixture")
                    ' Lower plate config row, found the same way. A missing key also throws before
                    ' any object is made.
                    Dim oLowPlateTable As DataRow = (From myRow In Common.GetDatabaseData("RULE_HDBoltCage_PlateConfig")
                                                     Where myRow.Field(Of Integer)("Key") = m_iLowPlateType
                                                     Select myRow).First

                    Dim dNuts As Double = 0.0
                    ' Height of the nut and washer stack above the base plate for the upper
                    ' fixture. It is 0 when bolts are fixed without a base plate, and it only
                    ' feeds the projection when the origin is Proj_TON.
                    dNuts = If(m_iProjectOrigin <> Enums.eHDProjectionType.eNoBasePlateLowerNutFixing, Common.GetNutsWasherHeight(m_iPlateFixtureAbove, oFixTable, oNutTable, oWasherTable), 0)

                    Dim oTieBarSpacings As List(Of Double) = Strings.GetSpacings(m_sTieBarCenters)
                    Dim oPlateFixSpacings As List(Of Double) = Strings.GetSpacings(m_sLowPlateFixCenters)

                    m_sBoltProfile = nBoltRow("BoltProfile").ToString
                    Dim strMater As String = nBoltRow("BoltMaterial").ToString()
                    ' Bolt diameter is the H1 value of the profile's DSTV data. It sizes the holes
                    ' and the tie bar offsets.
                    Dim dDiamBolt As Double = ProfilesManager.GetProfileType(New ProfileName(m_sBoltProfile)).GetDSTVValues.H1

                    Dim oBeam As Modelling.StraightBeam = TryCast(oFrame, Modelling.StraightBeam)
                    Dim oPlateBase As Modelling.Plate = TryCast(oPlate, Modelling.Plate)

                    Dim nHitCount As Integer = 0

                    m_sColumnName = oBeam.ProfName.ToString()
                    m_dBasePlateThickness = oPlateBase.Thickness

                    ' Hole diameter is the bolt diameter plus the row's HoleClear: H1 24 with
                    ' clearance 3 gives 27. The 1x1 arranger is a placeholder, and DrillPoints are
                    ' filled per lower plate.
                    Dim oHoleData = New Common.HoleData With {
                        .Diameter = dDiamBolt + Convert.ToDouble(nBoltRow("HoleClear")),
                        .HoleArranger = New RectangularArranger(New Matrix2d, 0, 0, 1, 1),
                        .HoleType = Contours.Hole.eHoleType.kRound}

                    ' Casts a ray from the column start along its axis against the plate body.
                    ' Only a hit leads to any bolt creation, though the weld step below still
                    ' runs.
                    Dim oIntersectionRay As New IntersectionRay(oPlateBase, eBodyContext.kNormal, 500, 500)
                    If oIntersectionRay.IntersectWith(oBeam.GetPointAtStart,
                                                      Geometry.GetVectorBetweenPoints(oBeam.GetPointAtStart, oBeam.GetPointAtEnd), nHitCount) Then
                        ' The lowest Z hit point is the reference point handed to HDCreator.
                        Dim lowerPoint As Point3d = oIntersectionRay.GetLowestZPoint

                        Dim oHDCreator = New HDCreator(CType(m_iBoltShapeType, Enums.eHDCreateType), CType(m_iProjectOrigin, Enums.eHDProjectionType), lowerPoint)
                        Dim oClosestEnd As Modelling.Beam.eEnd = Modelling.Beam.eEnd.kBoth
                        ' The column end nearest the hit point picks the coordinate system. If the
                        ' helper leaves kBoth, neither case matches and objMatrix stays Nothing.
                        Geometry.GetCloesetEndPoint(oBeam, lowerPoint, oClosestEnd)

                        Dim objMatrix As Matrix3d = Nothing

                        Select Case oClosestEnd
                            Case Modelling.Beam.eEnd.kStart
                                objMatrix = oBeam.PhysCSStart
                            Case Modelling.Beam.eEnd.kEnd
                                objMatrix = oBeam.PhysCSEnd
                        End Select

                        oHDCreator.SetInsertVectors(objMatrix)

                        oHDCreator.BasePlateThickness = oPlateBase.Thickness
                        ' Rotation is kept in degrees and converted here, so 90 becomes about
                        ' 1.5708.
                        oHDCreator.Rotation_Rad = Geometry.DegreesToRadians(m_dRotation)
                        oHDCreator.SetOffset(m_dXOffset, m_dYOffset)
                        oHDCreator.LegExtension = m_dProjection2

                        ' RadiusType decides whether the row's Radius column is a fixed number or
                        ' a formula evaluated against the bolt profile. Any other value leaves
                        ' Radius untouched.
                        Dim nRadType = Convert.ToInt32(nBoltRow("RadiusType"))
                        Select Case nRadType
                            Case HDCreator.eRadiusType.Constant
                                oHDCreator.Radius = Convert.ToDouble(nBoltRow("Radius"))
                            Case HDCreator.eRadiusType.FromFormula
                                oHDCreator.Radius = Strings.GetDiameterFromFormula(nBoltRow("Radius").ToString, m_sBoltProfile)
                        End Select

                        oHDCreator.SetSpacing(m_dCentersDX, m_dCentersDY, m_iCentersNX, m_iCentersNY)
                        oHDCreator.SetItemNote = m_sThreadNote

                        ' The reference thickness is the plate thickness, plus the nut stack for
                        ' Proj_TON. For example, plate 25 with nuts 30 passes 55, together with
                        ' Projection1 and the grout.
                        oHDCreator.ProjectionFromUBP = Common.GetProjectionFromUBP(CType(m_iProjectOrigin, Enums.eHDProjectionType), m_dProjection1,
                                                                            oPlateBase.Thickness + If(m_iProjectOrigin = Enums.eHDProjectionType.Proj_TON, dNuts, 0),
                                                                            m_dGrout)

                        oHDCreator.ProjectionOnFlatJ = m_dProjection3
                        ' Embedment is measured from the plate underside through the grout, so 300
                        ' with 30 grout gives 330.
                        oHDCreator.EmbedmentFromUBP = m_dEmbedment + m_dGrout

                        'Circular 
                        oHDCreator.BarProfile = m_sBoltProfile
                        oHDCreator.Material = strMater
                        oHDCreator.FlipCircularBoltVector = Convert.ToBoolean(Convert.ToInt16(m_iIgnoreInner))
                        oHDCreator.SetCageShape = Enums.eCageShape.CageCircular
                        oHDCreator.CageBoltArranger = CType(m_iBoltArranger, Enums.eCageBoltArranger)

                        'Create Bolts Group
                        Dim oCreationParts As New List(Of CADAccess.FilerObject)
                        Dim oBeamCreated As New List(Of Modelling.PolyBeam)
                        Dim bNoTies As Boolean = True

                        ' Create fills oBeamCreated with the bolt beams. On False, no fixings,
                        ' ties or lower plates are made, but the weld step below still runs.
                        If oHDCreator.Create(oBeamCreated) Then
                            Dim nPosIndex As Integer = 0
                            For Each pb In oBeamCreated
                                oCreationParts.Add(pb)
                                ' Each bolt beam is recorded as Anchor_Bolt with a running
                                ' position index starting at 0.
                                FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(pb, nCreated, "Anchor_Bolt", nPosIndex)
                                nPosIndex += 1
                            Next


                            ' For each bolt group, nuts go at the upper points and the lower
                            ' points. Each created list joins oCreationParts for the cage weld and
                            ' is assigned to the group's AddParts.
                            For Each bg As BoltGroup In oHDCreator.p_CreatedBolts

                                'Create Nuts/Washers/Fixture All 
                                If m_iPlateFixtureAbove > 0 Then
                                    Dim oNutsCreated As New List(Of CADAccess.FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureAbove, eHDCageSide.Above, bg.GetUpperPoints, oHDCreator.InsertMatrix,
                                                            oFixTable, oNutTable, oWasherTable, nCreated, nNutPos, oNutsCreated)
                                    If oNutsCreated.Count > 0 Then
                                        oCreationParts.AddRange(oNutsCreated)
                                        bg.AddParts = oNutsCreated
                                    End If
                                End If
                                If m_iPlateFixtureBelow > 0 Then
                                    Dim oNutsCreated As New List(Of CADAccess.FilerObject)
                                    Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureBelow, eHDCageSide.Below, bg.GetLowerPoints, oHDCreator.InsertMatrix,
                                                            oFixTable, oNutTable, oWasherTable, nCreated, nNutPos, oNutsCreated)
                                    If oNutsCreated.Count > 0 Then
                                        oCreationParts.AddRange(oNutsCreated)
                                        bg.AddParts = oNutsCreated
                                    End If
                                End If

                            Next

                            'Create Tie bars if needed
                            Dim dBoltCenterOffset As Double = 0.0
                            Dim nTieBar As Integer = 0
                            ' The tie bar profile is looked up before the tie bar type is checked,
                            ' so this runs for every cage.
                            Dim dDiamTieBar As Double = ProfilesManager.GetProfileType(New ProfileName(m_sTieBarProfile)).GetDSTVValues.H1
                            If m_iTieBarType > 0 Then
                                bNoTies = False
                                For Each myOffset As Double In oTieBarSpacings
                                    ' Offsets accumulate negatively: spacings 100 and 200 give
                                    ' levels at -100 and then -300 from the cage reference.
                                    dBoltCenterOffset -= myOffset

                                    Dim oRefPnt As Point3d = Nothing
                                    ' Returns the bolt points at that offset. oRefPnt is handed in
                                    ' and later used by the StraightRod case.
                                    Dim oPoints As List(Of Point3d) = oHDCreator.GetPointsAtOffset(dBoltCenterOffset, oRefPnt)
                                    If oPoints.Count > 0 Then
                                        Select Case m_iTieBarType
                                            Case Enums.TieBarStyle.NoTieBar
                                            Case Enums.TieBarStyle.OuterStraight
                                                ' Each case offsets by bolt radius plus tie radius,
                                                ' so bolt 24 and tie 10 give 12 + 5 = 17. The cases
                                                ' differ only in the two flags, the seventh argument
                                                ' and the final rod flag; OuterStraight alone passes
                                                ' the bolt radius.
                                                Dim ocreated = Common.CreateTieBars(m_sTieBarProfile, oPoints, dDiamBolt / 2 + dDiamTieBar / 2, dDiamBolt / 2 + dDiamTieBar / 2, True, True, dDiamBolt / 2, nCreated, nTieBar, False)
                                                oCreationParts.AddRange(ocreated)
                                                bNoTies = False
                                            Case Enums.TieBarStyle.FullGrid
                                                Dim ocreated = Common.CreateTieBars(m_sTieBarProfile, oPoints, dDiamBolt / 2 + dDiamTieBar / 2, dDiamBolt / 2 + dDiamTieBar / 2, True, True, 0, nCreated, nTieBar, False)
                                                oCreationParts.AddRange(ocreated)
                                                bNoTies = False
                                            Case Enums.TieBarStyle.NoTieBar_Single
                                                Dim ocreated = Common.CreateTieBars(m_sTieBarProfile, oPoints, dDiamBolt / 2 + dDiamTieBar / 2, dDiamBolt / 2 + dDiamTieBar / 2, True, False, 0, nCreated, nTieBar, False)
                                                oCreationParts.AddRange(ocreated)
                                                bNoTies = False
                                            Case Enums.TieBarStyle.StraightRod
                                                Dim ocreated = Common.CreateTieBars(m_sTieBarProfile, oPoints, dDiamBolt / 2 + dDiamTieBar / 2, dDiamBolt / 2 + dDiamTieBar / 2, True, False, 0, nCreated, nTieBar, True, oRefPnt)
                                                oCreationParts.AddRange(ocreated)
                                                bNoTies = False
                                        End Select
                                    End If
                                Next
                            End If

                            ' Reset so the lower plate levels start from the cage reference again
                            ' and do not continue from the last tie bar level.
                            dBoltCenterOffset = 0.0

                            Dim nPlateType As Integer = Convert.ToInt32(oLowPlateTable("PlateType"))
                            ' LowerPlateNone skips plates and their fixings. The NoPlate case
                            ' inside still allows fixings at each level.
                            If nPlateType <> Enums.LowPlateType.LowerPlateNone Then

                                ' SizeX and SizeY are token expressions evaluated against the bolt
                                ' profile, so plate margins can scale with bolt size.
                                Dim dSizeX As Double = Strings.EvaluateTokenValues(oLowPlateTable("SizeX").ToString, m_sBoltProfile)
                                Dim dSizeY As Double = Strings.EvaluateTokenValues(oLowPlateTable("SizeY").ToString, m_sBoltProfile)
                                Dim dCageSizeX As Double = oHDCreator.GetCageSize(Enums.eCageDirection.CageDirection_X)
                                Dim dCageSizeY As Double = oHDCreator.GetCageSize(Enums.eCageDirection.CageDirection_Y)

                                For Each myOffset As Double In oPlateFixSpacings
                                    dBoltCenterOffset -= myOffset

                                    Dim oRefPnt As Point3d = Nothing
                                    Dim points As List(Of Point3d) = oHDCreator.GetPointsAtOffset(dBoltCenterOffset, oRefPnt)
                                    Dim dHAbovePlate As Double = 0.0
                                    Dim dHBelowPlate As Double = 0.0
                                    If points.Count > 0 Then
                                        ' Perimeter-sorted points serve the single plate cases.
                                        ' The split case below works on the points in the order
                                        ' they are returned.
                                        Dim oFixPoints As List(Of Point3d) = Geometry.GetPointsSortedForPerimeter(points)
                                        Select Case nPlateType
                                            Case Enums.LowPlateType.SingleRect
                                                oHoleData.DrillPoints = oFixPoints
                                                ' One plate at the reference point, sized cage plus
                                                ' margin: cage 600 by 400 with SizeX 100 and SizeY
                                                ' 80 gives 700 by 480.
                                                Create.CreateRefPlateAtPoint(nCreated, dCageSizeX + dSizeX, dCageSizeY + dSizeY, Convert.ToDouble(oLowPlateTable("Thickness")), oRefPnt, Geometry.GetMatrixComponent(oHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector),
                                                                             Geometry.GetMatrixComponent(oHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector), 0, 0, oHoleData, oCreationParts, nPlatePos, Enums.eCageShape.CageCircular)
                                                ' Plate thickness lifts the upper fixings clear of
                                                ' the plate. The lower fixings stay at the points in
                                                ' this case.
                                                dHAbovePlate = Convert.ToDouble(oLowPlateTable("Thickness"))
                                            Case Enums.LowPlateType.SplitByConst
                                                ' Tower plates take points in runs of CentersNY.
                                                ' Each run gets one plate (flag 1), and the i-th
                                                ' point of every run is also gathered into row i for
                                                ' a second set of plates (flag 0). For example, 12
                                                ' points with NY = 6 give 2 run plates, then 6 row
                                                ' plates of 2 points each. A last run shorter than
                                                ' CentersNY takes the points left, and a row of one
                                                ' point gets no plate.
                                                Dim nCountRowList(m_iCentersNY - 1) As List(Of Point3d)
                                                For i = 0 To m_iCentersNY - 1
                                                    nCountRowList(i) = New List(Of Point3d)
                                                Next
                                                For n As Integer = 0 To points.Count - 1 Step m_iCentersNY
                                                    oHoleData.DrillPoints = points.GetRange(n, Math.Min(m_iCentersNY, points.Count - n))
                                                    Create.CreateRefPlateBetweenPoints(nCreated, Convert.ToDouble(oLowPlateTable("Thickness")), Geometry.GetMatrixComponent(oHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector),
                                                                                       dSizeX, dSizeY, 1, oHoleData, oCreationParts, nPlatePos)
                                                    ' The run length is at most CentersNY, so rowCount
                                                    ' always stays inside nCountRowList.
                                                    For rowCount As Integer = 0 To oHoleData.DrillPoints.Count - 1
                                                        nCountRowList(rowCount).Add(oHoleData.DrillPoints(rowCount))
                                                    Next
                                                Next

                                                ' Second pass: one plate for every row that gathered
                                                ' at least two points.
                                                For y As Integer = 0 To nCountRowList.Count - 1
                                                    oHoleData.DrillPoints = nCountRowList(y)
                                                    If oHoleData.DrillPoints.Count > 1 Then
                                                        Create.CreateRefPlateBetweenPoints(nCreated, Convert.ToDouble(oLowPlateTable("Thickness")), Geometry.GetMatrixComponent(oHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector),
                                                                                           dSizeX, dSizeY, 0, oHoleData, oCreationParts, nPlatePos)
                                                    End If
                                                Next
                                                dHAbovePlate = Convert.ToDouble(oLowPlateTable("Thickness"))
                                                ' Split plates shift both the upper and the lower
                                                ' fixings by the plate thickness.
                                                dHBelowPlate = Convert.ToDouble(oLowPlateTable("Thickness"))
                                            Case Enums.LowPlateType.SingleRectForEach
                                                oHoleData.DrillPoints = oFixPoints
                                                ' Same as SingleRect, except that the two extra size
                                                ' arguments are twice the margins where SingleRect
                                                ' passes 0 and 0.
                                                Create.CreateRefPlateAtPoint(nCreated, dCageSizeX + dSizeX, dCageSizeY + dSizeY, Convert.ToDouble(oLowPlateTable("Thickness")), oRefPnt, Geometry.GetMatrixComponent(oHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector),
                                                                             Geometry.GetMatrixComponent(oHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector), dSizeX * 2, dSizeY * 2, oHoleData, oCreationParts, nPlatePos, Enums.eCageShape.CageCircular)
                                                dHAbovePlate = Convert.ToDouble(oLowPlateTable("Thickness"))
                                            ' No plate is made, and both heights stay 0, so
                                            ' fixings sit directly on the points.
                                            Case Enums.LowPlateType.NoPlate
                                        End Select

                                        If m_iLowPlateFixtureAbove > 0 Then
                                            ' Upper fixings move along the insert Z axis by
                                            ' dHAbovePlate, and lower fixings move along the
                                            ' reversed Z axis by dHBelowPlate. Their parts go
                                            ' straight into oCreationParts.
                                            Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureAbove, eHDCageSide.Above, Geometry.GetPointsAdjustedByVector(points,
                                                                                               Geometry.GetMatrixComponent(oHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector),
                                                                                               dHAbovePlate), oHDCreator.InsertMatrix, oFixTable, oNutTable, oWasherTable, nCreated, nNutPos, oCreationParts)
                                        End If
                                        If m_iLowPlateFixtureBelow > 0 Then

                                            Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureBelow, eHDCageSide.Below, Geometry.GetPointsAdjustedByVector(points,
                                                                                                   Geometry.GetVectorInverse(Geometry.GetMatrixComponent(oHDCreator.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False),
                                                                                                   dHBelowPlate), oHDCreator.InsertMatrix, oFixTable, oNutTable, oWasherTable, nCreated, nNutPos, oCreationParts)

                                        End If

                                    End If
                                Next

                            End If
                        End If

                        'Test if select Bolt Orgin from the plate
                        If m_iProjectOrigin = Enums.eHDProjectionType.eNoBasePlateLowerNutFixing Then

                            'Plate Group
                            oCreationParts.Add(oPlateBase)
                            ' The base plate joins the creation parts, and one fillet weld of size
                            ' 6.0 at the cage origin ties them all together.
                            Create.CreateWeldAt(nCreated, Enums.eWeldType.weldTypeFilletBevel, 6.0,
                                                                  oCreationParts.ToArray, oHDCreator.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, nWeldPos)

                        ElseIf bNoTies Then


                            ' Because bDebug is always True, this runs whenever no ties were
                            ' requested. Each bolt group gets its own 3.0 weld at its weld point.
                            If bNoTies = bDebug Then
                                For Each bg As BoltGroup In oHDCreator.p_CreatedBolts
                                    Create.CreateWeldAt(nCreated, Enums.eWeldType.weldTypeSlotSquare, 3.0,
                                                                  bg.GetBoltGroupObjects.ToArray, bg.WeldPoint, Vector3d.kXAxis, Vector3d.kYAxis, nWeldPos)
                                Next
                            End If
                        Else
                            ' When tie bars were requested, one 3.0 weld at the cage origin joins
                            ' all creation parts.
                            Create.CreateWeldAt(nCreated, Enums.eWeldType.weldTypeSlotSquare, 3.0,
                                                                  oCreationParts.ToArray, oHDCreator.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, nWeldPos)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' The error is reported and execution carries on, so partial results still reach the
            ' joint.
            AcadToolFunctions.PrintMessage("Error/Exception Create Objects - " & ex.Message, True)
        End Try


        ' Runs after the Try, so any objects recorded before a failure are still registered with
        ' the joint.
        oJoint.SetCreatedObjects(nCreated, True)

    End Sub


    '!DATABASE INITIALISATION

    '!TABLE INITIALISATION
    Public Function GetTableName() As String Implements ConstructionTypes.IRule.GetTableName
        'Retrun name od table
        Return "AstorRules.RULE_HDBoltCage_7"
    End Function

    '!COMMON FUNCTIONS
    Public Property JointId() As Autodesk.AdvanceSteel.CADLink.Database.ObjectId Implements ConstructionTypes.IRule.JointId
        Get
            Return mJointID
        End Get
        Set(value As Autodesk.AdvanceSteel.CADLink.Database.ObjectId)
            mJointID = value
        End Set
    End Property


    '!PRIVATE FUNCTIONS
    Private Sub loadDefaultValues()

        'Get Values From Table
        Dim bJustValues = False


        ' Three tiers: a row matching column and thickness, then a row commented Default, then the
        ' fixed values below. A missing table, no match and no Default row, or any exception all
        ' end at the fixed values.
        Try
            If AstorRules.Instance.TableExist("RULE_HDBoltCage_7") Then
                'Load table from DB
                Dim defaultTable As DataTable = AstorRules.Instance.ReadTable("RULE_HDBoltCage_7")

                Dim MyRowDesired As DataRow = Nothing
                ' Starts as a localized text, but each scanned row overwrites it. After a match it
                ' holds that row's Comment for the message.
                Dim strCom As String = AstCrtlDb.Instance.readGUI_PRP(190072)
                'Find row that match the wildcard search of Profile Name/Base Thick
                For i = 0 To defaultTable.Rows.Count - 1
                    Dim MyRow As DataRow = defaultTable.Rows(i)
                    Dim strProfileNameRow As String = MyRow("ColumnName").ToString
                    Dim strBaseThickRow As String = MyRow("BaseThick").ToString
                    strCom = MyRow("Comment").ToString

                    ' Wildcards are removed and matched by substring, so "%AB%" becomes "AB" and
                    ' matches "AB200". A name that is empty after removal matches any column.
                    strProfileNameRow = strProfileNameRow.Replace("%", "")


                    If strProfileNameRow = "" Then strProfileNameRow = m_sColumnName
                    ' "%" matches any thickness. Otherwise the text must equal Double.ToString of
                    ' the thickness, so "25" matches 25.0 but "25.0" does not.
                    If strBaseThickRow = "%" Then strBaseThickRow = m_dBasePlateThickness.ToString

                    ' The first matching row in table order wins, so more specific rows must come
                    ' before broad wildcard rows.
                    If m_sColumnName.Contains(strProfileNameRow) Then
                        If strBaseThickRow = m_dBasePlateThickness.ToString Then
                            'select row
                            MyRowDesired = MyRow
                            bJustValues = True
                            Exit For
                        End If

                    End If

                Next

                If bJustValues Then
                    LoadValuesFromRow(MyRowDesired)
                    AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190069) & " - " & strCom, True)
                Else
                    'Load default values with comment "Default"
                    Dim arrMyRowsDesired = defaultTable.Select("Comment = 'Default' OR Comment = 'default' OR Comment = 'DEFAULT'")
                    If arrMyRowsDesired.Length > 0 Then
                        Dim MyRow As DataRow = arrMyRowsDesired(0)
                        LoadValuesFromRow(MyRow)
                        bJustValues = True
                        AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190070), True)
                    End If
                End If


            End If
        Catch ex As Exception
            ' Clearing the flag sends an exception, even one thrown partway through
            ' LoadValuesFromRow, to the fixed values below, which overwrite every field.
            bJustValues = False
            AcadToolFunctions.PrintMessage("Error/Exception Load Defaults", True)
        End Try

        ' Set some sensible values
        If bJustValues = False Then
            ' Fixed fallback values. CreateObjects needs a BoltConfig row with Key 1 and a
            ' PlateConfig row with Key 0 to exist for these to build anything.
            m_iInsertPlane = 0
            m_iBoltConfig = 1
            m_iProjectOrigin = eHDProjectionType.Proj_USBP
            m_iBoltShapeType = Enums.eHDCreateType.J_FlatType
            m_iBoltArranger = Enums.eCageBoltArranger.Left
            m_dProjection1 = 50
            m_dProjection2 = 150
            m_dProjection3 = 100
            m_dGrout = 30.0
            m_dEmbedment = 300.0
            m_sThreadNote = ""
            m_sBoltProfile = "NZS_Round#@§@#RMS20"
            m_dCentersDX = 200.00
            m_dCentersDY = 300.00
            m_iCentersNX = 6
            m_iCentersNY = 6
            m_iIgnoreInner = Enums.eIgnoreInner.eIgnoreInnerNONE

            m_iTieBarType = Enums.TieBarStyle.NoTieBar
            m_sTieBarProfile = "NZS_Round#@§@#RMS10"
            m_sTieBarCenters = Strings.LoadSpacingDefaultsTBBasedOnUnits()

            m_iWasherPlates = Enums.eWasherPlates.WasherPlateNone
            m_dWasherThickness = 5
            m_dWasherWidth = 100
            m_sWasherPlateCenters = Strings.LoadSpacingDefaultsWBasedOnUnits()
            m_iWasherPlateFixtureAbove = Enums.eNutFixtureType.FixtureNone
            m_iWasherPlateFixtureBelow = Enums.eNutFixtureType.FixtureNone
            m_iBarCase = Enums.eBarCasings.BarCasingNone
            m_sCasingProfile = "AS-NZS CHS - CF C250#@§@#CHS 33.7x4.0"

            m_iPlateFixtureAbove = Enums.eNutFixtureType.FixtureNone
            m_iPlateFixtureBelow = Enums.eNutFixtureType.FixtureNone

            m_iLowPlateType = 0
            m_iLowPlateFixtureAbove = Enums.eNutFixtureType.FixtureNone
            m_iLowPlateFixtureBelow = Enums.eNutFixtureType.FixtureNone
            m_sLowPlateFixCenters = Strings.LoadSpacingDefaultsWBasedOnUnits()
            AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190071), True)
        End If
    End Sub

    ''' <summary>
    ''' Column names match the Save keys. ColumnName and BaseThick are not read, so the values from
    ''' the selection are kept. A DBNull numeric cell makes Convert throw, and loadDefaultValues
    ''' then falls back to the fixed values.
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
        ' ToString on a DBNull cell gives an empty string, so blank text columns load as empty
        ' strings rather than Nothing.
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
