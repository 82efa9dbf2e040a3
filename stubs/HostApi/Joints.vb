' Stand-in for the CAD host's API: the joint and rule interfaces the plug-in implements and calls,
' and the plain stand-ins the host would hand in (joint, picking UI, filer, page builder).
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.DotNetRoots.Units

Namespace Autodesk.AdvanceSteel.ConstructionTypes
    Public Enum eObjectsAttribute
        e_IsJointPart = 1
        e_IsSymb2DAssistant = 2
        e_IsOptionalPart = 4
        e_IsDependent = 8
    End Enum

    ''' <summary>0 is success, 1 a cancelled pick, 2 a pick that gave nothing.</summary>
    Public Enum eUIErrorCodes
        eNoError = 0
        eCancel = 1
        eRTCancel = 2
    End Enum

    ' Selection filters: a column (163) or a base plate (30287).
    Public Enum eFilterType
        kBeam = 163
        kPlateBase = 30287
    End Enum

    Public Class CreatedObjectInformation
        Public Property CreatedObject As FilerObject
        Public Property JointTransferId As String
        Public Property Attributes As eObjectsAttribute()
    End Class

    Public MustInherit Class IUI
        Public MustOverride Function SelectObjects(Filter As Integer, ByRef ErrorCode As eUIErrorCodes) As FilerObject()
    End Class

    Public Interface IFiler
        Sub WriteVersion(Version As Integer)
        Function ReadVersion() As Integer
        Sub WriteItem(Value As Object, Key As String)
        Function ReadItem(Key As String) As Object
    End Interface

    Public MustInherit Class IRuleUIBuilder
        Enum eSheetDimension
            eSmall = 0
        End Enum
        ''' <summary>The profile selector.</summary>
        Enum eSelectorType
            selectorProfile = 0
        End Enum
        Public Property SheetPromptId As Integer
        Public Property FirstPageBitmapIdx As Integer
        Public Property SheetDimension As eSheetDimension
        Public MustOverride Function BuildRulePage(PromptId As Integer, Parent As Integer, BitmapIdx As Integer) As Integer
        Public MustOverride Sub AddSelectorCustom(Page As Integer, Prompt As String, Key As String, TableName As String)
        Public MustOverride Sub AddSelector(Page As Integer, Selector As eSelectorType, Prompt As String, Key As String, Allowed As String())
        Public MustOverride Sub AddTextBox(Page As Integer, Prompt As String, Key As String, ValueType As Type, Optional UnitType As Unit.eUnitType = Unit.eUnitType.kDistance)
        Public MustOverride Sub AddCheckBox(Page As Integer, Prompt As String, Key As String)
    End Class

    Public Interface IRuleForDBObjects
        Property JointId As ObjectId
    End Interface

    Public Interface IRule
        Inherits IRuleForDBObjects
        Sub Query(UI As IUI)
        Sub Save(Filer As IFiler)
        Sub Load(Filer As IFiler)
        Sub GetRulePages(Builder As IRuleUIBuilder)
        Sub CreateObjects()
        Function GetTableName() As String
    End Interface

    Public Interface IJoint
        ReadOnly Property InputObjects As IEnumerable(Of FilerObject)
        Sub SetInputObjects(Objects As IEnumerable(Of FilerObject), Indices As Integer())
        Sub SetCreatedObjects(Objects As List(Of CreatedObjectInformation), Replace As Boolean)
    End Interface

    ''' <summary>A joint in the model: holds its rule, its input objects and what the rule built.</summary>
    Public Class Joint
        Inherits FilerObject
        Implements IJoint
        Public ReadOnly Property Rule As IRule
        Public ReadOnly Property CreatedObjects As New List(Of CreatedObjectInformation)
        Private m_Inputs As New List(Of FilerObject)

        Public Sub New(Rule As IRule)
            Me.Rule = Rule
            WriteToDb()
        End Sub
        Public ReadOnly Property InputObjects As IEnumerable(Of FilerObject) Implements IJoint.InputObjects
            Get
                Return m_Inputs
            End Get
        End Property
        Public Sub SetInputObjects(Objects As IEnumerable(Of FilerObject), Indices As Integer()) Implements IJoint.SetInputObjects
            m_Inputs = Objects.ToList()
        End Sub
        Public Sub SetCreatedObjects(Objects As List(Of CreatedObjectInformation), Replace As Boolean) Implements IJoint.SetCreatedObjects
            If Replace Then CreatedObjects.Clear()
            CreatedObjects.AddRange(Objects)
        End Sub
    End Class

    ''' <summary>Answers each pick with the next object it was given; when none is left, the pick
    ''' is cancelled.</summary>
    Public Class ScriptedUI
        Inherits IUI
        Private ReadOnly m_Answers As Queue(Of FilerObject)
        Public Sub New(ParamArray Answers As FilerObject())
            m_Answers = New Queue(Of FilerObject)(Answers)
        End Sub
        ''' <summary>
        ''' Filter is ignored here, and the next queued object is returned whatever its kind. The
        ''' host's picking UI, by contrast, only lets the user pick objects that match the filter.
        ''' </summary>
        Public Overrides Function SelectObjects(Filter As Integer, ByRef ErrorCode As eUIErrorCodes) As FilerObject()
            If m_Answers.Count = 0 Then
                ErrorCode = eUIErrorCodes.eCancel
                Return {}
            End If
            ErrorCode = eUIErrorCodes.eNoError
            Return {m_Answers.Dequeue()}
        End Function
    End Class

    ''' <summary>Keeps written items by key, as a property dialog's storage does.</summary>
    Public Class KeyFiler
        Implements IFiler
        Public ReadOnly Property Items As New Dictionary(Of String, Object)
        Public Property Version As Integer
        Public Sub WriteVersion(Version As Integer) Implements IFiler.WriteVersion
            Me.Version = Version
        End Sub
        Public Function ReadVersion() As Integer Implements IFiler.ReadVersion
            Return Version
        End Function
        Public Sub WriteItem(Value As Object, Key As String) Implements IFiler.WriteItem
            Items(Key) = Value
        End Sub
        Public Function ReadItem(Key As String) As Object Implements IFiler.ReadItem
            Dim value As Object = Nothing
            Items.TryGetValue(Key, value)
            Return value
        End Function
    End Class

    ''' <summary>Records the pages and controls a rule builds, so they can be listed.</summary>
    Public Class PageRecorder
        Inherits IRuleUIBuilder
        Public ReadOnly Property Pages As New List(Of String)
        Public ReadOnly Property Controls As New List(Of (Page As Integer, Kind As String, Prompt As String, Key As String))
        Public Overrides Function BuildRulePage(PromptId As Integer, Parent As Integer, BitmapIdx As Integer) As Integer
            Pages.Add(PromptId.ToString())
            Return Pages.Count - 1
        End Function
        Public Overrides Sub AddSelectorCustom(Page As Integer, Prompt As String, Key As String, TableName As String)
            Controls.Add((Page, "list " & TableName, Prompt, Key))
        End Sub
        Public Overrides Sub AddSelector(Page As Integer, Selector As IRuleUIBuilder.eSelectorType, Prompt As String, Key As String, Allowed As String())
            Controls.Add((Page, "profile " & String.Join("|", Allowed), Prompt, Key))
        End Sub
        Public Overrides Sub AddTextBox(Page As Integer, Prompt As String, Key As String, ValueType As Type, Optional UnitType As Unit.eUnitType = Unit.eUnitType.kDistance)
            Controls.Add((Page, "text " & ValueType.Name, Prompt, Key))
        End Sub
        Public Overrides Sub AddCheckBox(Page As Integer, Prompt As String, Key As String)
            Controls.Add((Page, "check", Prompt, Key))
        End Sub
    End Class
End Namespace
