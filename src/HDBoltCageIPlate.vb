' Builds a rectangular cage of bolts at the point where a column's axis meets its base plate.
' Around the cage it can add nuts and washers, tie bars, lower plates, washer plates, casings and
' welds. Query takes the column and the plate from the user, stores them as the joint's inputs and
' fills every setting through loadDefaultValues. Save and Load move the same settings through the
' joint's filer under key names that GetRulePages also binds to dialog controls. CreateObjects
' rebuilds all geometry from those fields and the joint's inputs, then hands every created object
' to the joint.
Imports Autodesk.AdvanceSteel
Imports Autodesk.AdvanceSteel.Contours
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.DocumentManagement
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.CADLink
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.CADLink.Application
Imports Autodesk.AdvanceSteel.Geometry

''' <summary>
''' Every setting lives in a public field, so Query, Load, loadDefaultValues and the dialog pages
''' can fill them and Save and CreateObjects can read them. A new setting must be added in step to
''' the fields, the filer keys, the table columns read by LoadValuesFromRow, and the hard-coded
''' defaults.
''' </summary>
Public Class HDBoltCageIPlate
	Implements IRule
  ' variables for HDBoltCage column and base plate
	Dim mJointID As ObjectId = Nothing
	'
	Public m_sColumnName As String
	''' <summary>
	''' Set from the selected plate's thickness. loadDefaultValues compares it as text with each
	''' row's BaseThick, so the two formats must agree.
	''' </summary>
	Public m_dBasePlateThickness As Double
	''' <summary>
	''' Hold database values
	''' </summary>
	Public m_iInsertPlane As Integer ' X axis -> perpendicular to web, Z axis -> perpendicular to flange
	''' <summary>
	''' Key of the RULE_HDBoltCage_BoltConfig row that CreateObjects reads for the bolt profile,
	''' material, hole clearance and radius.
	''' </summary>
	Public m_iBoltConfig As Integer
	Public m_iBoltShapeType As Integer
	Public m_iBoltArranger As Integer
	'
	Public m_iProjectOrigin As Integer
	''' <summary>
	''' Projection1 feeds Common.GetProjectionFromUBP, Projection2 becomes the leg extension, and
	''' Projection3 becomes ProjectionOnFlatJ.
	''' </summary>
	Public m_dProjection1 As Double
	Public m_dProjection2 As Double
	Public m_dProjection3 As Double
	Public m_dGrout As Double
	''' <summary>
	''' Added to the grout thickness in CreateObjects to give the embedment measured from the upper
	''' base plate.
	''' </summary>
	Public m_dEmbedment As Double
	Public m_sThreadNote As String
	Public m_dRotation As Double
	Public m_dXOffset As Double
	Public m_dYOffset As Double
	Public m_sBoltProfile As String
	Public m_dCentersDX As Double
	Public m_dCentersDY As Double
	''' <summary>
	''' Column and row counts of the bolt grid. They also size the point groups for tie bars and for
	''' lower plate type 1.
	''' </summary>
	Public m_iCentersNX As Integer
	Public m_iCentersNY As Integer
	''' <summary>
	''' Nonzero skips the inner bolts and the inner tie bars.
	''' </summary>
	Public m_iIgnoreInner As Integer
	Public m_iWasherPlates As Integer
	Public m_dWasherThickness As Double
	Public m_dWasherWidth As Double
	Public m_sWasherPlateCenters As String
	Public m_iWasherPlateFixtureAbove As Integer
	Public m_iWasherPlateFixtureBelow As Integer
	Public m_sCasingProfile As String
	''' <summary>
	''' Nonzero sizes tie bar offsets from the casing profile instead of the bolt profile. It also
	''' adds casings, but only when washer plates are on.
	''' </summary>
	Public m_iBarCase As Integer
	Public m_sTieBarProfile As String
	Public m_sTieBarCenters As String
	''' <summary>
	''' 0 gives no tie bars, while 1, 2 and 3 pick the flags passed to Common.CreateTieBars. Load
	''' maps an old value of 4 to 3.
	''' </summary>
	Public m_iTieBarType As Integer
	Public m_iPlateFixtureAbove As Integer
	Public m_iPlateFixtureBelow As Integer
	'
	Public m_iLowPlateType As Integer
	Public m_iLowPlateFixtureAbove As Integer
	Public m_iLowPlateFixtureBelow As Integer
	''' <summary>
	''' Spacing text parsed by Strings.GetSpacings. Each value moves the next lower plate level
	''' further below the reference.
	''' </summary>
	Public m_sLowPlateFixCenters As String

	''' <summary>
	''' Get parameters for joint
	''' </summary>
	''' <param name="UI"></param>
	Public Sub Query(UI As IUI) Implements IRule.Query

		Dim seResult As eUIErrorCodes
		' Only the first selected beam is used as the column. Any further selection is ignored.
		Dim aoSelect As Autodesk.AdvanceSteel.CADAccess.FilerObject() = UI.SelectObjects(eFilterType.kBeam, seResult)
		If (seResult = eUIErrorCodes.eCancel OrElse seResult = eUIErrorCodes.eRTCancel) Then
			' Both cancel codes abort the command with a message read by id from the GUI property
			' table. Nothing is stored on the joint at that point.
			Throw New InvalidOperationException(DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190060))
		End If

		Dim seResultPl As eUIErrorCodes
		' Same pattern as the column pick, restricted to base plates. Only element 0 is taken.
		Dim anSelect As FilerObject() = UI.SelectObjects(eFilterType.kPlateBase, seResultPl)

		If (seResultPl = eUIErrorCodes.eCancel OrElse seResultPl = eUIErrorCodes.eRTCancel) Then
			Throw New InvalidOperationException(DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190060))
		End If
    'When the BasePlate and Columns are selected
    Dim QSelects As IEnumerable(Of FilerObject) = New FilerObject() {aoSelect(0), anSelect(0)}
		' The order is column first, plate second. CreateObjects reads its inputs back by that
		' position, so the order must not change.
		If QSelects.Count = 2 Then  'check if we selected only one Base Plate	and one column
			' Both values are captured before loadDefaultValues runs at the end of this method,
			' because the default-row matching compares against them.
			m_sColumnName = CType(aoSelect(0), Beam).ProfName.ToString
			m_dBasePlateThickness = CType(anSelect(0), Plate).Thickness

			'Set CDL inputs
			Dim nJoint As IJoint = TryCast(DatabaseManager.Open(JointId), IJoint)

      If IsNothing(nJoint) = False Then
        ' Enumerable.Repeat gives one weight of 1 per input, so for two inputs the array is {1,
        ' 1}. When the joint cannot be opened, the inputs are not stored, but the defaults are
        ' still loaded.
        nJoint.SetInputObjects(QSelects, (Enumerable.Repeat(1, QSelects.Count)).ToArray())
      End If
    Else
			' Error path with its own message id. When it is taken, loadDefaultValues is not
			' reached.
			Throw New InvalidOperationException(DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190046))
		End If
		'Load the data
		loadDefaultValues()

	End Sub
	''' <summary>
	''' Save joint parameters
	''' </summary>
	''' <param name="Filer"></param>
	Public Sub Save(Filer As Autodesk.AdvanceSteel.ConstructionTypes.IFiler) Implements IRule.Save

		' Write the version number before all other data
		'	if you need to add something new then increase the version number
		' 	and check in loadDefaultValues() if you still configure something when it's a degraded version
		Filer.WriteVersion(1)
		' Every key written here must match the key read in Load and the key bound in
		' GetRulePages. A renamed key leaves older saved joints with a value that cannot be found.
		Filer.WriteItem(m_sColumnName, "ColumnName")
		Filer.WriteItem(m_dBasePlateThickness, "BaseThick")

		' InsertPlane is kept in the saved data even though CreateObjects takes its axes from the
		' column end.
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
    ' The thread note is stored under the key ThreadLength1. The dialog text box binds to the same
    ' key.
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
    ' The casing profile uses the key BarCasing, which is also the name of its dialog selector and
    ' table column.
    Filer.WriteItem(m_sCasingProfile, "BarCasing")
    Filer.WriteItem(m_iBarCase, "BarCase")
    Filer.WriteItem(m_iPlateFixtureAbove, "PlateFixAbove")
    Filer.WriteItem(m_iPlateFixtureBelow, "PlateFixBelow")

    ' The lower plate settings are written last. They have no dialog control, so their values come
    ' from defaults, a table row or this saved data.
    Filer.WriteItem(m_iLowPlateType, "LowPlateType")
    Filer.WriteItem(m_iLowPlateFixtureAbove, "LowPlateFixAbove")
        Filer.WriteItem(m_iLowPlateFixtureBelow, "LowPlateFixBelow")
        Filer.WriteItem(m_sLowPlateFixCenters, "LowPlateCenters")
    End Sub
	''' <summary>
	''' Load joint parameters
	''' </summary>
	''' <param name="Filer"></param>
	Public Sub Load(Filer As Autodesk.AdvanceSteel.ConstructionTypes.IFiler) Implements IRule.Load
		' Becomes True only for data saved with a version below 1. The reset block after the reads
		' checks it.
		Dim bOldVersion As Boolean = False
		' A shared name that other code can read; it is set on every load of this rule.
		Common.JOINTNAME = "HDBoltCageIPlate"


		Dim retVersion As Integer = 0
		' Read before any item, mirroring Save, which writes the version first.
		retVersion = Filer.ReadVersion()
		bOldVersion = (retVersion < 1)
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
    ' DirectCast needs the stored item to already be a String. Nothing stays Nothing, and any
    ' other type throws.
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

    ' The reset runs only for data saved before version 1. It
    ' overrides the values just read from the filer: shape 1, arranger 0, low plate 0, and tie bar
    ' type 4 becomes 3.
    If bOldVersion = True Then
			m_iBoltShapeType = eHDCreateType.I_Type
			m_iBoltArranger = 0   'default -> Regular Arrangement
			m_iLowPlateType = 0   'default -> None
			If m_iTieBarType = 4 Then 'default -> both casing and bar
				m_iTieBarType = 3
			End If
		End If
	End Sub
	''' <summary>
	''' Setup GUI dialog pages
	''' </summary>
	''' <param name="Builder"></param>
	Public Sub GetRulePages(Builder As IRuleUIBuilder) Implements IRule.GetRulePages
		Dim newPageHandle2 As Integer
    ' Prompt and bitmap ids refer to resource entries. Controls below reach their fields only
    ' through the key strings, which must match the filer keys.
    Builder.SheetPromptId = 190253
    Builder.FirstPageBitmapIdx = 190029
    Builder.SheetDimension = IRuleUIBuilder.eSheetDimension.eSmall

    '-------------------Page 0------------------

    newPageHandle2 = Builder.BuildRulePage(190370, -1, 190025)
    ' The custom selector lists rows from the named database table. The chosen key lands in
    ' BoltConfig, which CreateObjects uses to look up the bolt data row.
    Builder.AddSelectorCustom(newPageHandle2, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190380), "BoltConfig", "RULE_HDBoltCage_BoltConfig")
    Builder.AddTextBox(newPageHandle2, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190381), "CentersDX", GetType(Double), DotNetRoots.Units.Unit.eUnitType.kDistance)
    Builder.AddTextBox(newPageHandle2, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190382), "CentersDY", GetType(Double), DotNetRoots.Units.Unit.eUnitType.kDistance)
    ' Integer boxes for the grid counts. CreateObjects uses these counts to group points, so they
    ' must agree with the number of bolts the cage produces.
    Builder.AddTextBox(newPageHandle2, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190383), "CentersNX", GetType(Integer))
    Builder.AddTextBox(newPageHandle2, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190384), "CentersNY", GetType(Integer))
    ' The angle is entered in angle units and stored in degrees, then converted to radians in
    ' CreateObjects.
    Builder.AddTextBox(newPageHandle2, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190385), "Rotation", GetType(Double), DotNetRoots.Units.Unit.eUnitType.kAngle)
    Builder.AddTextBox(newPageHandle2, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190386), "XOffset", GetType(Double), DotNetRoots.Units.Unit.eUnitType.kDistance)
    Builder.AddTextBox(newPageHandle2, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190387), "YOffset", GetType(Double), DotNetRoots.Units.Unit.eUnitType.kDistance)
    ' The checkbox is stored as an integer, where nonzero means skip the inner bolts.
    Builder.AddCheckBox(newPageHandle2, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190388), "IgnoreInner")
    '-------------------Page 1------------------
    Dim newPageHandle0 As Integer

    newPageHandle0 = Builder.BuildRulePage(190371, -1, 190012)
    ' Projection and embedment page. Only Projection1 is editable here; Projection2 and
    ' Projection3 keep their loaded values.
    Builder.AddSelectorCustom(newPageHandle0, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190395), "ProjectionOrigin", "RULE_HDBoltCage_ProjectionOrigin")
    Builder.AddTextBox(newPageHandle0, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190396), "Projection1", GetType(Double), DotNetRoots.Units.Unit.eUnitType.kDistance)
    Builder.AddTextBox(newPageHandle0, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190397), "GroutThickness", GetType(Double), DotNetRoots.Units.Unit.eUnitType.kDistance)
    Builder.AddTextBox(newPageHandle0, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190398), "Embedment", GetType(Double), DotNetRoots.Units.Unit.eUnitType.kDistance)
    ' Free text, passed unchanged to the cage as the item note.
    Builder.AddTextBox(newPageHandle0, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190399), "ThreadLength1", GetType(String))
    '----------------------------------------------------
    Dim newPageHandle1 As Integer
    newPageHandle1 = Builder.BuildRulePage(190372, -1, 190013)
    ' Both selectors read the same fixture table, so above and below offer the same choices. A key
    ' of 0 creates no nuts or washers.
    Builder.AddSelectorCustom(newPageHandle1, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190401), "PlateFixAbove", "RULE_HDBoltCage_PlateFixture")
    Builder.AddSelectorCustom(newPageHandle1, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190402), "PlateFixBelow", "RULE_HDBoltCage_PlateFixture")
    '----------------------------------------------------

    Dim newPageHandle4 As Integer
    newPageHandle4 = Builder.BuildRulePage(190373, -1, 190014)

    Dim allowedProfilesTB As New List(Of String)
    allowedProfilesTB.Add("D") ' D is used to define all cylindrical profiles
    Builder.AddSelectorCustom(newPageHandle4, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190403), "TieBarType", "RULE_HDBoltCage_TieBarTypes")
    ' The shape restriction is looked up under HDBoltCage and TieBarProfile, with the D list as
    ' the allowed set.
    Builder.AddSelector(newPageHandle4, IRuleUIBuilder.eSelectorType.selectorProfile, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190404), "TieBarProfile", Common.GetJointsGUIAllowedShapeRestriction("HDBoltCage", "TieBarProfile", allowedProfilesTB))
    Builder.AddTextBox(newPageHandle4, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190405), "TieBarCenters", GetType(String))

    '----------------------------------------------------
    Dim newPageHandle5 As Integer
    newPageHandle5 = Builder.BuildRulePage(190374, -1, 190016)
    ' Washer plate page. Its spacing text and fixture keys are read only when WasherPlates is
    ' nonzero.
    Builder.AddCheckBox(newPageHandle5, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190406), "WasherPlates")
    Builder.AddTextBox(newPageHandle5, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190407), "WasherThickness", GetType(Double), DotNetRoots.Units.Unit.eUnitType.kDistance)
    Builder.AddTextBox(newPageHandle5, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190408), "WasherWidth", GetType(Double), DotNetRoots.Units.Unit.eUnitType.kDistance)
    Builder.AddTextBox(newPageHandle5, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190409), "WasherPlateCenters", GetType(String))
    Builder.AddSelectorCustom(newPageHandle5, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190410), "WasherPlateFixAbove", "RULE_HDBoltCage_PlateFixture")
    Builder.AddSelectorCustom(newPageHandle5, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190411), "WasherPlateFixBelow", "RULE_HDBoltCage_PlateFixture")
    ' BarCase only takes effect inside the washer plate branch of CreateObjects. It also changes
    ' the tie bar offset.
    Builder.AddCheckBox(newPageHandle5, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190412), "BarCase")

    Dim allowedProfilesCB As New List(Of String)
    allowedProfilesCB.Add("O") ' O is used to define Hollow profiles
    ' The restriction is looked up as BarCasingProfile while the bound key is BarCasing. The
    ' restriction name and the key are separate strings.
    Builder.AddSelector(newPageHandle5, IRuleUIBuilder.eSelectorType.selectorProfile, DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190413), "BarCasing", Common.GetJointsGUIAllowedShapeRestriction("HDBoltCage", "BarCasingProfile", allowedProfilesCB))
  End Sub
	''' <summary>
	''' Create the graphic representation of the joint
	''' </summary>
	Public Sub CreateObjects() Implements IRule.CreateObjects
		' Always True here. The weld choice at the end compares weldPerBoltGroup against it.
		Dim allowWeldPerBoltGroup As Boolean = Nothing
		allowWeldPerBoltGroup = True
		' Inputs come back in the order Query stored them: column at index 0, base plate at index
		' 1.
		Dim currentJoint As IJoint = TryCast(DatabaseManager.Open(JointId), IJoint)
		Dim columnBasePlateInputs As IEnumerable(Of FilerObject) = currentJoint.InputObjects


		' Running counters shared by all creation calls, so names and indexes keep increasing
		' across bolts, plates, nuts, casings and welds.
		Dim iNutWasherNr As Integer = 0
		Dim iWeldNr As Integer = 0
		Dim iPlateCnt As Integer = 0
		Dim iCasingCntr As Integer = 0
		' Collects information on every created object. It is handed to the joint after the Try,
		' so objects made before an exception are still registered.
		Dim allObjectsCoverXInfoList As New List(Of CreatedObjectInformation)
		Try
			' With any other input count, nothing is built and an empty list is registered.
			If columnBasePlateInputs.Count = 2 Then
				Dim HDColumn As FilerObject = columnBasePlateInputs.ElementAt(0)
				Dim BasePlate As FilerObject = columnBasePlateInputs.ElementAt(1)

				If HDColumn IsNot Nothing AndAlso BasePlate IsNot Nothing Then

					' Query syntax over the config table. First throws when no row has this key,
					' and the Catch below reports it as a message.
					Dim PrimaryDrilldataex = From myRow In Common.GetDatabaseData("RULE_HDBoltCage_BoltConfig") Where myRow.Field(Of Integer)("Key") = m_iBoltConfig Select myRow
					' The row supplies the BoltProfile, BoltMaterial, HoleClear, RadiusType and
					' Radius values used below.
					Dim PrimaryDrilldata As DataRow = PrimaryDrilldataex.First
					Dim NutData As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Nut")
					Dim WasherData As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_Washer")
					Dim PlateFixturesData As DataTable = Common.GetDatabaseData("RULE_HDBoltCage_PlateFixture")
					' Same lookup for the lower plate. A missing PlateConfig row also ends
					' creation through the Catch.
					Dim SecondaryDrilldataex = From myRow In Common.GetDatabaseData("RULE_HDBoltCage_PlateConfig") Where myRow.Field(Of Integer)("Key") = m_iLowPlateType Select myRow
					Dim SecondaryDrilldata As DataRow = SecondaryDrilldataex.First
          Dim Nwhele As Double = 0.0
          ' Height of the fixture above the upper base plate. It is forced to 0 when there is no
          ' base plate with lower nut fixing, and only the Proj_TON projection adds it below.
          Nwhele = If(m_iProjectOrigin <> eHDProjectionType.eNoBasePlateLowerNutFixing, Common.GetNutsWasherHeight(m_iPlateFixtureAbove, PlateFixturesData, NutData, WasherData), 0.0) ' Washers/nuts top UBP

          ' Each list holds level distances. Every loop below accumulates them downward from the
          ' reference, starting again at zero for each kind of part.
          Dim tieBarSpacings As List(Of Double) = Strings.GetSpacings(m_sTieBarCenters)
          Dim lowPlateSpacings As List(Of Double) = Strings.GetSpacings(m_sLowPlateFixCenters)
          Dim washerSpacings As List(Of Double) = Strings.GetSpacings(m_sWasherPlateCenters)

          ' The bolt profile is always replaced by the one in the config row, so a profile from
          ' the table, the filer or the defaults does not survive creation.
          m_sBoltProfile = PrimaryDrilldata.Item("BoltProfile").ToString
          Dim BoltMaterial As String = PrimaryDrilldata.Item("BoltMaterial").ToString

          ' H1 from the profile's DSTV values. Below it gives the hole diameter and half of it
          ' offsets the tie bars.
          Dim D1 As Double = Autodesk.AdvanceSteel.Profiles.ProfilesManager.GetProfileType(New Autodesk.AdvanceSteel.Profiles.ProfileName(m_sBoltProfile)).GetDSTVValues.H1


          Dim coluJAstBeam As StraightBeam = TryCast(HDColumn, Autodesk.AdvanceSteel.Modelling.StraightBeam)
          Dim basJAstPlate As Plate = TryCast(BasePlate, Autodesk.AdvanceSteel.Modelling.Plate)
          Dim HoleData As New Common.HoleData
          Dim nIntersect As Integer = 0
          m_sColumnName = coluJAstBeam.ProfName.ToString
          m_dBasePlateThickness = basJAstPlate.Thickness
          ' Hole size is the profile H1 plus the row's clearance; for example 20 plus 2 gives a 22
          ' hole.
          HoleData.Diameter = D1 + Convert.ToDouble(PrimaryDrilldata("HoleClear"))
          ' A 1 by 1 arranger at zero spacing yields one hole per drill point. Each plate call
          ' overwrites DrillPoints on this shared object before use.
          HoleData.HoleArranger = New Autodesk.AdvanceSteel.Arrangement.RectangularArranger(New Autodesk.AdvanceSteel.Geometry.Matrix2d(), 0.0, 0.0, 1, 1)
          HoleData.HoleType = Autodesk.AdvanceSteel.Contours.Hole.eHoleType.kRound

          ' The ray is tested against the plate's normal body, using the two 500.0 arguments of
          ' IntersectionRay.
          Dim rayInt As New IntersectionRay(basJAstPlate, Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.kNormal, 500.0, 500.0)
          ' The ray starts at the column start and runs along its axis. If it misses the plate, no
          ' cage, plates or welds are made.
          If rayInt.IntersectWith(coluJAstBeam.GetPointAtStart, Geometry.GetVectorBetweenPoints(coluJAstBeam.GetPointAtStart, coluJAstBeam.GetPointAtEnd), nIntersect) Then
            ' Of the hit points, the lowest in Z becomes the cage origin that all offsets below
            ' are measured from.
            Dim cageOriginPoint As Point3d = rayInt.GetLowestZPoint
            Dim HDCreatorObj As New HDCreator(CType(m_iBoltShapeType, Enums.eHDCreateType), CType(m_iProjectOrigin, Enums.eHDProjectionType), cageOriginPoint)
            ' The end nearest the cage origin decides which physical coordinate system sets the
            ' insert axes.
            Dim closestEnd As Beam.eEnd = Beam.eEnd.kBoth
            Geometry.GetCloesetEndPoint(coluJAstBeam, cageOriginPoint, closestEnd)
            Dim ePointFlangeWeb As Autodesk.AdvanceSteel.Geometry.Matrix3d = Nothing
            ' Only kStart and kEnd give a matrix. If closestEnd stays kBoth, the matrix stays
            ' Nothing.
            Select Case closestEnd
              Case Beam.eEnd.kStart
                ePointFlangeWeb = coluJAstBeam.PhysCSStart
              Case Beam.eEnd.kEnd
                ePointFlangeWeb = coluJAstBeam.PhysCSEnd
            End Select
            HDCreatorObj.SetInsertVectors(ePointFlangeWeb)
            HDCreatorObj.BasePlateThickness = basJAstPlate.Thickness
            ' The field holds degrees; for example, 90 becomes about 1.5708 radians here.
            HDCreatorObj.Rotation_Rad = Geometry.DegreesToRadians(m_dRotation)
            HDCreatorObj.SetOffset(m_dXOffset, m_dYOffset)
            HDCreatorObj.LegExtension = m_dProjection2
            ' RadiusType picks how Radius is read: a constant number, or a formula evaluated
            ' against the bolt profile. Any other type leaves the creator's radius unset here.
            Select Case Convert.ToInt32(PrimaryDrilldata("RadiusType"))
              Case HDCreator.eRadiusType.Constant
                HDCreatorObj.Radius = Convert.ToDouble(PrimaryDrilldata("Radius"))
              Case HDCreator.eRadiusType.FromFormula
                HDCreatorObj.Radius = Strings.GetDiameterFromFormula(PrimaryDrilldata("Radius").ToString, m_sBoltProfile)
              Case Else

            End Select
            HDCreatorObj.SetSpacing(m_dCentersDX, m_dCentersDY, m_iCentersNX, m_iCentersNY)
            HDCreatorObj.SetItemNote = m_sThreadNote  'Thread Length
            ' For Proj_TON the thickness passed is plate plus fixture height; for example, a 20
            ' plate with 25 of nuts and washers passes 45. The other origins pass only the plate.
            HDCreatorObj.ProjectionFromUBP = Common.GetProjectionFromUBP(CType(m_iProjectOrigin, Enums.eHDProjectionType), m_dProjection1, basJAstPlate.Thickness + If(m_iProjectOrigin = eHDProjectionType.Proj_TON, Nwhele, 0), m_dGrout)
            HDCreatorObj.ProjectionOnFlatJ = m_dProjection3
            ' The embedment from the upper base plate includes the grout; for example, 300 plus 30
            ' gives 330.
            HDCreatorObj.EmbedmentFromUBP = m_dEmbedment + m_dGrout
            HDCreatorObj.BarProfile = m_sBoltProfile
            HDCreatorObj.Material = BoltMaterial
            ' Goes through Int16 to Boolean, so any nonzero value means true.
            HDCreatorObj.IgnoreInnerBolts = Convert.ToBoolean(Convert.ToInt16(m_iIgnoreInner))
      HDCreatorObj.SetCageShape = Enums.eCageShape.CageRectangular


      Dim objectCoverX2DRef As New List(Of FilerObject)
      Dim objectCoverXBeamRef As New List(Of PolyBeam)
			Dim weldPerBoltGroup As Boolean = True
			' Create fills the list with the bar PolyBeams. When it returns False, the whole block
			' is skipped, but the weld step still runs on whatever was collected.
			If HDCreatorObj.Create(objectCoverXBeamRef) = True Then ' if HD bolts were created make these object outputs

        Dim countObj As Integer = 0
        ' Every bar joins the weld collection and is registered with a zero-based index under one
        ' name.
        For Each bm As PolyBeam In objectCoverXBeamRef
          objectCoverX2DRef.Add(bm)
          FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(bm, allObjectsCoverXInfoList, "Anchor_Bolt", countObj)
          countObj += 1
        Next

			  'iter by BoltGroups from CageCreator and create nuts washer
				For Each boltG As BoltGroup In HDCreatorObj.p_CreatedBolts
					'Create nuts/washer above base plate
					If m_iPlateFixtureAbove > 0 Then
            Dim nwObj As New List(Of FilerObject)
            ' Fixtures sit on the upper points of each bolt group, using the cage's insert matrix.
            ' Every nut and washer is recorded through the shared info list and counter.
            Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureAbove, eHDCageSide.Above, boltG.GetUpperPoints, HDCreatorObj.InsertMatrix, PlateFixturesData, NutData, WasherData, allObjectsCoverXInfoList, iNutWasherNr, nwObj)
            If nwObj.Count > 0 Then
              objectCoverX2DRef.AddRange(nwObj)
              ' The new parts are attached to their bolt group, as well as to the collection used
              ' for a single weld.
              boltG.AddParts = nwObj
            End If
          End If
					'Create nuts/washer below base plate
					If m_iPlateFixtureBelow > 0 Then
            Dim nwObj2 As New List(Of FilerObject)
            Create.CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureBelow, eHDCageSide.Below, boltG.GetLowerPoints, HDCreatorObj.InsertMatrix, PlateFixturesData, NutData, WasherData, allObjectsCoverXInfoList, iNutWasherNr, nwObj2)
            If nwObj2.Count > 0 Then
              objectCoverX2DRef.AddRange(nwObj2)
              boltG.AddParts = nwObj2
            End If
          End If
				Next


				Dim OffsetYUnderRef As Double = 0
				Dim vcountTB As Integer = 0
        ' The tie bar profile's H1 is read even when the tie bar type is 0.
        Dim tieBarH1 As Double = Autodesk.AdvanceSteel.Profiles.ProfilesManager.GetProfileType(New Autodesk.AdvanceSteel.Profiles.ProfileName(m_sTieBarProfile)).GetDSTVValues.H1
        Dim CasingAddValue As Double = 0.0


        ' The offset is half the casing H1 plus half the tie bar H1 when a casing is used;
        ' otherwise it is half the bolt H1 plus half the tie bar H1. For example, with a 20 bolt
        ' and a 10 tie bar, it is 10 plus 5, giving 15.
        If m_iBarCase > 0 Then
          CasingAddValue = Autodesk.AdvanceSteel.Profiles.ProfilesManager.GetProfileType(New Autodesk.AdvanceSteel.Profiles.ProfileName(m_sCasingProfile)).GetDSTVValues.H1 / 2 + (tieBarH1 / 2)
        Else
          CasingAddValue = D1 / 2 + (tieBarH1 / 2)
        End If

        Dim tiebarObjByLayer As New List(Of FilerObject)
        Dim innerTieBarObjByLayer As New List(Of FilerObject)
        ' Spacings accumulate downward; for example, 100 then 200 give levels at -100 and -300
        ' below the reference.
        For Each YtieBarIterator As Double In tieBarSpacings
          OffsetYUnderRef -= YtieBarIterator

          Dim FirstPointTB As Point3d = Nothing
          Dim TieBarPointCollection As List(Of Point3d) = HDCreatorObj.GetPointsAtOffset(OffsetYUnderRef, FirstPointTB)
          ' A single row or column has no closed perimeter, so the outer bars stay open.
          Dim closeLoopTB As Boolean = If(m_iCentersNX = 1 Or m_iCentersNY = 1, False, True)
          If TieBarPointCollection.Count > 0 Then
            'Sort Point as Perimeter by washerPrimitive location
            Dim TieBarPointCollectionSorted As List(Of Point3d) = Geometry.GetPointsSortedForPerimeter(TieBarPointCollection, m_iCentersNX, m_iCentersNY, m_iIgnoreInner)

            ' The outer ring uses the perimeter-sorted points. The flags differ per type, and the
            ' two offsets are mirrored by ±CasingAddValue.
            Select Case m_iTieBarType
              Case 1  'TieBarType => Beam&casing
                ' Only this type passes half the bolt H1 as the last size argument; types 2 and 3
                ' pass 0.0.
                tiebarObjByLayer = Common.CreateTieBars(m_sTieBarProfile, TieBarPointCollectionSorted, CasingAddValue, -CasingAddValue, closeLoopTB, True, D1 / 2, allObjectsCoverXInfoList, vcountTB)
                objectCoverX2DRef.AddRange(tiebarObjByLayer)
                ' Any tie bar type from 1 to 3 clears weldPerBoltGroup. That switches the weld from one
                ' per bolt group to a single weld over the whole collection.
                weldPerBoltGroup = False
              Case 2  'TieBarType => casing
                ' Same as type 1 except the last size argument is 0.0.
                tiebarObjByLayer = Common.CreateTieBars(m_sTieBarProfile, TieBarPointCollectionSorted, CasingAddValue, -CasingAddValue, closeLoopTB, True, 0.0, allObjectsCoverXInfoList, vcountTB)
                objectCoverX2DRef.AddRange(tiebarObjByLayer)
                weldPerBoltGroup = False
              Case 3  'TieBarType => beam
                ' The only type that passes False for the sixth argument.
                tiebarObjByLayer = Common.CreateTieBars(m_sTieBarProfile, TieBarPointCollectionSorted, CasingAddValue, -CasingAddValue, closeLoopTB, False, 0.0, allObjectsCoverXInfoList, vcountTB)
                objectCoverX2DRef.AddRange(tiebarObjByLayer)
                weldPerBoltGroup = False
              ' No bars. tiebarObjByLayer stays as last assigned, and the Except below filters out
              ' anything already collected.
              Case 0  'TieBarType => none
            End Select
            ' Inner bars run on the unsorted points grouped by Geometry.GetPointsMiddlePerimeter.
            ' They always use the bolt-based offset and open ends.
            If m_iIgnoreInner = 0 Then ' THEN Draw internal casing & beam
              Dim listBGroupSchirt As List(Of List(Of Point3d)) = Geometry.GetPointsMiddlePerimeter(TieBarPointCollection, m_iCentersNX, m_iCentersNY)
              For Each Bgroup As List(Of Point3d) In listBGroupSchirt
                Select Case m_iTieBarType
                  Case 1, 3
                    ' Types 1, 2 and 3 all make the same inner call; type 0 makes no inner bars.
                    innerTieBarObjByLayer.AddRange(Common.CreateTieBars(m_sTieBarProfile, Bgroup, D1 / 2 + (tieBarH1 / 2), -(D1 / 2 + (tieBarH1 / 2)), False, True, 0.0, allObjectsCoverXInfoList, vcountTB))
                  Case 2
                    innerTieBarObjByLayer.AddRange(Common.CreateTieBars(m_sTieBarProfile, Bgroup, D1 / 2 + (tieBarH1 / 2), -(D1 / 2 + (tieBarH1 / 2)), False, True, 0.0, allObjectsCoverXInfoList, vcountTB))
                End Select

              Next
              objectCoverX2DRef.AddRange(innerTieBarObjByLayer) 'TieBar Centrally
              innerTieBarObjByLayer.Clear()
            End If
            ' Except keeps only bars not already in the collection, so bars added in the Select
            ' Case are not added twice.
            objectCoverX2DRef.AddRange(tiebarObjByLayer.Except(objectCoverX2DRef).ToList()) 'TieBar edge, unless added above
          End If


        Next


        'INSERT LOW FIXTURE PLATE
        OffsetYUnderRef = 0
				'PlateType = -1 -> none, otherwise the type of the lower plate
        Dim plateType As Integer = Convert.ToInt32(SecondaryDrilldata("PlateType"))
        ' Numbered lower plate types run below. A type outside 0 to 3 still gets its fixtures but
        ' no plate.
        If plateType <> LowPlateType.LowerPlateNone Then

          ' Size expressions are evaluated with tokens from the bolt profile, so the row can
          ' express sizes relative to the bar.
          Dim plateSizeX As Double = Strings.EvaluateTokenValues(SecondaryDrilldata.Item("SizeX").ToString, m_sBoltProfile)
          Dim plateSizeY As Double = Strings.EvaluateTokenValues(SecondaryDrilldata.Item("SizeY").ToString, m_sBoltProfile)
          ' Cage extents along the insert X and Y. Types 0 and 2 add them to the row sizes to get
          ' plate size.
          Dim DistanceCageNewNornX As Double = HDCreatorObj.GetCageSize(Enums.eCageDirection.CageDirection_X)
          Dim DistanceCageNewNornY As Double = HDCreatorObj.GetCageSize(Enums.eCageDirection.CageDirection_Y)

          ' The offset was reset to zero, so lower plate levels are measured from the reference
          ' again, independently of the tie bars.
          For Each YlowPlate As Double In lowPlateSpacings
            OffsetYUnderRef -= YlowPlate

          Dim FirstPointLP As Point3d = Nothing
          Dim LowPlatePointCollection As List(Of Point3d) = HDCreatorObj.GetPointsAtOffset(OffsetYUnderRef, FirstPointLP)
          Dim _AlowPlateThickness As Double = 0.0
          Dim _BlowPlateThickness As Double = 0.0
          If LowPlatePointCollection.Count > 0 Then

            ' The sorted points drill the single plate of types 0 and 2. Type 1 works on the
            ' unsorted collection instead.
            Dim PointCollectionSortedFirst As List(Of Point3d) = Geometry.GetPointsSortedForPerimeter(LowPlatePointCollection)

            Select Case plateType
              ' One plate per level at the first point. Its size is the cage plus the row size;
              ' for example, a 200 by 300 cage plus 100 gives 300 by 400.
              Case 0
                HoleData.DrillPoints = PointCollectionSortedFirst
                Create.CreateRefPlateAtPoint(allObjectsCoverXInfoList, DistanceCageNewNornX + plateSizeX, DistanceCageNewNornY + plateSizeY, Convert.ToDouble(SecondaryDrilldata("Thickness")), FirstPointLP, Geometry.GetMatrixComponent(HDCreatorObj.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector), Geometry.GetMatrixComponent(HDCreatorObj.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector), 0.0, 0.0, HoleData, objectCoverX2DRef, iPlateCnt, Enums.eCageShape.CageRectangular)
                _AlowPlateThickness = Convert.ToDouble(SecondaryDrilldata("Thickness"))
              ' Strips of plates. Points are taken in runs of CentersNY, and GetRange throws if
              ' fewer than CentersNY points remain.
              Case 1

                'STEP 1 >> Make vertical groups with 4 points
                Dim VertCenteerDrillPoints(m_iCentersNY - 1) As List(Of Point3d)
                For y As Integer = 0 To m_iCentersNY - 1
                  VertCenteerDrillPoints(y) = New List(Of Point3d)
                Next

                ' Step 1 makes one plate per run. Its point indexes are then regrouped: with NX=2
                ' and NY=2, runs [p0,p1] and [p2,p3] give cross groups [p0,p2] and [p1,p3].
                For yOffs As Integer = 0 To LowPlatePointCollection.Count - 1 Step m_iCentersNY
                  HoleData.DrillPoints = (LowPlatePointCollection).GetRange(yOffs, m_iCentersNY)


                  ' The argument 1 here and 0 in step 2 select the plate direction passed to
                  ' CreateRefPlateBetweenPoints; both plates share the row thickness.
                  Create.CreateRefPlateBetweenPoints(allObjectsCoverXInfoList, Convert.ToDouble(SecondaryDrilldata("Thickness")), Geometry.GetMatrixComponent(HDCreatorObj.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), plateSizeX, plateSizeY, 1, HoleData, objectCoverX2DRef, iPlateCnt)
                  For iPnt As Integer = 0 To HoleData.DrillPoints.Count - 1
                    VertCenteerDrillPoints(iPnt).Add(HoleData.DrillPoints(iPnt))
                  Next
                Next

                'STEP 2 >> Make horizontal groups with 4 points
                For ix As Integer = 0 To VertCenteerDrillPoints.Count - 1 'we will create 4 base plates at 4 points
                  ' Each cross group drills one plate made in the second direction, so each point
                  ' ends up in two plates.
                  HoleData.DrillPoints = VertCenteerDrillPoints(ix)
                  Create.CreateRefPlateBetweenPoints(allObjectsCoverXInfoList, Convert.ToDouble(SecondaryDrilldata("Thickness")), Geometry.GetMatrixComponent(HDCreatorObj.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), plateSizeX, plateSizeY, 0, HoleData, objectCoverX2DRef, iPlateCnt)
                Next
                ' Type 1 sets both thicknesses, so fixtures are shifted both above and below.
                ' Types 0 and 2 set only the above value.
                _AlowPlateThickness = Convert.ToDouble(SecondaryDrilldata("Thickness"))
                _BlowPlateThickness = Convert.ToDouble(SecondaryDrilldata("Thickness"))
              ' Like type 0, but with twice the row sizes passed as the two extra arguments.
              Case 2

                HoleData.DrillPoints = PointCollectionSortedFirst
                Create.CreateRefPlateAtPoint(allObjectsCoverXInfoList, (DistanceCageNewNornX + plateSizeX), (DistanceCageNewNornY + plateSizeY), Convert.ToDouble(SecondaryDrilldata("Thickness")), FirstPointLP, Geometry.GetMatrixComponent(HDCreatorObj.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector), Geometry.GetMatrixComponent(HDCreatorObj.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector), (plateSizeX * 2), (plateSizeY * 2), HoleData, objectCoverX2DRef, iPlateCnt, Enums.eCageShape.CageRectangular)
                _AlowPlateThickness = Convert.ToDouble(SecondaryDrilldata("Thickness"))
              ' No plate, so both thicknesses stay 0 and fixtures sit directly on the level
              ' points.
              Case 3
            End Select
            'create BPFixture points
            If m_iLowPlateFixtureAbove > 0 Then
              ' Above fixtures start on the plate's top face: the points are moved along the
              ' insert Z axis by the top thickness.
              Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureAbove, eHDCageSide.Above, Geometry.GetPointsAdjustedByVector(LowPlatePointCollection, Geometry.GetMatrixComponent(HDCreatorObj.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), _AlowPlateThickness), HDCreatorObj.InsertMatrix, PlateFixturesData, NutData, WasherData, allObjectsCoverXInfoList, iNutWasherNr, objectCoverX2DRef)
            End If
            If m_iLowPlateFixtureBelow > 0 Then
              ' Below fixtures are moved along the reversed Z axis by the bottom thickness, which
              ' is nonzero only for type 1.
              Create.CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureBelow, eHDCageSide.Below, Geometry.GetPointsAdjustedByVector(LowPlatePointCollection, Geometry.GetVectorInverse(Geometry.GetMatrixComponent(HDCreatorObj.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False), _BlowPlateThickness), HDCreatorObj.InsertMatrix, PlateFixturesData, NutData, WasherData, allObjectsCoverXInfoList, iNutWasherNr, objectCoverX2DRef)
            End If
          End If

          Next
        End If
        'INSERT WASHERS
        OffsetYUnderRef = 0


        'INSERT WASHERS PLATE
        If m_iWasherPlates > 0 Then
          ' The offset restarts at zero for this kind of part. After the loop it holds the deepest
          ' washer level, which the casing below uses.
          For Each YWasherPlate As Double In washerSpacings
            OffsetYUnderRef -= YWasherPlate

            Dim FirstPointWP As Point3d = Nothing
            ' Each level yields one point per bolt. An empty collection skips that level.
            Dim WasherPointCollection As List(Of Point3d) = HDCreatorObj.GetPointsAtOffset(OffsetYUnderRef, FirstPointWP)
            Dim topPlateThickness As Double = 0.0
            ' Never changed, so fixtures below a washer plate sit at the level points.
            Dim bottomPlateThickness As Double = 0.0
            If WasherPointCollection.Count > 0 Then

              ' One square plate per bolt. GetRange(i, 1) gives that plate a single drill point.
              For i As Integer = 0 To WasherPointCollection.Count - 1
                HoleData.DrillPoints = WasherPointCollection.GetRange(i, 1)
                ' Width is used for both sides. Each plate is placed at its own point with zero
                ' extra offsets.
                Create.CreateRefPlateAtPoint(allObjectsCoverXInfoList, m_dWasherWidth, m_dWasherWidth, m_dWasherThickness, WasherPointCollection.Item(i), Geometry.GetMatrixComponent(HDCreatorObj.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector), Geometry.GetMatrixComponent(HDCreatorObj.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector), 0.0, 0.0, HoleData, objectCoverX2DRef, iPlateCnt, Enums.eCageShape.CageRectangular)
                topPlateThickness = m_dWasherThickness
              Next

              'Above
              If m_iWasherPlateFixtureAbove > 0 Then
                ' Above fixtures are lifted by the washer thickness along insert Z.
                Create.CreateNutsWasher(m_sBoltProfile, m_iWasherPlateFixtureAbove, eHDCageSide.Above, Geometry.GetPointsAdjustedByVector(WasherPointCollection, Geometry.GetMatrixComponent(HDCreatorObj.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), topPlateThickness), HDCreatorObj.InsertMatrix, PlateFixturesData, NutData, WasherData, allObjectsCoverXInfoList, iNutWasherNr, objectCoverX2DRef)
              End If
              'Below
              If m_iWasherPlateFixtureBelow > 0 Then
                Create.CreateNutsWasher(m_sBoltProfile, m_iWasherPlateFixtureBelow, eHDCageSide.Below, Geometry.GetPointsAdjustedByVector(WasherPointCollection, Geometry.GetVectorInverse(Geometry.GetMatrixComponent(HDCreatorObj.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False), bottomPlateThickness), HDCreatorObj.InsertMatrix, PlateFixturesData, NutData, WasherData, allObjectsCoverXInfoList, iNutWasherNr, objectCoverX2DRef)
              End If
            End If
          Next
          'Create outer Casing
          If m_iBarCase > 0 Then
            ' The casing runs between two levels for each bolt: the top at the grout depth, the
            ' bottom at the last washer level.
            Dim FirstPointWPCasing As Point3d = Nothing
            Dim WasherPointCollectionUP As List(Of Point3d) = HDCreatorObj.GetPointsAtOffset(-m_dGrout, FirstPointWPCasing)
            ' The bottom adds the washer thickness back; for example, levels 100 and 200 with a 5
            ' washer give -300 + 5, which is -295.
            Dim WasherPointCollectionDW As List(Of Point3d) = HDCreatorObj.GetPointsAtOffset(OffsetYUnderRef + m_dWasherThickness, FirstPointWPCasing)
            ' Points are paired by index, so the two levels must return the same count. Otherwise
            ' no casing is made and a message is printed.
            If WasherPointCollectionUP.Count = WasherPointCollectionDW.Count Then
              For i As Integer = 0 To WasherPointCollectionDW.Count - 1
                Create.CreateBeam2Points(m_sCasingProfile, Geometry.GetMatrixComponent(HDCreatorObj.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector), WasherPointCollectionDW.Item(i), WasherPointCollectionUP.Item(i), allObjectsCoverXInfoList, "AnchorBeam", iCasingCntr, objectCoverX2DRef)
              Next
            Else
              ' Message read by id. The rest of the creation still runs.
              AcadToolFunctions.PrintMessage(DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190061), True)

            End If
          End If
        End If

			End If
			'Create Welds
			If m_iProjectOrigin = eHDProjectionType.eNoBasePlateLowerNutFixing Then
				' Adding the base plate lets a single weld join the bars to it.
				objectCoverX2DRef.Add(BasePlate) 'add Plate in 2D bent object otherwise does not weld the whole object
				' A single weld at the cage origin over everything collected, with this branch's
				' own numeric arguments.
				Create.CreateWeldAt(allObjectsCoverXInfoList, 9, 6.0, objectCoverX2DRef.ToArray, HDCreatorObj.HDCageOrigin, Autodesk.AdvanceSteel.Geometry.Vector3d.kXAxis, Autodesk.AdvanceSteel.Geometry.Vector3d.kYAxis, iWeldNr)
			Else
				' Any tie bar type from 1 to 3 sends creation to the single weld in the Else.
				If weldPerBoltGroup = True Then
					' allowWeldPerBoltGroup is always True, so this test passes whenever
					' weldPerBoltGroup is True. That gives one weld per bolt group at its weld point.
					If weldPerBoltGroup = allowWeldPerBoltGroup Then
						For Each boltG As BoltGroup In HDCreatorObj.p_CreatedBolts
							Create.CreateWeldAt(allObjectsCoverXInfoList, 22, 3.0, boltG.GetBoltGroupObjects.ToArray, boltG.WeldPoint, Autodesk.AdvanceSteel.Geometry.Vector3d.kXAxis, Autodesk.AdvanceSteel.Geometry.Vector3d.kYAxis, iWeldNr)
						Next
					End If
				Else
					' A single weld over the whole collection at the cage origin, with the same
					' arguments as the per-group welds.
					Create.CreateWeldAt(allObjectsCoverXInfoList, 22, 3.0, objectCoverX2DRef.ToArray, HDCreatorObj.HDCageOrigin, Autodesk.AdvanceSteel.Geometry.Vector3d.kXAxis, Autodesk.AdvanceSteel.Geometry.Vector3d.kYAxis, iWeldNr)
				End If

			End If

          End If
				End If
		End If


	  Catch ex As Exception
		' Any exception in the block, including a missing config row, ends creation with a message
		' instead of failing the command.
		AcadToolFunctions.PrintMessage("Error/Exception Create Objects - " & ex.Message, True)
	End Try
	  ' Runs even after an exception, so the joint records whatever was finished; the True
	  ' argument is passed unchanged.
	  currentJoint.SetCreatedObjects(allObjectsCoverXInfoList, True)
  End Sub

  ''' <summary>
  ''' Returns the name of the joint
  ''' </summary>
  ''' <returns>name of the joint</returns>
  Public Function GetTableName() As String Implements IRule.GetTableName

    ' loadDefaultValues reads the same table under the name without the AstorRules prefix.
    Return "AstorRules.RULE_HDBoltCage_4" ' I keep this value to avoid compatibility issues, this joint should have no conflict with other duplicate
  End Function

  ''' <summary>
  ''' Id associated with the joint
  ''' </summary>
  ''' <value>joint Id</value>
  Public Property JointId As ObjectId Implements IRule.JointId
    Get
      ' Plain pass-through to mJointID with no checks.
      Return mJointID
    End Get
    Set(value As ObjectId)
      mJointID = value
    End Set
  End Property
	''' <summary>
	''' Load the default data from RULE_HDBoltCage_4 table
	''' if values are found use them to set the default values, otherwise just assign values set here
	''' </summary>
	Private Sub loadDefaultValues()
		' True once a table row has been loaded. While False, the fixed values below overwrite
		' every setting.
		Dim bResult As Boolean
		bResult = False
		Try

			' Without the table, the fixed defaults are used.
			If DotNetRoots.DatabaseAccess.AstorRules.Instance.TableExist("RULE_HDBoltCage_4") Then

				' Rows are checked in table order, and the first match wins.
				Dim ColoumnDatabase As DataTable = DotNetRoots.DatabaseAccess.AstorRules.Instance.ReadTable("RULE_HDBoltCage_4") 'new table required
				Dim MyDataRow As DataRow = Nothing
				Dim comment As String = DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190072)
				' The comment variable is overwritten per row. After Exit For, it holds the
				' matched row's comment for the message below.
				For i As Integer = 0 To ColoumnDatabase.Rows.Count - 1
					Dim dRow As DataRow = ColoumnDatabase.Rows(i)
					Dim sColumnName As String = dRow.Item("ColumnName").ToString
					Dim sBaseThickness As String = dRow.Item("BaseThick").ToString
					comment = dRow.Item("Comment").ToString
					'store arround data
					' we have now some strings, we search for database name % for all, - any other character, single char match, @ skip
					sColumnName = sColumnName.Replace("%", "")
					' Setting it to the selected name makes the Contains test below always
					' succeed.
					If sColumnName = "" Then  ' the database value of ColumnName on row nth was empty, we add the column name which is selected in model
						sColumnName = m_sColumnName
					End If
					'repeat for BasePlate
					If sBaseThickness = "%" Then
						' A % thickness matches any plate, because the selected value is compared
						' with itself.
						sBaseThickness = m_dBasePlateThickness.ToString
					End If


					' The name matches by substring, so UC matches any column name that contains
					' it. The thickness must equal the text of the double; for example, a cell of
					' 20.0 does not match 20.
					If m_sColumnName.Contains(sColumnName) AndAlso sBaseThickness = m_dBasePlateThickness.ToString Then
						MyDataRow = dRow
						bResult = True
						Exit For
					End If
				Next
				' The message joins the text read by id with the matched row's comment.
				If bResult Then
					LoadValuesFromRow(MyDataRow)
					AcadToolFunctions.PrintMessage(DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190069) & " - " & comment, True)
				Else
					' Only the exact spellings Default, default and DEFAULT are accepted, and the
					' first such row is used.
					Dim myDefaultRows() As DataRow = ColoumnDatabase.Select("Comment = 'Default' OR Comment = 'default' OR Comment = 'DEFAULT'")
					' With no default row, bResult stays False and the fixed values are used.
					If myDefaultRows.Length > 0 Then 'Load First encounter from database if exist
						Dim myDefaultRow As DataRow = myDefaultRows(0)
						LoadValuesFromRow(myDefaultRow)
						bResult = True
						AcadToolFunctions.PrintMessage(DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190070), True)
					End If
				End If
			End If

		Catch ex As Exception
			' in case of some error set the default values manually
			bResult = False
			' An exception inside LoadValuesFromRow can leave some fields set from the row, but
			' the fixed values below replace all of them.
			AcadToolFunctions.PrintMessage("Error/Exception Load Defaults", True)
		End Try
		' Column name and plate thickness are not touched, so the values captured in Query remain.
		If bResult = False Then
			'instead of creating a table here, simply assign the values
			m_iInsertPlane = 0  'Insert perpendicular to flange
			m_iBoltConfig = 1   ' For PlateConfig -> left column
			m_iProjectOrigin = eHDProjectionType.Proj_USBP ' default -> From UBP
			m_iBoltShapeType = eHDCreateType.I_Type
			m_iBoltArranger = 0   'default -> Regular Arrangement
			m_dProjection1 = 50.0 'e.g. + means above UBP
			m_dProjection2 = 150.0 ' leg extension, normally + should be above the part base plate
			m_dProjection3 = 100.0 ' not applicable to rectangular Cage
			m_dGrout = 30.0       ' e.g. thickness of grout
			m_dEmbedment = 300.0  ' depth of the bar
			m_sThreadNote = ""  'e.g. thread length
			m_sBoltProfile = "NZS_Round#@§@#RMS20"
			m_dCentersDX = 200.0  'distance between colums
			m_dCentersDY = 300.0  'distance between rows
			m_iCentersNX = 2      'number of columns
			m_iCentersNY = 2      'number of rows
			m_iIgnoreInner = 0    'exclude/include inner bars
			m_iTieBarType = 0     'default -> None
			m_sTieBarProfile = "NZS_Round#@§@#RMS10" 'tie bar profile
			m_sTieBarCenters = Strings.LoadSpacingDefaultsTBBasedOnUnits          'kg/m -> 1 | lb/ft-> 2  'list of tie bar's spacings
			m_iWasherPlates = 1  'default -> washer plates on
			m_dWasherThickness = 5.0  'thickness of the washer plate
			m_dWasherWidth = 100.0    'e.g. width of the square washer plate
			m_sWasherPlateCenters = Strings.LoadSpacingDefaultsWBasedOnUnits      'kg/m -> 1 | lb/ft-> 2  'list of washers spacings
			m_iWasherPlateFixtureAbove = 0  ' default-> None
			m_iWasherPlateFixtureBelow = 0  ' default -> None
			m_iBarCase = 0            'not default-> draw the outer casing around the bars, connected to the base plate
			m_sCasingProfile = "AS-NZS CHS - CF C250#@§@#CHS 33.7x4.0"    'casing profile, normally just like the bar
			m_iPlateFixtureAbove = 0    'Bar fixture above the base plate
			m_iPlateFixtureBelow = 0    'Bar fixture below the base plate
			m_iLowPlateType = 0       'low Type of base plate to be preset
			m_iLowPlateFixtureAbove = 0  'Base plate fixture above the lower base plate
			m_iLowPlateFixtureBelow = 0  'Base plate fixture below the lower base plate
			m_sLowPlateFixCenters = Strings.LoadSpacingDefaultsWBasedOnUnits   'kg/m -> 1 | lb/ft-> 2
			AcadToolFunctions.PrintMessage(DotNetRoots.DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190071), True)
		End If
	End Sub

	''' <summary>
	''' Load GUI Dlg data from database row
	''' </summary>
	''' <param name="MyDataRow">Datarow</param>
	Private Sub LoadValuesFromRow(MyDataRow As DataRow)
		' Column names match the filer keys. Convert on a DBNull cell throws, which sends
		' loadDefaultValues to its fixed defaults, while ToString turns such a cell into an empty
		' string.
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
    m_sThreadNote = MyDataRow.Item("ThreadLength1").ToString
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
End Class
