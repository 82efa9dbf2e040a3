' Builds a circular cage of anchor bolts under a column base plate as an Advance Steel joint rule,
' with nuts and washers, tie bar rings, lower plates and welds. Query takes one beam and one base
' plate from the user, records the column profile name and plate thickness, stores both as the
' joint's inputs and then fills every parameter from the RULE_HDBoltCage_6 table or from
' hard-coded values. Save and Load persist those parameters under matching string keys, and
' GetRulePages binds dialog controls to some of the same keys. CreateObjects reads the inputs back
' through JointId, looks up the bolt and lower-plate rows chosen by key, drives an HDCreator
' placed where the column axis meets the base plate, and hands every created object to the joint
' in one list.
Imports Autodesk.AdvanceSteel
Imports Autodesk.AdvanceSteel.DotNetRoots
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modeler
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.CADAccess
Imports System.Windows.Forms
Imports Autodesk.AdvanceSteel.Arrangement
Imports Autodesk.AdvanceSteel.Contours
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.CADLink
Imports Autodesk.AdvanceSteel.Profiles
Imports System.Collections.Generic
Imports System.Linq
Imports Autodesk.AdvanceSteel.DotNetRoots.Units
Imports Autodesk.AdvanceSteel.DocumentManagement
Imports System.IO
Imports System.Data
''' <summary>
''' All rule parameters live in these public fields, which Query, Load, the dialog and CreateObjects
''' share, so any field CreateObjects reads must already have been set by Query or Load.
''' </summary>
Public Class HDBoltCageIJCircular
    Implements ConstructionTypes.IRule


    ''' <summary>
    ''' Profile name of the selected column; together with the base plate thickness it is the key
    ''' for matching rows in the defaults table, and CreateObjects refreshes both from the current
    ''' input objects.
    ''' </summary>
    Public m_sColumnName As String
    Public m_dBasePlateThickness As Double

    Public m_iInsertPlane As Integer
    Public m_iBoltConfig As Integer
    ''' <summary>
    ''' Only the values 1, 2 and 4 survive Load; any other stored value, such as 3, is replaced by
    ''' I_Type.
    ''' </summary>
    Public m_iBoltShapeType As Integer
    ''' <summary>
    ''' Cast to eCageBoltArranger for the creator; there is no dialog control for it, so it only
    ''' changes through the defaults table or saved data.
    ''' </summary>
    Public m_iBoltArranger As Integer

    ''' <summary>
    ''' Cast to eHDProjectionType; besides the projection mode it decides whether the top nut height
    ''' is computed, whether that height is added to the plate thickness (Proj_TON) and which weld
    ''' is made (eNoBasePlateLowerNutFixing).
    ''' </summary>
    Public m_iProjectOrigin As Integer
    Public m_dProjection1 As Double
    Public m_dProjection2 As Double
    Public m_dProjection3 As Double
    Public m_dGrout As Double
    Public m_dEmbedment As Double
    ''' <summary>
    ''' Passed unchanged to the creator as the item note; it is stored under the key ThreadLength1.
    ''' </summary>
    Public m_sThreadNote As String

    ''' <summary>
    ''' Kept in degrees and converted to radians only when handed to the creator.
    ''' </summary>
    Public m_dRotation As Double
    Public m_dXOffset As Double
    Public m_dYOffset As Double
    ''' <summary>
    ''' Whatever Query or Load puts here is overwritten in CreateObjects by the BoltProfile column
    ''' of the chosen bolt configuration row.
    ''' </summary>
    Public m_sBoltProfile As String
    ''' <summary>
    ''' Only CentersDX and CentersNX have dialog controls; DY and NY come from the defaults table or
    ''' saved data and go to SetSpacing with them.
    ''' </summary>
    Public m_dCentersDX As Double
    Public m_dCentersDY As Double
    Public m_iCentersNX As Integer
    Public m_iCentersNY As Integer
    ''' <summary>
    ''' Any non-zero value sets FlipCircularBoltVector on the creator.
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

    ''' <summary>
    ''' The H1 value of this profile is looked up in CreateObjects even when no tie bars are made,
    ''' so it must name a profile that resolves.
    ''' </summary>
    Public m_sTieBarProfile As String
    ''' <summary>
    ''' Parsed by Strings.GetSpacings into a list; each spacing is subtracted cumulatively from the
    ''' master circle offset, so spacings 100 and 150 give rings at -100 and -250.
    ''' </summary>
    Public m_sTieBarCenters As String
    ''' <summary>
    ''' 0 makes no tie bars; 1 to 4 pick one of the CreateTieBars variants in CreateObjects, and any
    ''' other value creates nothing.
    ''' </summary>
    Public m_iTieBarType As Integer

    ''' <summary>
    ''' Values from the PlateFixture selector; CreateObjects makes the top or bottom nut and washer
    ''' sets only when the value is above 0.
    ''' </summary>
    Public m_iPlateFixtureAbove As Integer
    Public m_iPlateFixtureBelow As Integer

    ''' <summary>
    ''' Key into RULE_HDBoltCage_PlateConfig; CreateObjects reads PlateType, SizeX, SizeY and
    ''' Thickness from the matching row.
    ''' </summary>
    Public m_iLowPlateType As Integer
    Public m_iLowPlateFixtureAbove As Integer
    Public m_iLowPlateFixtureBelow As Integer
    ''' <summary>
    ''' Spacings for the lower plate levels, measured from the master circle in the same cumulative
    ''' way as the tie bar centers.
    ''' </summary>
    Public m_sLowPlateFixCenters As String

    ''' <summary>
    ''' Backing store for JointId; Query and CreateObjects open the joint through it.
    ''' </summary>
    Private mJointID As ObjectId = Nothing


    Public Sub New()

    End Sub

#Region "rule members"
    ''' <summary>
    ''' Asks for a beam and then a base plate; cancelling either prompt throws with the message
    ''' looked up by readGUI_PRP. Only the first object of each selection is used, and the order
    ''' beam then plate is what CreateObjects relies on when it treats input 0 as the column and
    ''' input 1 as the plate.
    ''' </summary>
    Public Sub Query(ByVal UI As ConstructionTypes.IUI) Implements ConstructionTypes.IRule.Query


        Dim errorCode As eUIErrorCodes = Nothing
        Dim SelectedColumn As FilerObject() = UI.SelectObjects(eFilterType.kBeam, errorCode)
        If errorCode = eUIErrorCodes.eRTCancel OrElse errorCode = eUIErrorCodes.eCancel Then
            Throw New InvalidOperationException(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190060))
        End If

        errorCode = Nothing
        Dim SelectedBasePlate As FilerObject() = UI.SelectObjects(eFilterType.kPlateBase, errorCode)
        If errorCode = eUIErrorCodes.eRTCancel OrElse errorCode = eUIErrorCodes.eCancel Then
            Throw New InvalidOperationException(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190060))
        End If

        ' The two-element array fixes the order of the joint inputs; indexing element 0 needs each
        ' selection to hold at least one object.
        Dim allObjects As IEnumerable(Of FilerObject) = {SelectedColumn(0), SelectedBasePlate(0)}

        If allObjects.Count = 2 Then

            ' DirectCast throws if the picked beam is not a StraightBeam or the picked plate is
            ' not a Plate.
            m_sColumnName = DirectCast(SelectedColumn(0), StraightBeam).ProfName.ToString
            m_dBasePlateThickness = DirectCast(SelectedBasePlate(0), Plate).Thickness


            ' If the joint cannot be opened the inputs are not stored, although the two fields
            ' above are already set.
            Dim joint As IJoint = TryCast(DatabaseManager.Open(Me.JointId), IJoint)
            If Not IsNothing(joint) Then
                ' One flag of 1 per input object, so the flag array has the same length as
                ' allObjects, here 2.
                joint.SetInputObjects(allObjects, Enumerable.Repeat(1, allObjects.Count).ToArray)
            End If

        Else
            Throw New InvalidOperationException(DatabaseAccess.AstCrtlDb.Instance.readGUI_PRP(190046))
        End If

        ' Runs after the column name and plate thickness are set, because the defaults lookup
        ' matches table rows against them.
        loadDefaultValues()
    End Sub


    ''' <summary>
    ''' Writes version 1 ahead of the items; Load treats anything older as legacy data. Every key
    ''' here must stay identical to the key read in Load, and the dialog binds to the same names.
    ''' </summary>
    Public Sub Save(ByVal Filer As ConstructionTypes.IFiler) Implements ConstructionTypes.IRule.Save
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
        ' The thread note is stored under the key ThreadLength1, matching the dialog binding and
        ' the table column read in LoadValuesFromRow.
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

        ' The casing profile goes under BarCasing and the casing flag under BarCase.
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
    ''' Fills the parameters from the first RULE_HDBoltCage_6 row that matches the selected column
    ''' and plate thickness, else from the first row commented Default, else from hard-coded values.
    ''' An exception anywhere in the table path also ends in the hard-coded values, which overwrite
    ''' any fields a partly run LoadValuesFromRow had already set.
    ''' </summary>
    Private Sub loadDefaultValues()


        ' Becomes True only once a row has been applied; the hard-coded block at the end runs when
        ' it is still False.
        Dim PreviousRulePropertiesLoaded As Boolean = False

        Try

            If AstorRules.Instance.TableExist("RULE_HDBoltCage_6") Then

                Dim myTable As DataTable = AstorRules.Instance.ReadTable("RULE_HDBoltCage_6")
                Dim foundRow As DataRow = Nothing

                ' Starting comment text; every scanned row replaces it, so after a match it holds
                ' that row's comment for the message.
                Dim strComment As String = AstCrtlDb.Instance.readGUI_PRP(190072)

                For rowindex = 0 To myTable.Rows.Count - 1

                    Dim myRow As DataRow = myTable.Rows(rowindex)
                    Dim rowBeamName As String = myRow("ColumnName").ToString
                    Dim rowBaseThick As String = myRow("BaseThick").ToString
                    strComment = myRow("Comment").ToString

                    ' % works as a wildcard: stripping it leaves a fragment tested with Contains,
                    ' so a row %XY% becomes XY and matches a column named XY200.
                    rowBeamName = rowBeamName.Replace("%", "")

                    ' A name made only of % or left blank becomes the current column name, so that
                    ' row matches every column.
                    If rowBeamName = "" Then
                        rowBeamName = m_sColumnName
                    End If

                    ' % alone matches any thickness. Other values are compared as text with
                    ' Double.ToString under the current culture, so a row holding 20.0 does not
                    ' match a thickness of 20, which prints as 20.
                    If rowBaseThick = "%" Then
                        rowBaseThick = m_dBasePlateThickness.ToString
                    End If

                    ' The first matching row wins, so table order decides between overlapping
                    ' patterns.
                    If m_sColumnName.Contains(rowBeamName) AndAlso rowBaseThick = m_dBasePlateThickness.ToString Then
                        foundRow = myRow
                        PreviousRulePropertiesLoaded = True
                        Exit For
                    End If

                Next

                If PreviousRulePropertiesLoaded Then

                    Dim PreviousRulePropertiesRow As DataRow = foundRow

                    LoadValuesFromRow(PreviousRulePropertiesRow)
                    AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190069) & " - " & strComment, True)
                Else
                    ' DataTable.Select filter; only the exact spellings Default, default and
                    ' DEFAULT are recognised, and the first such row is used.
                    Dim defaultRows() As DataRow = myTable.Select("Comment = 'Default' OR Comment = 'default' OR Comment = 'DEFAULT'")

                    If defaultRows.Length > 0 Then
                        Dim defaultRow As DataRow = defaultRows(0)
                        LoadValuesFromRow(defaultRow)
                        PreviousRulePropertiesLoaded = True
                        AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190070), True)
                    End If
                End If
            End If

        Catch ex As Exception
            PreviousRulePropertiesLoaded = False
            AcadToolFunctions.PrintMessage("Error/Exception Load Defaults", True)
        End Try

        ' Hard-coded fallback. Rotation, XOffset and YOffset are set neither here nor in
        ' LoadValuesFromRow, so they keep the values the instance already holds.
        If PreviousRulePropertiesLoaded = False Then

            'tab1 bracket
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
            ' This bolt profile only lasts until CreateObjects, which replaces it with the profile
            ' from the chosen bolt configuration row.
            m_sBoltProfile = "NZS_Round#@§@#RMS20"
            m_dCentersDX = 200
            m_dCentersDY = 300
            ' Default bolt grid of 6 by 6 at spacings 200 and 300, passed as they are to
            ' SetSpacing.
            m_iCentersNX = 6
            m_iCentersNY = 6
            m_iIgnoreInner = 0

            'Tab2
            m_iTieBarType = 0
            m_sTieBarProfile = "NZS_Round#@§@#RMS10"
            ' The spacing strings come from Strings helpers that pick them by the current units.
            m_sTieBarCenters = Strings.LoadSpacingDefaultsTBBasedOnUnits
            m_iWasherPlates = 0
            m_dWasherThickness = 5
            m_dWasherWidth = 100
            m_sWasherPlateCenters = Strings.LoadSpacingDefaultsWBasedOnUnits
            m_iWasherPlateFixtureAbove = 0
            m_iWasherPlateFixtureBelow = 0
            m_iBarCase = 0
            m_sCasingProfile = "AS-NZS CHS - CF C250#@§@#CHS 33.7x4.0"

            'Tab3
            m_iPlateFixtureAbove = 0
            m_iPlateFixtureBelow = 0

            'Tab4
            m_iLowPlateType = 0
            m_iLowPlateFixtureAbove = 0
            m_iLowPlateFixtureBelow = 0
            m_sLowPlateFixCenters = Strings.LoadSpacingDefaultsWBasedOnUnits

            AcadToolFunctions.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190071), True)

        End If

    End Sub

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

        'Tab2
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

        'Tab3
        m_iPlateFixtureAbove = Convert.ToInt32(MyDataRow("PlateFixAbove"))
        m_iPlateFixtureBelow = Convert.ToInt32(MyDataRow("PlateFixBelow"))

        'Tab4
        m_iLowPlateType = Convert.ToInt32(MyDataRow("LowPlateType"))
        m_iLowPlateFixtureAbove = Convert.ToInt32(MyDataRow("LowPlateFixAbove"))
        m_iLowPlateFixtureBelow = Convert.ToInt32(MyDataRow("LowPlateFixBelow"))
        m_sLowPlateFixCenters = MyDataRow("LowPlateCenters").ToString

    End Sub



    ''' <summary>
    ''' Reads the fields back by the keys written in Save, then repairs shape values and legacy
    ''' data.
    ''' </summary>
    Public Sub Load(ByVal Filer As ConstructionTypes.IFiler) Implements ConstructionTypes.IRule.Load

        ' Sets the shared joint name on Common each time a saved instance is read.
        Common.JOINTNAME = "HDBoltCageIJCircular"

        ' Data saved before version 1 is treated as seeding, and that run clears bar casing and
        ' washer plates and raises the bolt count.
        Dim bOldRule As Boolean = Filer.ReadVersion() < 1

        m_sColumnName = Convert.ToString(Filer.ReadItem("ColumnName"))
        m_dBasePlateThickness = Convert.ToDouble(Filer.ReadItem("BaseThick"))

        m_iInsertPlane = Convert.ToInt32(Filer.ReadItem("InsertPlane"))
        m_iBoltConfig = Convert.ToInt32(Filer.ReadItem("BoltConfig"))
        m_iProjectOrigin = Convert.ToInt32(Filer.ReadItem("ProjectionOrigin"))
        m_iBoltShapeType = Convert.ToInt32(Filer.ReadItem("BoltShapeType"))

        ' Allowed bolt shape values; anything outside 1, 2 and 4 falls back to I_Type.
        Dim ShapeList As New List(Of Integer)({1, 2, 4})
        If Not ShapeList.Contains(m_iBoltShapeType) Then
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
        ' DirectCast throws InvalidCastException if the stored item is not a String, whereas the
        ' Convert calls coerce other types.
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


        ' Legacy fix-up: casing and washer flags are cleared, and a stored CentersNX of 2 becomes
        ' 3 while 4 stays 4.
        If bOldRule Then
            m_iBarCase = 0
            m_iWasherPlates = 0
            If m_iCentersNX <= 2 Then m_iCentersNX = 3
        End If

    End Sub

    ''' <summary>
    ''' Builds five dialog pages. The property name strings must equal the Save and Load keys;
    ''' fields with no control here, such as CentersDY, CentersNY, BoltArranger, Projection3 and the
    ''' washer and casing values, keep the values from the table or saved data.
    ''' </summary>
    Public Sub GetRulePages(ByVal Builder As ConstructionTypes.IRuleUIBuilder) Implements ConstructionTypes.IRule.GetRulePages

        'Sheet
        Builder.SheetPromptId = 190255
        Builder.FirstPageBitmapIdx = 190031
        Builder.SheetDimension = ConstructionTypes.IRuleUIBuilder.eSheetDimension.eSmall

        'Tab1 - checkpage yes
        Dim p_Bolts As Integer = Builder.BuildRulePage(190460, -1, 190018)
        ' BoltConfig is bound to RULE_HDBoltCage_BoltConfig; CreateObjects later takes the row of
        ' that table whose Key equals the stored value.
        Builder.AddSelectorCustom(p_Bolts, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190470), "BoltConfig", "RULE_HDBoltCage_BoltConfig")
        Builder.AddSelectorCustom(p_Bolts, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190471), "BoltShapeType", "RULE_HDBoltCage_2_ShapeType")
        Builder.AddTextBox(p_Bolts, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190472), "CentersDX", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(p_Bolts, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190473), "CentersNX", GetType(Integer))
        ' Rotation is bound as an angle, and CreateObjects treats the stored value as degrees.
        Builder.AddTextBox(p_Bolts, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190474), "Rotation", GetType(Double), Unit.eUnitType.kAngle)

        Builder.AddTextBox(p_Bolts, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190475), "XOffset", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(p_Bolts, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190476), "YOffset", GetType(Double), Unit.eUnitType.kDistance)
        ' Projection2 becomes the creator's LegExtension.
        Builder.AddTextBox(p_Bolts, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190477), "Projection2", GetType(Double), Unit.eUnitType.kDistance)

        Builder.AddCheckBox(p_Bolts, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190478), "IgnoreInner")

        'Tab2
        Dim p_BasePlate As Integer = Builder.BuildRulePage(190461, -1, 190012)

        Builder.AddSelectorCustom(p_BasePlate, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190480), "ProjectionOrigin", "RULE_HDBoltCage_ProjectionOrigin")
        Builder.AddTextBox(p_BasePlate, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190481), "Projection1", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(p_BasePlate, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190482), "GroutThickness", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(p_BasePlate, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190483), "Embedment", GetType(Double), Unit.eUnitType.kDistance)
        ' ThreadLength1 is edited as free text and becomes the bolts' item note.
        Builder.AddTextBox(p_BasePlate, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190484), "ThreadLength1", GetType(String))

        'Tab3
        Dim p_Nuts As Integer = Builder.BuildRulePage(190462, -1, 190013)

        ' Both fixture selectors use RULE_HDBoltCage_PlateFixture, the same table CreateObjects
        ' loads as dbPlate for the nut and washer calls.
        Builder.AddSelectorCustom(p_Nuts, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190485), "PlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(p_Nuts, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190486), "PlateFixBelow", "RULE_HDBoltCage_PlateFixture")

        'tieBars
        Dim p_Tiebar As Integer = Builder.BuildRulePage(190463, -1, 190014)

        ' Single-entry list passed to GetJointsGUIAllowedShapeRestriction to restrict what the tie
        ' bar profile selector offers.
        Dim lstsTypes As New List(Of String)()
        lstsTypes.Add("D")

        ' The stored TieBarType drives the Select Case on tie bar variants in CreateObjects.
        Builder.AddSelectorCustom(p_Tiebar, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190487), "TieBarType", "RULE_HDBoltCage_TieBarTypesCirc")
        Builder.AddSelector(p_Tiebar, ConstructionTypes.IRuleUIBuilder.eSelectorType.selectorProfile, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190488), "TieBarProfile", Common.GetJointsGUIAllowedShapeRestriction("HDBoltCage", "TieBarProfile", lstsTypes))
        Builder.AddTextBox(p_Tiebar, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190489), "TieBarCenters", GetType(String))
        'Tab4
        Dim p_LowPlate As Integer = Builder.BuildRulePage(190464, -1, 190015)

        ' LowPlateType is the Key looked up in RULE_HDBoltCage_PlateConfig.
        Builder.AddSelectorCustom(p_LowPlate, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190490), "LowPlateType", "RULE_HDBoltCage_PlateConfig")
        Builder.AddSelectorCustom(p_LowPlate, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190491), "LowPlateFixAbove", "RULE_HDBoltCage_PlateFixture")
        Builder.AddSelectorCustom(p_LowPlate, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190492), "LowPlateFixBelow", "RULE_HDBoltCage_PlateFixture")
        Builder.AddTextBox(p_LowPlate, DatabaseAccess.AstCrtlDb.Instance.readUPS_PRP(190493), "LowPlateCenters", GetType(String))

    End Sub
#End Region


    ''' <summary>
    ''' Rebuilds all parts from the stored inputs and fields in one pass. An exception anywhere in
    ''' the Try only prints a message, and SetCreatedObjects still receives whatever was collected
    ''' before the failure, so partial results stay attached to the joint.
    ''' </summary>
    Public Sub CreateObjects() Implements ConstructionTypes.IRule.CreateObjects

        ' Never changes, so the weld test against it below depends on bNoTieBars alone.
        Dim bAllSegmentsCagedBolts As Boolean = True

        Dim myJoint As IJoint = TryCast(DatabaseManager.Open(JointId), IJoint)

        Dim inputObjects As IEnumerable(Of FilerObject) = myJoint.InputObjects
        ' Running counters for welds, plates and nut and washer sets; the same variables go to
        ' every create helper.
        Dim iWeldIndex As Integer = 0
        Dim iPlateIndex As Integer = 0
        Dim iNutWasherIndex As Integer = 0

        ' Every helper adds its created objects here, and the list goes to the joint once at the
        ' end.
        Dim CreatedObjectList As New List(Of CreatedObjectInformation)

        Try

            ' Input 0 is the column and input 1 the base plate, in the order Query stored them.
            If inputObjects.Count = 2 Then
                Dim fo1 As FilerObject = inputObjects.ElementAt(0)
                Dim fo2 As FilerObject = inputObjects.ElementAt(1)

                If Not fo1 Is Nothing AndAlso Not fo2 Is Nothing Then

                    '------------------------------------------------------------
                    'Get Data From Database
                    '------------------------------------------------------------
                    Dim bData = (From myRow In GetDatabaseData("RULE_HDBoltCage_BoltConfig") Where myRow.Field(Of Integer)("Key") = m_iBoltConfig Select myRow).First

                    ' The bolt configuration row above is picked with First, which throws when no
                    ' row has Key equal to BoltConfig; the Catch then leaves the joint with no
                    ' created objects. The nut, washer and fixture tables are loaded once here and
                    ' passed to every nut and washer call.
                    Dim dbNuts = GetDatabaseData("RULE_HDBoltCage_Nut")
                    Dim dbWasher = GetDatabaseData("RULE_HDBoltCage_Washer")

                    Dim dbPlate = GetDatabaseData("RULE_HDBoltCage_PlateFixture")

                    ' The lower plate row is chosen the same way, by LowPlateType, and throws the
                    ' same way when the key is absent.
                    Dim baseData = (From myRow In GetDatabaseData("RULE_HDBoltCage_PlateConfig") Where myRow.Field(Of Integer)("Key") = m_iLowPlateType Select myRow).First


                    'z location of nuts and washers above master bolts ONLY
                    Dim dNutsWasherAddZabove As Double = 0 'temp
                    ' The top nut and washer height is computed unless the mode is
                    ' eNoBasePlateLowerNutFixing; it stays 0 otherwise and is only added to the
                    ' plate thickness for Proj_TON.
                    If m_iProjectOrigin <> eHDProjectionType.eNoBasePlateLowerNutFixing Then
                        dNutsWasherAddZabove = GetNutsWasherHeight(m_iPlateFixtureAbove, dbPlate, dbNuts, dbWasher)
                    End If

                    'read custom Pice  list
                    Dim cTieBarCenters As List(Of Double) = Strings.GetSpacings(m_sTieBarCenters)
                    ' Both spacing strings are parsed before the bolts exist; an empty list skips
                    ' the tie bar or lower plate loop.
                    Dim cLowPlateFixtureCenters As List(Of Double) = Strings.GetSpacings(m_sLowPlateFixCenters)

                    ' Bolt profile and material come from the configuration row, replacing the
                    ' stored BoltProfile; the profile's H1 value becomes dBoltSize, used for the
                    ' hole diameter and the tie bar offsets.
                    m_sBoltProfile = bData("BoltProfile").ToString
                    Dim sBoltMaterial As String = bData("BoltMaterial").ToString
                    Dim dBoltSize As Double = ProfilesManager.GetProfileType(New ProfileName(m_sBoltProfile)).GetDSTVValues().H1

                    ' TryCast gives Nothing for a wrong type, which fails on the next use and ends
                    ' in the Catch.
                    Dim Column As StraightBeam = TryCast(fo1, StraightBeam)
                    Dim baseplate As Plate = TryCast(fo2, Plate)

                    'Fields
                    m_sColumnName = Column.ProfName.ToString
                    ' Refreshing these keeps the saved matching keys in step with the current
                    ' column and plate.
                    m_dBasePlateThickness = baseplate.Thickness


                    Dim ColumnPoint As Point3d


                    '-----------------------------------------------------------------------------------------
                    'Define Hole Data - used by all plates
                    '-----------------------------------------------------------------------------------------
                    Dim Hole As Common.HoleData
                    With Hole
                        ' Hole diameter is bolt size plus the HoleClear column, so H1 20 and
                        ' HoleClear 2 give 22. The same Hole value serves every plate, with
                        ' DrillPoints set just before each plate is made.
                        .Diameter = dBoltSize + Convert.ToDouble(bData("HoleClear"))
                        .HoleArranger = New RectangularArranger(New Matrix2d, 0, 0, 1, 1)
                        .HoleType = Contours.Hole.eHoleType.kRound
                    End With


                    '-----------------------------------------------------------------------------------------
                    'Define Insert point and Direction
                    '-----------------------------------------------------------------------------------------

                    Dim intersectRay As New IntersectionRay(baseplate, BodyContext.eBodyContext.kNormal, 500, 500)

                    ' Filled by IntersectWith and not read afterwards.
                    Dim intIndex As Integer = 0

                    ' Casts a ray from the column start along the column toward its end through
                    ' the base plate body; without a hit nothing is built and the joint gets an
                    ' empty list.
                    If intersectRay.IntersectWith(Column.GetPointAtStart,
                                                  GetVectorBetweenPoints(Column.GetPointAtStart, Column.GetPointAtEnd),
                                                  intIndex) Then
                        '-----------------------------------------------------------
                        'ColumnPoint - point support use by hd creator
                        '------------------------------------------------------------
                        ColumnPoint = intersectRay.GetLowestZPoint()
                        ' ColumnPoint is the lowest-Z intersection with the plate and becomes the
                        ' creator's reference point.
                        Dim HDAnchorbolt As New HDCreator(CType(m_iBoltShapeType, Enums.eHDCreateType),
                                                          CType(m_iProjectOrigin, Enums.eHDProjectionType),
                                                          ColumnPoint)


                        '---------------------------------------------------------------------------------
                        'CONTROL STARTS HERE
                        '---------------------------------------------------------------------------------
                        '-----------------------------------------------------------------------
                        'Get end of hd
                        '-----------------------------------------------------------
                        Dim ColumnEnding As Beam.eEnd = Beam.eEnd.kBoth
                        ' Picks, through ColumnEnding, the column end whose local axes orient the
                        ' cage; the Select below handles only kStart and kEnd.
                        GetCloesetEndPoint(Column, ColumnPoint, ColumnEnding)


                        '---------------------------------------------------------------------
                        'Set HD Creator insert vectors
                        '--------------------------------------------------------------------
                        Dim LocalAxis As Matrix3d = Nothing

                        Select Case ColumnEnding
                            Case Beam.eEnd.kStart
                                LocalAxis = Column.PhysCSStart
                            Case Beam.eEnd.kEnd
                                LocalAxis = Column.PhysCSEnd
                        End Select

                        HDAnchorbolt.SetInsertVectors(LocalAxis)


                        '------------------------------------------------------------
                        'Hook up HD to base plate must be first
                        '-----------------------------------------------------------
                        HDAnchorbolt.BasePlateThickness = baseplate.Thickness

                        ' Degrees to radians, so 90 becomes about 1.5708.
                        HDAnchorbolt.Rotation_Rad = DegreesToRadians(m_dRotation)
                        HDAnchorbolt.SetOffset(m_dXOffset, m_dYOffset)

                        HDAnchorbolt.LegExtension = m_dProjection2

                        'm_dRadius
                        Dim iRadius_Type As Integer = Convert.ToInt32(bData("RadiusType"))
                        ' RadiusType in the configuration row decides whether Radius is read as a
                        ' number or evaluated as a formula against the bolt profile; any other
                        ' type leaves the creator's Radius as it was.
                        Select Case iRadius_Type
                            Case HDCreator.eRadiusType.Constant
                                HDAnchorbolt.Radius = Convert.ToDouble(bData("Radius"))
                            Case HDCreator.eRadiusType.FromFormula
                                HDAnchorbolt.Radius = GetDiameterFromFormula(bData("Radius").ToString, m_sBoltProfile)
                        End Select

                        HDAnchorbolt.SetSpacing(m_dCentersDX, m_dCentersDY, m_iCentersNX, m_iCentersNY)
                        HDAnchorbolt.SetItemNote = m_sThreadNote
                        ' The thickness passed here includes the top nut and washer height only
                        ' for Proj_TON: a plate of 25 with a nut stack of 30 gives 55, while other
                        ' modes pass 25.
                        HDAnchorbolt.ProjectionFromUBP = GetProjectionFromUBP(m_iProjectOrigin, m_dProjection1, baseplate.Thickness + If(m_iProjectOrigin = eHDProjectionType.Proj_TON, dNutsWasherAddZabove, 0), m_dGrout)
                        ' Grout thickness is added to the embedment before it goes to the creator,
                        ' so the defaults 300 and 30 give 330.
                        HDAnchorbolt.EmbedmentFromUBP = m_dEmbedment + m_dGrout

                        HDAnchorbolt.BarProfile = m_sBoltProfile
                        HDAnchorbolt.Material = sBoltMaterial
                        ' Convert.ToInt16 then CBool: 0 gives False and any non-zero value True.
                        HDAnchorbolt.FlipCircularBoltVector = CBool(Convert.ToInt16(m_iIgnoreInner))
                        HDAnchorbolt.SetCageShape = Enums.eCageShape.CageCircular
                        HDAnchorbolt.CageBoltArranger = CType(m_iBoltArranger, Enums.eCageBoltArranger)

                        'collect objects
                        Dim HDpartssolids As New List(Of FilerObject)
                        Dim CreatedMembers As New List(Of PolyBeam)

                        '---------------------------------------------------------------------
                        Dim bNoTieBars As Boolean = True
                        '------------------------------------------------------------------------------
                        If HDAnchorbolt.Create(CreatedMembers) = True Then
                            '------------------------------------------------------------
                            'Collect Main Parts
                            '------------------------------------------------------------
                            Dim GenNoMasterBolts As Integer = 0
                            'collect parts
                            For Each boltBeam As PolyBeam In CreatedMembers
                                ' Each bolt member joins the weld list and is registered as
                                ' Anchor_Bolt with a running number starting at 0.
                                HDpartssolids.Add(boltBeam)
                                FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(boltBeam, CreatedObjectList, "Anchor_Bolt", GenNoMasterBolts)
                                GenNoMasterBolts += 1
                            Next


                            '--------------------------------------------------------------
                            'Create nuts and washers
                            '-----------------------------------------------------
                            For Each cBolt As BoltGroup In HDAnchorbolt.p_CreatedBolts

                                'Nut at top
                                If m_iPlateFixtureAbove > 0 Then
                                    ' Each bolt group gets its own list so its fixtures can be
                                    ' attached to that group and also added to the weld list.
                                    Dim m_hPartList As New List(Of FilerObject)
                                    CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureAbove, eHDCageSide.Above, cBolt.GetUpperPoints, HDAnchorbolt.InsertMatrix, dbPlate, dbNuts, dbWasher, CreatedObjectList, iNutWasherIndex, m_hPartList)
                                    If m_hPartList.Count > 0 Then
                                        HDpartssolids.AddRange(m_hPartList)
                                        cBolt.AddParts = m_hPartList
                                    End If
                                End If

                                'Nut at bottom
                                If m_iPlateFixtureBelow > 0 Then
                                    Dim m_hPartList As New List(Of FilerObject)
                                    CreateNutsWasher(m_sBoltProfile, m_iPlateFixtureBelow, eHDCageSide.Below, cBolt.GetLowerPoints, HDAnchorbolt.InsertMatrix, dbPlate, dbNuts, dbWasher, CreatedObjectList, iNutWasherIndex, m_hPartList)
                                    If m_hPartList.Count > 0 Then
                                        HDpartssolids.AddRange(m_hPartList)
                                        cBolt.AddParts = m_hPartList
                                    End If
                                End If

                            Next

                            '-----------------------------------------------------------
                            'Create Internal Pieces
                            '------------------------------------------------------------

                            '----------------------------------------------------------------------------
                            'Create Tie bars
                            '----------------------------------------------------------------------------

                            Dim OffsetFromMasterCircle As Double = 00
                            ' Passed to every CreateTieBars call, across all rings.
                            Dim GenTieBar As Integer = 0
                            ' Looked up before the tie bar type check, so a profile that does not
                            ' resolve aborts creation even when TieBarType is 0.
                            Dim m_dBarSize As Double = ProfilesManager.GetProfileType(New ProfileName(m_sTieBarProfile)).GetDSTVValues().H1

                            If m_iTieBarType > 0 Then
                                For Each Spacing As Double In cTieBarCenters
                                    ' Offsets accumulate as negative values: spacings 100 and 150
                                    ' give rings at -100 and -250 from the master circle.
                                    OffsetFromMasterCircle -= Spacing
                                    Dim movePoint As Point3d = Nothing
                                    ' Returns the points at that offset and fills movePoint, which
                                    ' only type 4 uses.
                                    Dim CollectPoints As List(Of Point3d) = HDAnchorbolt.GetPointsAtOffset(OffsetFromMasterCircle, movePoint)

                                    ' An offset that yields no points skips that ring.
                                    If CollectPoints.Count > 0 Then


                                        Select Case m_iTieBarType
                                            Case 0
                                                'nothing
                                            Case 1

                                                'Create Tiebars Ring
                                                Dim TieBarsList As List(Of FilerObject)

                                                ' Types 1 and 2 differ only in the seventh argument,
                                                ' half the bolt size against 0; both pass the sum of
                                                ' bolt and bar half sizes twice, so bolt 20 and bar
                                                ' 10 give 15.
                                                TieBarsList = CreateTieBars(m_sTieBarProfile,
                                                                        CollectPoints,
                                                                         dBoltSize / 2 + m_dBarSize / 2,
                                                                         dBoltSize / 2 + m_dBarSize / 2,
                                                                         True, True,
                                                                         dBoltSize / 2,
                                                                         CreatedObjectList, GenTieBar, False, Nothing)

                                                HDpartssolids.AddRange(TieBarsList)
                                                ' Any ring created here switches the welding below
                                                ' from per-group welds to one weld over all parts.
                                                bNoTieBars = False
                                            Case 2
                                                'Create Tiebars Ring
                                                Dim TieBarsList As List(Of FilerObject)

                                                TieBarsList = CreateTieBars(m_sTieBarProfile,
                                                                        CollectPoints,
                                                                         dBoltSize / 2 + m_dBarSize / 2,
                                                                         dBoltSize / 2 + m_dBarSize / 2,
                                                                         True, True,
                                                                         0,
                                                                         CreatedObjectList, GenTieBar, False, Nothing)

                                                HDpartssolids.AddRange(TieBarsList)
                                                bNoTieBars = False
                                            Case 3
                                                'Create Circular Tiebars Ring
                                                Dim TieBarsList As List(Of FilerObject)

                                                ' Type 3 passes False as the second flag where types
                                                ' 1 and 2 pass True.
                                                TieBarsList = CreateTieBars(m_sTieBarProfile,
                                                                        CollectPoints,
                                                                         dBoltSize / 2 + m_dBarSize / 2,
                                                                         dBoltSize / 2 + m_dBarSize / 2,
                                                                         True, False,
                                                                         0,
                                                                         CreatedObjectList, GenTieBar, False, Nothing)

                                                HDpartssolids.AddRange(TieBarsList)
                                                bNoTieBars = False

                                            Case 4
                                                'Create Circular Tiebars - centered on bolts
                                                Dim TieBarsList As List(Of FilerObject)

                                                ' Type 4 is type 3 plus the trailing True flag and
                                                ' movePoint.
                                                TieBarsList = CreateTieBars(m_sTieBarProfile,
                                                                        CollectPoints,
                                                                         dBoltSize / 2 + m_dBarSize / 2,
                                                                         dBoltSize / 2 + m_dBarSize / 2,
                                                                         True, False,
                                                                         0,
                                                                         CreatedObjectList, GenTieBar, True, movePoint)

                                                HDpartssolids.AddRange(TieBarsList)
                                                bNoTieBars = False
                                            Case Else
                                                'nothing
                                        End Select
                                    End If
                                Next
                            End If

                            ' Reset so the lower plate spacings count from the master circle again
                            ' rather than from the last tie bar ring.
                            OffsetFromMasterCircle = 0

                            '--------------------------------------------------------------------------
                            'Create base plates
                            '--------------------------------------------------------------------------
                            Dim iPlateType As Integer = Convert.ToInt32(baseData("PlateType"))

                            ' The lower plate block runs unless PlateType equals LowerPlateNone.
                            If iPlateType <> LowPlateType.LowerPlateNone Then


                                ' SizeX and SizeY are token expressions evaluated against the bolt
                                ' profile; flat plates add them to the cage size.
                                Dim dSizeX As Double = EvaluateTokenValues(baseData("SizeX").ToString, m_sBoltProfile)
                                Dim dSizeY As Double = EvaluateTokenValues(baseData("SizeY").ToString, m_sBoltProfile)
                                Dim cageWidth As Double = HDAnchorbolt.GetCageSize(Enums.eCageDirection.CageDirection_X)
                                Dim cageheight As Double = HDAnchorbolt.GetCageSize(Enums.eCageDirection.CageDirection_Y)

                                ' Same cumulative offset scheme as the tie bars, one plate level
                                ' per spacing.
                                For Each Spacing In cLowPlateFixtureCenters
                                    OffsetFromMasterCircle -= Spacing
                                    Dim movePoint As Point3d = Nothing
                                    Dim CollectPoints As List(Of Point3d) = HDAnchorbolt.GetPointsAtOffset(OffsetFromMasterCircle, movePoint)

                                    ' uZ and lZ shift the upper and lower nut sets along the
                                    ' insert Z axis from the points: flat plates shift only the
                                    ' upper set by the thickness, curved plates shift both, and no
                                    ' plate shifts neither.
                                    Dim uZ As Double = 0
                                    Dim lZ As Double = 0
                                    Dim isCurvedPlate As Boolean = False
                                    Dim isClosingPlateDropped As Boolean = False
                                    If CollectPoints.Count > 0 Then

                                        ' Perimeter-sorted points drill the flat plates; curved
                                        ' plates use CollectPoints in the order returned.
                                        Dim DrillPoints As List(Of Point3d) = GetPointsSortedForPerimeter(CollectPoints)

                                        Select Case iPlateType
                                            Case 0 'standard

                                                Hole.DrillPoints = DrillPoints
                                                ' Flat plate of cage size plus SizeX by cage size
                                                ' plus SizeY at movePoint, oriented by the insert
                                                ' matrix X and Y axes; a cage width of 400 with
                                                ' SizeX 100 gives 500.
                                                CreateRefPlateAtPoint(CreatedObjectList,
                                                                      cageWidth + dSizeX,
                                                                      cageheight + dSizeY,
                                                                      Convert.ToDouble(baseData("Thickness")),
                                                                      movePoint,
                                                                      GetMatrixComponent(HDAnchorbolt.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector),
                                                                      GetMatrixComponent(HDAnchorbolt.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector), 0, 0, Hole,
                                                                      HDpartssolids, iPlateIndex,
                                                                      Enums.eCageShape.CageCircular)

                                                uZ = Convert.ToDouble(baseData("Thickness"))

                                            Case 1 ' curved Plates

                                                ' One curved plate per neighbouring pair of points,
                                                ' closing back to point 0; plates starting at odd
                                                ' indexes are moved along -Z by one thickness so
                                                ' neighbouring plates lie at alternate levels.
                                                isCurvedPlate = True
                                                Dim PlateDirection As Vector3d = GetMatrixComponent(HDAnchorbolt.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector)

                                                uZ = Convert.ToDouble(baseData("Thickness"))
                                                lZ = Convert.ToDouble(baseData("Thickness"))

                                                ' Needs at least two points, since GetRange(iPoint,
                                                ' 2) takes each point and the next.
                                                For iPoint As Integer = 0 To CollectPoints.Count - 1

                                                    ' Cases are checked in order, so with two points
                                                    ' index 1 is handled as the closing plate.
                                                    Select Case iPoint

                                                        Case 0 'first

                                                            Hole.DrillPoints = CollectPoints.GetRange(iPoint, 2)

                                                        ' Closing plate from the last point to point 0. With
                                                        ' 6 points the last index 5 is odd, so it drops one
                                                        ' thickness like the other odd plates; with 5 points
                                                        ' the last index 4 is even, so it drops two
                                                        ' thicknesses and sets the flag that moves the lower
                                                        ' nuts to the Circ variants.
                                                        Case CollectPoints.Count - 1 'last

                                                            If IsOdd(iPoint) Then 'first Point is even

                                                                Hole.DrillPoints = New List(Of Point3d) From
                                                            {GetPointInDirection(CollectPoints(iPoint), PlateDirection, -uZ),
                                                             GetPointInDirection(CollectPoints(0), PlateDirection, -uZ)}
                                                            Else
                                                                Hole.DrillPoints = New List(Of Point3d) From
                                                            {GetPointInDirection(CollectPoints(iPoint), PlateDirection, -2 * uZ),
                                                             GetPointInDirection(CollectPoints(0), PlateDirection, -2 * uZ)}
                                                                isClosingPlateDropped = True
                                                            End If

                                                        Case Else
                                                            ' Odd start index: both ends drop one thickness;
                                                            ' even start index: both stay on the points.
                                                            If IsOdd(iPoint) Then 'first Point is even

                                                                Hole.DrillPoints = GetPointsAdjustedByVector(CollectPoints.GetRange(iPoint, 2), PlateDirection, -uZ)

                                                            Else

                                                                Hole.DrillPoints = CollectPoints.GetRange(iPoint, 2)

                                                            End If

                                                    End Select


                                                    ' dSizeX and dSizeY are passed as they are here, not
                                                    ' added to a cage size.
                                                    CreateRefPlateBetweenPoints(CreatedObjectList, Convert.ToDouble(baseData("Thickness")), PlateDirection, dSizeX, dSizeY, 0, Hole, HDpartssolids, iPlateIndex)
                                                Next

                                            Case 2 'horizontal
                                                Hole.DrillPoints = DrillPoints
                                                ' The horizontal type repeats the flat plate call
                                                ' but passes twice SizeX and SizeY in the two
                                                ' arguments that are 0 for type 0.
                                                CreateRefPlateAtPoint(CreatedObjectList,
                                                                        cageWidth + dSizeX,
                                                                        cageheight + dSizeY,
                                                                        Convert.ToDouble(baseData("Thickness")),
                                                                        movePoint,
                                                                        GetMatrixComponent(HDAnchorbolt.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_XVector),
                                                                        GetMatrixComponent(HDAnchorbolt.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_YVector), dSizeX * 2, dSizeY * 2, Hole,
                                                                        HDpartssolids, iPlateIndex,
                                                                        Enums.eCageShape.CageCircular)

                                                uZ = Convert.ToDouble(baseData("Thickness"))

                                            ' With no plate uZ and lZ stay 0, so the nut sets sit
                                            ' on the points.
                                            Case 3 'No baseplate
                                                'do nothing
                                        End Select


                                        '----------------------------------------------------------------------------
                                        'Create Nuts and washers
                                        '----------------------------------------------------------------------------


                                        If m_iLowPlateFixtureAbove > 0 Then
                                            ' A dropped closing plate switches the upper nuts to
                                            ' the Circ variant of the point shift; otherwise every
                                            ' point is shifted by uZ.
                                            If isCurvedPlate AndAlso isClosingPlateDropped Then
                                                CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureAbove, eHDCageSide.Above, GetPointsAdjustedByVectorCircUp(CollectPoints, GetMatrixComponent(HDAnchorbolt.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), uZ),
                                            HDAnchorbolt.InsertMatrix, dbPlate, dbNuts, dbWasher, CreatedObjectList, iNutWasherIndex, HDpartssolids)

                                            Else

                                                CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureAbove, eHDCageSide.Above, GetPointsAdjustedByVector(CollectPoints, GetMatrixComponent(HDAnchorbolt.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), uZ),
                                            HDAnchorbolt.InsertMatrix, dbPlate, dbNuts, dbWasher, CreatedObjectList, iNutWasherIndex, HDpartssolids)
                                            End If

                                        End If

                                        ' Lower nuts shift along the reversed insert Z by lZ and
                                        ' are added straight to the weld list rather than to a
                                        ' bolt group.
                                        If m_iLowPlateFixtureBelow > 0 Then
                                            If isCurvedPlate AndAlso isClosingPlateDropped Then
                                                CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureBelow, eHDCageSide.Below, GetPointsAdjustedByVectorCircDn(CollectPoints, GetVectorInverse(GetMatrixComponent(HDAnchorbolt.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False), lZ),
                                            HDAnchorbolt.InsertMatrix, dbPlate, dbNuts, dbWasher, CreatedObjectList, iNutWasherIndex, HDpartssolids)
                                            Else
                                                CreateNutsWasher(m_sBoltProfile, m_iLowPlateFixtureBelow, eHDCageSide.Below, GetPointsAdjustedByVector(CollectPoints, GetVectorInverse(GetMatrixComponent(HDAnchorbolt.InsertMatrix, Geometry.norvalin_eMatrixVectors.norvalin_ZVector), False), lZ),
                                            HDAnchorbolt.InsertMatrix, dbPlate, dbNuts, dbWasher, CreatedObjectList, iNutWasherIndex, HDpartssolids)
                                            End If

                                        End If
                                    End If
                                Next
                            End If

                        End If

                        '--------------------------------------------------------------------------------------------------
                        'Create Welds
                        '----------------------------------------------------------------------------------
                        If m_iProjectOrigin = eHDProjectionType.eNoBasePlateLowerNutFixing Then
                            'Bolt group
                            HDpartssolids.Add(baseplate)
                            ' In eNoBasePlateLowerNutFixing mode the base plate joins the parts
                            ' and one fillet bevel weld, given the value 6, ties everything at the
                            ' cage origin. The welding here runs whether or not Create succeeded.
                            CreateWeldAt(CreatedObjectList, eWeldType.weldTypeFilletBevel, 6,
                                HDpartssolids.ToArray, HDAnchorbolt.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, iWeldIndex)

                        ElseIf bNoTieBars = True Then

                            ' Holds whenever no tie bar was made, since bAllSegmentsCagedBolts is
                            ' always True; each bolt group then gets its own slot weld at its
                            ' WeldPoint.
                            If bNoTieBars = bAllSegmentsCagedBolts Then

                                For Each boltGroup In HDAnchorbolt.p_CreatedBolts

                                    CreateWeldAt(CreatedObjectList, eWeldType.weldTypeSlotSquare, 3,
                                                 boltGroup.GetBoltGroupObjects.ToArray, boltGroup.WeldPoint, Vector3d.kXAxis, Vector3d.kYAxis, iWeldIndex)

                                Next
                            End If
                        Else
                            ' With tie bars present, one slot weld joins all collected parts at
                            ' the cage origin.
                            CreateWeldAt(CreatedObjectList, eWeldType.weldTypeSlotSquare, 3,
                                        HDpartssolids.ToArray, HDAnchorbolt.HDCageOrigin, Vector3d.kXAxis, Vector3d.kYAxis, iWeldIndex)
                        End If

                        '---------------------------------------------------------------------------------------------------------

                    End If

                End If
            End If

        Catch ex As Exception
            ' Only reports the error; the method still goes on to SetCreatedObjects.
            AcadToolFunctions.PrintMessage("Error/Exception Create Objects - " & ex.Message, True)

        End Try

        ' Runs after the Try, so objects created before a failure are still attached.
        myJoint.SetCreatedObjects(CreatedObjectList, True)

    End Sub


    ''' <summary>
    ''' Gives as result the table name
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTableName() As String Implements ConstructionTypes.IRule.GetTableName

        ' Same defaults table that loadDefaultValues reads, named here with the AstorRules prefix.
        Return "AstorRules.RULE_HDBoltCage_6"

    End Function

    ''' <summary>
    ''' Query and CreateObjects both open the joint through this id, so it must be set before either
    ''' runs.
    ''' </summary>
    Public Property JointId As ObjectId Implements ConstructionTypes.IRuleForDBObjects.JointId
        Get
            Return mJointID
        End Get
        Set(ByVal Value As ObjectId)
            mJointID = Value
        End Set
    End Property

End Class
