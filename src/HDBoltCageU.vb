' Implements an Advance Steel joint rule that builds a U-type hold-down bolt cage below a column's
' base plate. Query takes a beam and a base plate from the user, records the column profile name
' and plate thickness, and fills the parameters from the rule table or from fixed defaults. Save
' and Load persist the same parameters under string keys, and GetRulePages binds dialog controls
' to those keys. CreateObjects reads the two joint inputs, finds where the column axis meets the
' plate, drives HDCreator to make bolts, then adds nuts, washers, tie bars and welds and hands
' every created object to the joint. The public fields are the state all these methods share.
Imports System.Data
Imports System.Collections.Generic
Imports System.Linq
Imports System.IO
Imports System.Runtime.InteropServices

Imports Autodesk.AdvanceSteel.DotNetRoots
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes.IUI
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports Autodesk.AdvanceSteel.DotNetRoots.Units
Imports Autodesk.AdvanceSteel.DotNetRoots.Units.Unit
Imports DotNetRoots.Utility
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modeler
Imports Autodesk.AdvanceSteel.Modeler.BodyContext
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.Modelling.Beam
Imports Autodesk.AdvanceSteel.Profiles.Straight
Imports Autodesk.AdvanceSteel.Profiles
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.Connections.General
Imports HDBoltCage.Utilities.Create
Imports HDBoltCage.HDBoltCageU
''' <summary>
''' The joint framework drives this class only through the IRule members; the public m_ fields below
''' carry the parameters between Query, Save, Load, the dialog and CreateObjects.
''' </summary>
Public Class HDBoltCageU
    Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule

    ' joint
    Private mJointID As ObjectId = Nothing
    ''' <summary>
    ''' Set to True in Query once the column name and plate thickness have been read from the user's
    ''' selection.
    ''' </summary>
    Public m_bIssNewValue As Boolean = False

    ''' <summary>
    ''' Runs when a new joint is placed. It must set m_sColumnName and m_dBasePlateThickness before
    ''' loadDefaultValues, because the rule-table match compares rows against those two fields.
    ''' </summary>
    Public Sub Query(ByVal UI As Autodesk.AdvanceSteel.ConstructionTypes.IUI) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.Query


        Dim column() As Autodesk.AdvanceSteel.CADAccess.FilerObject
        Dim plate() As Autodesk.AdvanceSteel.CADAccess.FilerObject
        Dim inputList As IEnumerable(Of Autodesk.AdvanceSteel.CADAccess.FilerObject)            ' Liste von Input objekts

        Dim errorCode = Autodesk.AdvanceSteel.ConstructionTypes.eUIErrorCodes.eNoError
        ' The first selection is filtered to beams; only its first element is used as the column.
        column = UI.SelectObjects(Autodesk.AdvanceSteel.ConstructionTypes.eFilterType.kBeam, errorCode)
        If errorCode = Autodesk.AdvanceSteel.ConstructionTypes.eUIErrorCodes.eCancel Or errorCode = Autodesk.AdvanceSteel.ConstructionTypes.eUIErrorCodes.eRTCancel Then
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190060))           ' 'Selection cancelled'
        End If

        errorCode = Autodesk.AdvanceSteel.ConstructionTypes.eUIErrorCodes.eNoError
        ' The second selection is filtered to base plates; only its first element is used.
        plate = UI.SelectObjects(Autodesk.AdvanceSteel.ConstructionTypes.eFilterType.kPlateBase, errorCode)
        If errorCode = Autodesk.AdvanceSteel.ConstructionTypes.eUIErrorCodes.eCancel Or errorCode = Autodesk.AdvanceSteel.ConstructionTypes.eUIErrorCodes.eRTCancel Then
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190060))           ' 'Selection cancelled'
        End If

        ' Input order matters: CreateObjects reads element 0 as the column and element 1 as the
        ' plate.
        inputList = New FilerObject() {column(0), plate(0)}
        If inputList.Count = 2 Then
            ' CType to StraightBeam throws if the selected beam is of another beam type, and that
            ' ends Query.
            m_sColumnName = CType(column(0), StraightBeam).ProfName.ToString
            ' Stored so loadDefaultValues can match it against the BaseThick column of the rule
            ' table.
            m_dBasePlateThickness = CType(plate(0), PlateBase).Thickness()
            ' Opens the joint this rule belongs to, using the id the framework assigned through
            ' JointId.
            Dim joint As IJoint = DatabaseManager.Open(JointId)
            m_bIssNewValue = True
            If Not IsNothing(joint) Then
                ' Gives one type flag per input; with two inputs this yields {1, 1}.
                Dim types() As Integer = Enumerable.Repeat(1, inputList.Count).ToArray
                joint.SetInputObjects(inputList, types)
            End If
        Else : Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190046))           ' 'Number of objects selected is incorrect'
        End If

        ' Called last, so the parameters it loads replace anything set before and depend on the
        ' column name and thickness read above.
        loadDefaultValues()

    End Sub

    ''' <summary>
    ''' Writes version 1 followed by every parameter. The keys must match those in Load and the
    ''' dialog property names in GetRulePages, or the value is lost between sessions.
    ''' </summary>
    Public Sub Save(ByVal Filer As Autodesk.AdvanceSteel.ConstructionTypes.IFiler) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.Save

        ' Load treats any lower version as old data and upgrades it.
        Filer.WriteVersion(1)

        ' The column name and plate thickness are saved too, although CreateObjects reads them
        ' again from the inputs.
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
        ' The thread note string is stored under the key ThreadLength1, which is also the name its
        ' dialog text box uses.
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
        ' The casing profile is stored under the key BarCasing.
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
    ''' Reads each parameter back by key, so the order need not match Save, but each key must exist
    ''' in the stored data.
    ''' </summary>
    Public Sub Load(ByVal Filer As IFiler) Implements IRule.Load

        ' Sets a shared joint name in Common, which its helpers can read while this rule is
        ' active.
        Common.JOINTNAME = "HDBoltCageU"

        ' bOldVersion is True for data saved before version 1, which the block at the end upgrades.
        Dim bOldVersion As Boolean = (Filer.ReadVersion() < 1)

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
        ' DirectCast needs the stored item to be a String or Nothing; any other type throws
        ' InvalidCastException, whereas the Convert calls around it change the type.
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
        ' For data saved before version 1, the options that have no dialog control are
        ' forced off, and tie bar type 4, which CreateObjects has no case for, becomes 3.
        If bOldVersion Then
            ' Forces the U shape even if older data held another shape type.
            m_iBoltShapeType = eHDCreateType.U_Type
            m_iIgnoreInner = 0
            m_iBoltArranger = 0
            m_iLowPlateType = 0
            m_iBarCase = 0
            m_iWasherPlates = 0
            If m_iTieBarType = 4 Then
                m_iTieBarType = 3
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds four dialog pages. Each control's property name must equal a Filer key so the dialog
    ''' edits the matching field. The id numbers are text and bitmap resource ids read from the
    ''' product's resource tables.
    ''' </summary>
    Public Sub GetRulePages(ByVal Builder As Autodesk.AdvanceSteel.ConstructionTypes.IRuleUIBuilder) Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.GetRulePages

        Builder.SheetPromptId = 190250 ' %1 Dialog
        Builder.FirstPageBitmapIdx = 190026 ' Bitmap=

        ' Uses the small sheet size for all pages.
        Builder.SheetDimension = Autodesk.AdvanceSteel.ConstructionTypes.IRuleUIBuilder.eSheetDimension.eSmall

        ' BuildRulePage returns the page id that the Add calls below attach their controls to.
        Dim rulePageID = Builder.BuildRulePage(190265, -1, 190025)   ' 'Bolts Setup', 'Bolt Config'

        ' The custom selector lists the rows of the RULE_HDBoltCage_BoltConfig table, and the
        ' chosen Key is what CreateObjects looks up.
        Builder.AddSelectorCustom(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190270), "BoltConfig", "RULE_HDBoltCage_BoltConfig")

        ' Grid spacing and count controls: CentersDX, CentersNY and CentersDY appear here, but
        ' CentersNX has no control, so it keeps the value from Load or the defaults.
        Builder.AddTextBox(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190271), "CentersDX", GetType(Double), eUnitType.kDistance)
        Builder.AddTextBox(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190272), "CentersNY", GetType(Integer))
        Builder.AddTextBox(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190273), "CentersDY", GetType(Double), eUnitType.kDistance)
        ' Rotation is entered as an angle; CreateObjects converts it from degrees to radians.
        Builder.AddTextBox(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190274), "Rotation", GetType(Double), eUnitType.kAngle)
        Builder.AddTextBox(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190275), "XOffset", GetType(Double), eUnitType.kDistance)
        Builder.AddTextBox(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190276), "YOffset", GetType(Double), eUnitType.kDistance)

        rulePageID = Builder.BuildRulePage(190266, -1, 190012)
        ' The chosen projection origin decides, in CreateObjects, whether the nut-and-washer
        ' height is computed and whether it is added to the projection.
        Builder.AddSelectorCustom(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190280), "ProjectionOrigin", "RULE_HDBoltCage_ProjectionOrigin")
        Builder.AddTextBox(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190281), "Projection1", GetType(Double), eUnitType.kDistance)
        Builder.AddTextBox(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190282), "GroutThickness", GetType(Double), eUnitType.kDistance)
        Builder.AddTextBox(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190283), "Embedment", GetType(Double), eUnitType.kDistance)
        Builder.AddTextBox(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190284), "ThreadLength1", GetType(String))

        rulePageID = Builder.BuildRulePage(190267, -1, 190013)
        ' Above and below fixtures share one table, so both selectors offer the same choices.
        Builder.AddSelectorCustom(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190285), "PlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190286), "PlateFixBelow", "RULE_HDBoltCage_PlateFixture")


        rulePageID = Builder.BuildRulePage(190268, -1, 190014)
        ' The one allowed shape name is passed to Common to restrict which profiles the tie bar
        ' selector offers.
        Dim allowedName As New List(Of String)
        allowedName.Add("D")
        ' The chosen value becomes m_iTieBarType; CreateObjects acts on values 1, 2 and 3 and does
        ' nothing for 0.
        Builder.AddSelectorCustom(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190287), "TieBarType", "RULE_HDBoltCage_TieBarTypes")
        Builder.AddSelector(rulePageID, Autodesk.AdvanceSteel.ConstructionTypes.IRuleUIBuilder.eSelectorType.selectorProfile, AstCrtlDb.Instance.readUPS_PRP(190288), "TieBarProfile", Common.GetJointsGUIAllowedShapeRestriction("HDBoltCage", "TieBarProfile", allowedName))
        ' Free text that CreateObjects turns into a list of layer spacings through GetSpacings.
        Builder.AddTextBox(rulePageID, AstCrtlDb.Instance.readUPS_PRP(190289), "TieBarCenters", GetType(String))
    End Sub

    ''' <summary>
    ''' Builds the model objects from the two joint inputs and the current parameters, gathering
    ''' each one in createdObjects and passing that list to the joint at the end.
    ''' </summary>
    Public Sub CreateObjects() Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.CreateObjects
        ' Stays True, so the per-group weld branch below runs whenever no tie bars were created.
        Dim bWeldPerGroup = True
        'Hier finden alle Anweisungen fuer die Erzeugung von Modell-Elementen statt 

        Dim joint As IJoint = TryCast(DatabaseManager.Open(JointId), IJoint)   'Zugriff auf die aktuellen Daten des Joints    
        Dim inputList As IEnumerable(Of FilerObject) =
            joint.InputObjects                                                  ' Liste von Input objekts
        ' Running object index passed to CreateNutsWasher for every bolt group, above and below,
        ' so numbering continues across groups.
        Dim iObjectIndex As Integer = 0
        ' Passed to every CreateWeldAt call to receive its construction result.
        Dim nConstructionResult As Integer = 0
        Dim createdObjects As New List(Of CreatedObjectInformation)


        ' Any exception inside, including First finding no row, ends creation with a message; objects
        ' gathered so far are still handed to the joint below.
        Try
            ' Nothing is built unless exactly two inputs are present.
            If inputList.Count = 2 Then

                Dim fColumn As FilerObject = inputList.ElementAt(0)                 ' Liste von Input objekts
                Dim fPlate As FilerObject = inputList.ElementAt(1)                  ' Liste von Input objekts

                If Not fColumn Is Nothing AndAlso Not fPlate Is Nothing Then
                    ' Hole die Key Werte fuer die parameter
                    Dim MyBoltConfigData = From myRow In Common.GetDatabaseData("RULE_HDBoltCage_BoltConfig")
                                           Where myRow.Field(Of Integer)("Key") = m_iBoltConfig
                                           Select myRow
                    ' First throws InvalidOperationException when no row has the stored BoltConfig
                    ' key; the Catch then ends creation with a message.
                    Dim MyBoltConfig As DataRow = MyBoltConfigData.First

                    Dim MyNutData As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Nut")
                    Dim MyWasherData As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Washer")
                    ' The plate fixture table together with the nut and washer tables gives the
                    ' sizes CreateNutsWasher and GetNutsWasherHeight need.
                    Dim MyPlateFixData As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_PlateFixture")
                    Dim MyPlateConfigData = From myRow In Common.GetDatabaseData("RULE_HDBoltCage_PlateConfig")
                                            Where myRow.Field(Of Integer)("Key") = m_iLowPlateType
                                            Select myRow
                    ' As above, First throws when m_iLowPlateType has no row in the plate config
                    ' table, and creation stops.
                    Dim MyPlateConfig As DataRow = MyPlateConfigData.First

                    ' Height of the nut and washer stack above the plate; it is left at 0.0 when
                    ' the projection origin is eNoBasePlateLowerNutFixing.
                    Dim dAdjustProjectionUBP As Double = 0.0

                    'Get washer nuts height
                    dAdjustProjectionUBP = If(m_iProjectOrigin <> eHDProjectionType.eNoBasePlateLowerNutFixing, Common.GetNutsWasherHeight(m_iPlateFixtureAbove, MyPlateFixData, MyNutData, MyWasherData), 0.0)

                    'Get spacings

                    Dim lTieBarSpacings As List(Of Double) = GetSpacings(m_sTieBarCenters)
                    ' The low plate centers string is parsed the same way as the tie bar centers.
                    Dim lWasherSpacings As List(Of Double) = GetSpacings(m_sLowPlateFixCenters)

                    ' Overwrites the saved bolt profile with the one from the chosen config row,
                    ' so the next Save stores the profile actually used.
                    m_sBoltProfile = MyBoltConfig.Item("BoltProfile").ToString
                    Dim sBoltMaterial As String = MyBoltConfig.Item("BoltMaterial").ToString
                    ' TryCast gives Nothing for a wrong input type; the member access just after
                    ' then throws and is caught.
                    Dim oColumn As StraightBeam = TryCast(fColumn, StraightBeam)
                    Dim oPlate As Plate = TryCast(fPlate, Plate)
                    Dim iColPlateIntersectIndex As Integer = 0

                    ' Refreshes name and thickness from the current inputs in case the column or
                    ' plate changed after Query.
                    m_sColumnName = oColumn.ProfName.ToString
                    m_dBasePlateThickness = oPlate.Thickness


                    'with baseplate, find the lowest point on the column
                    Dim oPlateSubRay As New IntersectionRay(oPlate, eBodyContext.kNormal, 500, 500)

                    ' Casts a ray from the column start toward its end against the plate body. If
                    ' there is no hit, no cage and no welds are created, and only an empty list
                    ' reaches the joint.
                    If oPlateSubRay.IntersectWith(oColumn.GetPointAtStart, GetVectorBetweenPoints(oColumn.GetPointAtStart, oColumn.GetPointAtEnd), iColPlateIntersectIndex) Then
                        ' The lowest hit point becomes the cage's reference point, so the cage
                        ' starts from the plate underside that the column meets.
                        Dim pLowestPoint As Point3d = oPlateSubRay.GetLowestZPoint
                        'Create the HD bolt cage
                        Dim HDCage As HDCreator
                        ' Shape type and projection origin are converted to the enums HDCreator
                        ' expects; the lowest point sets its position.
                        HDCage = New HDCreator(CType(m_iBoltShapeType, Enums.eHDCreateType), CType(m_iProjectOrigin, Enums.eHDProjectionType), pLowestPoint)
                        'Get column end to set the vectors for the cage
                        Dim iColEndPlate As eEnd = eEnd.kBoth
                        ' Passed so the call can set iColEndPlate to the column end nearest the
                        ' lowest point.
                        GetCloesetEndPoint(oColumn, pLowestPoint, iColEndPlate)
                        'Define insertion vectors
                        Dim CageVectors As Matrix3d = Nothing

                        ' Uses the column's physical coordinate system at the matched end as the
                        ' cage axes; if iColEndPlate is left at kBoth, CageVectors stays Nothing.
                        Select Case iColEndPlate
                            Case eEnd.kStart
                                CageVectors = oColumn.PhysCSStart
                            Case eEnd.kEnd
                                CageVectors = oColumn.PhysCSEnd
                        End Select

                        HDCage.SetInsertVectors(CageVectors)
                        HDCage.BasePlateThickness = oPlate.Thickness
                        ' m_dRotation is held in degrees; for example 90 becomes about 1.5708
                        ' radians here.
                        HDCage.Rotation_Rad = DegreesToRadians(m_dRotation)
                        HDCage.SetOffset(m_dXOffset, m_dYOffset)

                        'Set the radius
                        Select Case Convert.ToInt32(MyBoltConfig("RadiusType"))
                            ' With a constant radius type, the row's Radius value is used as it
                            ' stands; a RadiusType matching neither case leaves Radius unset.
                            Case HDCreator.eRadiusType.Constant
                                HDCage.Radius = Convert.ToDouble(MyBoltConfig("Radius"))
                            ' With the formula type, the Radius column holds a formula string that
                            ' is evaluated against the bolt profile.
                            Case HDCreator.eRadiusType.FromFormula
                                'Interpret formula to get the right radius.
                                HDCage.Radius = GetDiameterFromFormula(MyBoltConfig("Radius").ToString, m_sBoltProfile)
                        End Select

                        ' Grid of m_iCentersNX by m_iCentersNY bolts, spaced DX and DY apart.
                        HDCage.SetSpacing(m_dCentersDX, m_dCentersDY, m_iCentersNX, m_iCentersNY)
                        HDCage.SetItemNote = m_sThreadNote

                        ' The nut-and-washer height is added to the plate thickness only for
                        ' Proj_TON. For example, a 20 plate with a 25 stack gives 45 there, and 20
                        ' for every other origin.
                        HDCage.ProjectionFromUBP = Common.GetProjectionFromUBP(CType(m_iProjectOrigin, Enums.eHDProjectionType), m_dProjection1, oPlate.Thickness + If(m_iProjectOrigin = eHDProjectionType.Proj_TON, dAdjustProjectionUBP, 0), m_dGrout)
                        ' Grout is added so that embedment, entered as depth below the grout, is
                        ' measured from the plate underside like the projection.
                        HDCage.EmbedmentFromUBP = m_dEmbedment + m_dGrout
                        HDCage.BarProfile = m_sBoltProfile
                        HDCage.Material = sBoltMaterial
                        ' Converts through Int16 to Boolean, so any nonzero value means inner
                        ' bolts are ignored.
                        HDCage.IgnoreInnerBolts = Convert.ToBoolean(Convert.ToInt16(m_iIgnoreInner))  'Inner Bolts
                        HDCage.SetCageShape = Enums.eCageShape.CageRectangular

                        'Create the HD bolt cage
                        Dim MyParts As New List(Of FilerObject)
                        ' Filled by HDCage.Create with the bent bars it makes.
                        Dim allAnchorBolts As New List(Of PolyBeam)

                        ' Stays True unless a tie bar type from 1 to 3 actually produces bars; it
                        ' then picks the weld layout below.
                        Dim bNoTieBars As Boolean = True
                        ' When Create returns False, no nuts, washers or tie bars are made, but
                        ' the weld step below still runs.
                        If HDCage.Create(allAnchorBolts) Then
                            'Add the newily created objects to input
                            Dim index As Integer = 0
                            For Each singleBolt As PolyBeam In allAnchorBolts
                                MyParts.Add(singleBolt)
                                ' Each bar is registered under the Anchor_Bolt role, numbered 0,
                                ' 1, 2 and so on in creation order.
                                FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(singleBolt, createdObjects, "Anchor_Bolt", index)
                                index = index + 1
                            Next

                            ' p_CreatedBolts groups the bars; each group supplies its own upper
                            ' and lower points for fixtures.
                            For Each oBoltGroup As BoltGroup In HDCage.p_CreatedBolts
                                'Place the nut and washers above and/or below the base plate
                                If m_iPlateFixtureAbove > 0 Then
                                    Dim NutWShlist As New List(Of FilerObject)
                                    ' A fixture value of 0 means none; any positive value selects
                                    ' the row used for the nut and washer stack at the group's
                                    ' upper points, placed with the cage's insert matrix.
                                    CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureAbove, eHDCageSide.Above, oBoltGroup.GetUpperPoints, HDCage.InsertMatrix, MyPlateFixData, MyNutData, MyWasherData, createdObjects, iObjectIndex, NutWShlist)
                                    If NutWShlist.Count > 0 Then
                                        MyParts.AddRange(NutWShlist)
                                        ' The fixtures are also given to the group, so
                                        ' GetBoltGroupObjects can include them in the per-group
                                        ' weld.
                                        oBoltGroup.AddParts = NutWShlist
                                    End If
                                End If
                                If m_iPlateFixtureBelow > 0 Then
                                    Dim NutWShlist As New List(Of FilerObject)
                                    ' Same as above but at the group's lower points, on the side
                                    ' below the plate.
                                    CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureBelow, eHDCageSide.Below, oBoltGroup.GetLowerPoints, HDCage.InsertMatrix, MyPlateFixData, MyNutData, MyWasherData, createdObjects, iObjectIndex, NutWShlist)
                                    If NutWShlist.Count > 0 Then
                                        MyParts.AddRange(NutWShlist)
                                        oBoltGroup.AddParts = NutWShlist
                                    End If
                                End If
                            Next

                            ' Tie bar layers go downward: each spacing is subtracted from the
                            ' running offset.
                            Dim OffsetFromPlate As Double = 0
                            Dim index2 As Integer = 0

                            'Add the tie bars
                            Dim dBoltH1 As Double = ProfilesManager.GetProfileType(New ProfileName(m_sBoltProfile)).GetDSTVValues.H1 'Bar diameter
                            ' H1 of each round profile is used as its diameter. Both are read
                            ' before the loop, so an unresolved profile name throws even when the
                            ' tie bar type is 0.
                            Dim dBarH1 As Double = ProfilesManager.GetProfileType(New ProfileName(m_sTieBarProfile)).GetDSTVValues.H1 'Tie bar diameter

                            ' Spacings are cumulative; if GetSpacings returns 100 and 200, layers
                            ' sit at offsets -100 and -300.
                            For Each dSpacing As Double In lTieBarSpacings
                                OffsetFromPlate = OffsetFromPlate - dSpacing
                                Dim LayerCentre As Point3d = Nothing
                                ' Returns the bolt positions at that depth and sets LayerCentre.
                                Dim BarPoints As List(Of Point3d) = HDCage.GetPointsAtOffset(OffsetFromPlate, LayerCentre)
                                ' A single row or column of bolts gives an open run of bars; a
                                ' grid of at least 2 by 2 gives a closed loop.
                                Dim bCloseLoop As Boolean = If(m_iCentersNX = 1 Or m_iCentersNY = 1, False, True)
                                If BarPoints.Count > 0 Then
                                    ' Orders the points around the perimeter so consecutive bars
                                    ' join neighbouring bolts.
                                    Dim sortedBP As List(Of Point3d) = GetPointsSortedForPerimeter(BarPoints)
                                    Select Case m_iTieBarType
                                        Case 0
                                            'no action
                                        Case 1  'Diamond
                                            ' Bars are offset by half the bolt diameter plus half
                                            ' the bar diameter on each side. For a 20 bolt and a
                                            ' 10 bar this is 15 and -15. Diamond also passes half
                                            ' the bolt diameter as an extra distance, 10 in that
                                            ' example.
                                            Dim DiamondBars As List(Of FilerObject) = Common.CreateTieBars(m_sTieBarProfile, sortedBP, dBoltH1 / 2 + dBarH1 / 2, -(dBoltH1 / 2 + dBarH1 / 2), bCloseLoop, True, dBoltH1 / 2, createdObjects, index2, False, Nothing)
                                            MyParts.AddRange(DiamondBars)
                                            bNoTieBars = False
                                        Case 2  'On bolts
                                            ' Same offsets as Diamond, with the extra distance set
                                            ' to 0.
                                            Dim OnboltsBars As List(Of FilerObject) = Common.CreateTieBars(m_sTieBarProfile, sortedBP, dBoltH1 / 2 + dBarH1 / 2, -(dBoltH1 / 2 + dBarH1 / 2), bCloseLoop, True, 0, createdObjects, index2, False, Nothing)
                                            MyParts.AddRange(OnboltsBars)
                                            bNoTieBars = False
                                        Case 3  'Off bolts
                                            ' Same offsets, but the flag passed True by types 1
                                            ' and 2 is passed False here.
                                            Dim allTieBars As List(Of FilerObject) = Common.CreateTieBars(m_sTieBarProfile, sortedBP, dBoltH1 / 2 + dBarH1 / 2, -(dBoltH1 / 2 + dBarH1 / 2), bCloseLoop, False, 0, createdObjects, index2, False, Nothing)
                                            MyParts.AddRange(allTieBars)
                                            bNoTieBars = False
                                    End Select
                                End If
                            Next
                        End If

                        ' Weld layout: with no lower nut fixing, the plate joins the parts and one
                        ' weld at the cage origin links them all.
                        If m_iProjectOrigin = eHDProjectionType.eNoBasePlateLowerNutFixing Then
                            'Create the linking weld between the plate and anchor bolts.
                            MyParts.Add(oPlate)
                            ' The plate is added to MyParts just before this call so the weld
                            ' includes it.
                            CreateWeldAt(createdObjects, 9, 6, MyParts.ToArray, HDCage.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, nConstructionResult)
                        ElseIf bNoTieBars Then
                            'Apply weld at bolt groups
                            If bNoTieBars = bWeldPerGroup Then
                                ' Without tie bars, each bolt group is welded on its own at the
                                ' group's weld point. bWeldPerGroup is always True, so the inner
                                ' test passes whenever this branch is reached.
                                For Each group As BoltGroup In HDCage.p_CreatedBolts
                                    CreateWeldAt(createdObjects, 22, 3, group.GetBoltGroupObjects.ToArray, group.WeldPoint, Vector3d.kXAxis, Vector3d.kYAxis, nConstructionResult)
                                Next
                            End If
                        Else
                            ' With tie bars, one weld covers the bolts, fixtures and bars at the
                            ' cage origin.
                            CreateWeldAt(createdObjects, 22, 3, MyParts.ToArray, HDCage.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, nConstructionResult)
                        End If
                    End If

                End If

            End If

        Catch ex As Exception
            ' Any failure in the steps above, including a missing table row or a failed cast, ends
            ' here with only a message.
            AcadToolFunctions.PrintMessage("Error/Exception Create Objects - " & ex.Message, True)
        End Try

        ' The True argument is passed together with whatever createdObjects holds, whether full,
        ' partial or empty.
        joint.SetCreatedObjects(createdObjects, True)

    End Sub
    Public Function GetTableName() As String Implements IRule.GetTableName
        ' Same rule table that loadDefaultValues reads by its short name.
        Return "AstorRules.RULE_HDBoltCage_1"
    End Function
    ''' <summary>
    ''' Set by the framework; Query and CreateObjects use it to open their joint.
    ''' </summary>
    Public Property JointId() As ObjectId Implements Autodesk.AdvanceSteel.ConstructionTypes.IRule.JointId
        Get
            Return mJointID
        End Get
        Set(ByVal value As ObjectId)
            mJointID = value
        End Set
    End Property

    ''' <summary>
    ''' Looks for a rule table row that matches the current column and plate thickness, then for a
    ''' row marked Default, and if neither is found, or any step throws, sets fixed defaults.
    ''' </summary>
    Private Sub loadDefaultValues()
        Dim sShapesettingsLoaded As Boolean = False 'If values are not loaded via shapesettings set them to defaults
        ' Load rule from shapesettings table

        Try
            ' When the table is missing, nothing here runs and the fixed defaults below apply.
            If AstorRules.Instance.TableExist("RULE_HDBoltCage_1") Then

                Dim ruleTable As DataTable = AstorRules.Instance.ReadTable("RULE_HDBoltCage_1")
                Dim mySettingRow As DataRow = Nothing
                ' Starts as a resource text but is replaced by each row's Comment in the loop, so
                ' on a match it holds that row's comment.
                Dim InfoStr As String = AstCrtlDb.Instance.readGUI_PRP(190072)

                ' Rows are checked in table order and the first match wins.
                For i As Integer = 0 To ruleTable.Rows.Count - 1
                    Dim MyRuleRow As DataRow = ruleTable.Rows(i)
                    Dim StrColumnName As String = MyRuleRow.Item("ColumnName").ToString
                    Dim StrBaseThick As String = MyRuleRow.Item("BaseThick").ToString
                    InfoStr = MyRuleRow.Item("Comment").ToString
                    ' Removes % from the column pattern. For example, a row with ABC% becomes ABC
                    ' and matches any column name containing ABC.
                    StrColumnName = StrColumnName.Replace("%", "")

                    ' An empty pattern is replaced by the current name, which always contains
                    ' itself, so the row matches any column.
                    If StrColumnName = "" Then StrColumnName = m_sColumnName
                    ' % in BaseThick matches any thickness.
                    If StrBaseThick = "%" Then StrBaseThick = m_dBasePlateThickness.ToString
                    ' Thickness is compared as text from Double.ToString, so 20.0 stored as 20
                    ' matches a row value 20 but not 20.0.
                    If m_sColumnName.Contains(StrColumnName) AndAlso StrBaseThick = m_dBasePlateThickness.ToString Then
                        mySettingRow = MyRuleRow
                        sShapesettingsLoaded = True
                        Exit For
                    End If

                Next

                ' Prints the matched row's comment after its values have been loaded.
                If sShapesettingsLoaded Then
                    LoadValuesFromRow(mySettingRow)
                    AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190069) & " - " & InfoStr, True)
                Else
                    ' Only an exact Default, default or DEFAULT comment qualifies; if several rows
                    ' do, the first returned is used.
                    Dim rows As DataRow() = ruleTable.[Select]("Comment = 'Default' OR Comment = 'default' OR Comment = 'DEFAULT'")

                    If rows.Length > 0 Then
                        Dim firstRow As DataRow = rows(0)
                        LoadValuesFromRow(firstRow)
                        sShapesettingsLoaded = True
                        AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190070), True)

                    End If

                End If

            End If
        Catch ex As Exception
            ' Any exception, such as a missing column in a row, discards what was loaded and falls
            ' through to the fixed defaults.
            sShapesettingsLoaded = False
            AcadToolFunctions.PrintMessage("Error/Exception Load Defaults", True)

        End Try
        ' Rotation and the X and Y offsets are set neither here nor in LoadValuesFromRow, so they
        ' keep their current values, which are 0.0 on a new instance.
        If Not sShapesettingsLoaded Then
            m_iInsertPlane = 0
            ' Key 1 must exist in the bolt config table, or CreateObjects stops at its First
            ' lookup.
            m_iBoltConfig = 1
            m_iBoltShapeType = eHDCreateType.U_Type
            m_iBoltArranger = 0
            ' Distances below are in the model's base length units.
            m_iProjectOrigin = eHDProjectionType.Proj_USBP
            m_dProjection1 = 50
            m_dProjection2 = 150
            m_dProjection3 = 100
            m_dGrout = 30
            m_dEmbedment = 300
            m_sThreadNote = ""
            m_sBoltProfile = "NZS_Round#@§@#RMS20"
            m_dCentersDX = 200
            m_dCentersDY = 300
            ' Two by two bolts makes a closed tie bar loop when tie bars are enabled.
            m_iCentersNX = 2
            m_iCentersNY = 2
            m_iIgnoreInner = 0
            ' Type 0 means no tie bars are created.
            m_iTieBarType = 0
            m_sTieBarProfile = "NZS_Round#@§@#RMS10"
            ' Tie bar and washer spacing defaults come from unit-aware helpers, not from a fixed
            ' number.
            m_sTieBarCenters = LoadSpacingDefaultsTBBasedOnUnits()
            m_iWasherPlates = 0
            m_dWasherThickness = 5
            m_dWasherWidth = 100
            m_sWasherPlateCenters = LoadSpacingDefaultsWBasedOnUnits()
            m_iWasherPlateFixtureAbove = 0
            m_iWasherPlateFixtureBelow = 0
            m_iBarCase = 0
            m_sCasingProfile = "AS-NZS CHS - CF C250#@§@#CHS 33.7x4.0"
            m_iPlateFixtureAbove = 0
            m_iPlateFixtureBelow = 0
            m_iLowPlateType = 0
            m_iLowPlateFixtureAbove = 0
            m_iLowPlateFixtureBelow = 0
            m_sLowPlateFixCenters = LoadSpacingDefaultsWBasedOnUnits()
            ' Reports that the fixed defaults were used.
            AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190071), True)

        End If

    End Sub
    ''' <summary>
    ''' Copies every dialog parameter from a rule table row, using column names equal to the Filer
    ''' keys. It leaves the column name, plate thickness, rotation and offsets unchanged. A missing
    ''' column throws ArgumentException, which the caller catches.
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
        ' ToString turns a null database value into text instead of throwing, unlike the Convert
        ' calls on numeric columns.
        m_sThreadNote = MyDataRow.Item("ThreadLength1").ToString
        ' Only a starting value: CreateObjects replaces it with the profile from the chosen bolt
        ' config row.
        m_sBoltProfile = MyDataRow.Item("BoltProfile").ToString
        m_dCentersDX = Convert.ToDouble(MyDataRow.Item("CentersDX"))
        m_dCentersDY = Convert.ToDouble(MyDataRow.Item("CentersDY"))
        m_iCentersNX = Convert.ToInt32(MyDataRow.Item("CentersNX"))
        m_iCentersNY = Convert.ToInt32(MyDataRow.Item("CentersNY"))
        m_iIgnoreInner = Convert.ToInt32(MyDataRow.Item("IgnoreInner"))
        m_iTieBarType = Convert.ToInt32(MyDataRow.Item("TieBarType"))
        m_sTieBarProfile = MyDataRow.Item("TieBarProfile").ToString
        m_sTieBarCenters = MyDataRow.Item("TieBarCenters").ToString
        m_iWasherPlates = Convert.ToInt32(MyDataRow.Item("WasherPlates"))
        m_dWasherThickness = Convert.ToDouble(MyDataRow.Item("WasherThickness"))
        m_dWasherWidth = Convert.ToDouble(MyDataRow.Item("WasherWidth"))
        m_sWasherPlateCenters = MyDataRow.Item("WasherPlateCenters").ToString
        m_iWasherPlateFixtureAbove = Convert.ToInt32(MyDataRow.Item("WasherPlateFixAbove"))
        m_iWasherPlateFixtureBelow = Convert.ToInt32(MyDataRow.Item("WasherPlateFixBelow"))
        m_iBarCase = Convert.ToInt32(MyDataRow.Item("BarCase"))
        m_sCasingProfile = MyDataRow.Item("BarCasing").ToString
        m_iPlateFixtureAbove = Convert.ToInt32(MyDataRow.Item("PlateFixAbove"))
        m_iPlateFixtureBelow = Convert.ToInt32(MyDataRow.Item("PlateFixBelow"))
        m_iLowPlateType = Convert.ToInt32(MyDataRow.Item("LowPlateType"))
        m_iLowPlateFixtureAbove = Convert.ToInt32(MyDataRow.Item("LowPlateFixAbove"))
        m_iLowPlateFixtureBelow = Convert.ToInt32(MyDataRow.Item("LowPlateFixBelow"))
        m_sLowPlateFixCenters = MyDataRow.Item("LowPlateCenters").ToString

    End Sub

#Region "Properties"

    ' Profile properties:

    'User defined data
    Public m_sColumnName As String

    ''' <summary>
    ''' Compared as text with the BaseThick column when choosing a rule table row, and passed in
    ''' that text form by loadDefaultValues.
    ''' </summary>
    Public m_dBasePlateThickness As Double

    'Insert plane
    Public m_iInsertPlane As Integer

    'BoltConfig
    Public m_iBoltConfig As Integer

    ' internal
    'Bolt Shape Type
    Public m_iBoltShapeType As Integer

    ' internal
    'Bolts Arranger Type
    Public m_iBoltArranger As Integer

    'ProjectionOrigin
    Public m_iProjectOrigin As Integer

    'Projection1 Group
    Public m_dProjection1 As Double


    ' internal
    'Projection2 Group
    Public m_dProjection2 As Double

    ' internal
    'Projection3 Group
    Public m_dProjection3 As Double

    'Grout Thickness
    Public m_dGrout As Double

    'Embedment Group
    Public m_dEmbedment As Double

    'Thread Length1 group
    Public m_sThreadNote As String

    'Rotation
    Public m_dRotation As Double

    'XOffset
    Public m_dXOffset As Double
    'YOffset
    Public m_dYOffset As Double

    'Bolt Profile
    Public m_sBoltProfile As String

    'Centers DX - Spacing
    Public m_dCentersDX As Double
    'Centers DY - Spacing
    Public m_dCentersDY As Double
    'Centers NX - Spacing
    Public m_iCentersNX As Integer
    'Centers NY - Spacing
    Public m_iCentersNY As Integer
    'Ignore Inner - Spacing
    Public m_iIgnoreInner As Integer

    'Washer Plate
    Public m_iWasherPlates As Integer
    'Washer Thickness
    Public m_dWasherThickness As Double
    'Washer Width
    Public m_dWasherWidth As Double
    'Washer Plate Centers
    Public m_sWasherPlateCenters As String
    'Washer Plate Fixture above
    Public m_iWasherPlateFixtureAbove As Integer
    'Washer Plate Fixture below
    Public m_iWasherPlateFixtureBelow As Integer

    'Casing Profile
    Public m_sCasingProfile As String
    'Bar Case
    Public m_iBarCase As Integer

    'Tie Bar Profile
    Public m_sTieBarProfile As String
    'Tie Bar Centers
    Public m_sTieBarCenters As String
    'Bar Type
    Public m_iTieBarType As Integer
    'Plate Fixture above
    Public m_iPlateFixtureAbove As Integer
    'Plate Fixture below
    Public m_iPlateFixtureBelow As Integer

    'Lowest Plate on Bolts
    'Low Plate Type
    Public m_iLowPlateType As Integer
    'Low Plate Fixture Above
    Public m_iLowPlateFixtureAbove As Integer
    'Low Plate Fixture Below
    Public m_iLowPlateFixtureBelow As Integer
    'Plate Fixture Centers
    Public m_sLowPlateFixCenters As String

#End Region
End Class
