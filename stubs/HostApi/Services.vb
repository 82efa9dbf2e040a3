' Stand-in for the CAD host's API: the rule tables, string tables, profiles, drawing units, blocks
' and messages. Tables and profiles are read from files beside the running program.
Imports System.Data
Imports System.IO

Namespace Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
    ''' <summary>The rule tables, read from AstorRules.xml (a DataSet with inline schema).</summary>
    Public Class AstorRules
        ''' <summary>
        ''' This singleton reads AstorRules.xml once, so every test sees one shared DataSet, and a
        ''' table removed from it stays removed until it is added back.
        ''' </summary>
        Public Shared ReadOnly Property Instance As New AstorRules
        Private ReadOnly m_Tables As New DataSet
        Private Sub New()
            Dim path As String = IO.Path.Combine(AppContext.BaseDirectory, "AstorRules.xml")
            ' If the file is missing, the DataSet stays empty, TableExist is false for every name,
            ' and ReadTable gives Nothing.
            If File.Exists(path) Then m_Tables.ReadXml(path)
        End Sub
        Public Function TableExist(Name As String) As Boolean
            Return m_Tables.Tables.Contains(Name)
        End Function
        Public Function ReadTable(Name As String) As DataTable
            Return m_Tables.Tables(Name)
        End Function
    End Class

    ''' <summary>The host's string tables cannot be had: each string is its id as text.</summary>
    Public Class AstCrtlDb
        Public Shared ReadOnly Property Instance As New AstCrtlDb
        Public Function readGUI_PRP(Id As Integer) As String
            Return Id.ToString()
        End Function
        Public Function readUPS_PRP(Id As Integer) As String
            Return Id.ToString()
        End Function
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.DotNetRoots
    ''' <summary>String ids by resource name: each new name gets the next id.</summary>
    Public Class SteelErections
        Public Class L
            Private Shared ReadOnly s_Ids As New Dictionary(Of String, Integer)
            Public Shared Function Index(Name As String) As Integer
                SyncLock s_Ids
                    If Not s_Ids.ContainsKey(Name) Then s_Ids(Name) = s_Ids.Count + 1
                    Return s_Ids(Name)
                End SyncLock
            End Function
        End Class
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.DotNetRoots.Units
    Public Class Unit
        Public Enum eUnitType
            kDistance = 0
            kAngle = 1
        End Enum
        ''' <summary>Values are millimetres, written and read as plain numbers.</summary>
        Public Function IsValid(Text As String) As Boolean
            Return Double.TryParse(Text, 0.0)
        End Function
        Public Function GetDoubleValue(Text As String) As Double
            Return Double.Parse(Text)
        End Function
        ''' <summary>
        ''' Here WithUnit, Fractions and Architectural are ignored and the number is printed bare;
        ''' the host's GetDisplayString formats the value by these flags.
        ''' </summary>
        Public Function GetDisplayString(Value As Double, WithUnit As Boolean, Fractions As Boolean, Architectural As Boolean) As String
            Return Value.ToString()
        End Function
    End Class

    Public Class UnitsSet
        Private ReadOnly m_Unit As New Unit
        Public Function GetUnit(UnitType As Unit.eUnitType) As Unit
            ' Here the unit type is ignored, so angles and distances share one Unit; the host's
            ' UnitsSet gives a separate unit for each type.
            Return m_Unit
        End Function
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.DocumentManagement
    Public Class Database
        Implements IDisposable
        Public ReadOnly Property Units As New DotNetRoots.Units.UnitsSet
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Document
        Public ReadOnly Property CurrentDatabase As New Database
    End Class

    Public Class DocumentManager
        Private Shared ReadOnly s_Document As New Document
        Public Shared Function GetCurrentDocument() As Document
            Return s_Document
        End Function
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.Profiles
    Public Class ProfileName
        Private ReadOnly m_Name As String
        Public Sub New(Name As String)
            m_Name = Name
        End Sub
        Public Overrides Function ToString() As String
            Return m_Name
        End Function
    End Class

    Public Class DSTVValues
        Public Property H1 As Double
    End Class

    Public Class ProfileType
        Private ReadOnly m_Values As DSTVValues
        Friend Sub New(Values As DSTVValues)
            m_Values = Values
        End Sub
        Public Function GetDSTVValues() As DSTVValues
            Return m_Values
        End Function
    End Class

    ''' <summary>The profile table, read from Profiles.txt: one "name;H1" line per profile.</summary>
    Public Class ProfilesManager
        Private Shared ReadOnly s_Profiles As Dictionary(Of String, Double) =
            File.ReadLines(Path.Combine(AppContext.BaseDirectory, "Profiles.txt")).
                Where(Function(l) l.Contains(";"c) AndAlso Not l.StartsWith("#")).
                ToDictionary(Function(l) l.Split(";"c)(0), Function(l) Double.Parse(l.Split(";"c)(1), Globalization.CultureInfo.InvariantCulture))
        Public Shared Function GetProfileType(Name As ProfileName) As ProfileType
            Dim h1 As Double
            If Not s_Profiles.TryGetValue(Name.ToString(), h1) Then Throw New ArgumentException("Unknown profile " & Name.ToString())
            Return New ProfileType(New DSTVValues With {.H1 = h1})
        End Function
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.DatabaseServices
    ''' <summary>The host drawing: markers drawn into it are not kept here.</summary>
    Public Module Drawing
        Public Sub AddCircle(Center As Autodesk.AutoCAD.Geometry.Point3d, Radius As Double, Highlight As Boolean)
        End Sub
    End Module
End Namespace

Namespace Autodesk.AdvanceSteel.CADLink
    Public Class BlockRecord
        Public Property OldIdPtr As Long
    End Class

    Public Class AcadToolFunctions
        Private Shared ReadOnly s_Blocks As New Dictionary(Of String, BlockRecord)
        ''' <summary>The block of that name, made on first use.</summary>
        Public Shared Function GetBlockName(Name As String) As BlockRecord
            SyncLock s_Blocks
                If Not s_Blocks.ContainsKey(Name) Then s_Blocks(Name) = New BlockRecord With {.OldIdPtr = -(s_Blocks.Count + 1)}
                Return s_Blocks(Name)
            End SyncLock
        End Function
        Public Shared Sub PrintMessage(Message As String, NewLine As Boolean)
            If NewLine Then Console.WriteLine(Message) Else Console.Write(Message)
        End Sub
    End Class
End Namespace
