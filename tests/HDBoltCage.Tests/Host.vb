' Rules keep state in Common.JOINTNAME, so tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does the host's part as the example does: a HEA200 column from z=0 up on a 400 x 400 x 25
''' base plate whose top is at z=0, a rule inserted on them and built.
''' </summary>
Public Class Host
    Public ReadOnly Column As StraightBeam
    Public ReadOnly BasePlate As Plate
    Public ReadOnly Rule As IRule
    Public ReadOnly Joint As Joint

    Public Sub New(RuleClass As String, Optional Profile As String = "HEA#@§@#HEA200")
        Column = New StraightBeam(Profile, New Point3d(0, 0, 0), New Point3d(0, 0, 3000), Vector3d.kYAxis)
        Column.WriteToDb()
        BasePlate = New Plate(New Plane(New Point3d(0, 0, 0), Vector3d.kXAxis, Vector3d.kYAxis), New Point3d(0, 0, 0), 400, 400)
        BasePlate.Thickness = 25
        BasePlate.Portioning = 0
        BasePlate.WriteToDb()
        Rule = CType(Activator.CreateInstance(GetType(HDBoltCage.BoltGroup).Assembly.GetType("HDBoltCage." & RuleClass)), IRule)
        Joint = New Joint(Rule)
        Rule.JointId = Joint.ObjectId
    End Sub

    ''' <summary>Query with the column and the plate picked.</summary>
    Public Function Insert() As Host
        Rule.Query(New ScriptedUI(Column, BasePlate))
        Return Me
    End Function

    ''' <summary>Save, replace the values by key, Load: as the property dialog does.</summary>
    Public Function Edit(ParamArray KeyValues As String()) As KeyFiler
        Dim filer As New KeyFiler
        Rule.Save(filer)
        For Each kv In KeyValues
            filer.Items(kv.Split("="c)(0)) = kv.Split("="c)(1)
        Next
        Rule.Load(filer)
        Return filer
    End Function

    Public Function Build() As List(Of CreatedObjectInformation)
        Rule.CreateObjects()
        Return Joint.CreatedObjects
    End Function

    ''' <summary>A matrix's origin.</summary>
    Public Shared Function At(M As Matrix3d) As Point3d
        Dim o As New Point3d, x As New Vector3d, y As New Vector3d, z As New Vector3d
        M.GetCoordSystem(o, x, y, z)
        Return o
    End Function

    ''' <summary>A point's distance from the column axis, to 0.1.</summary>
    Public Shared Function Radial(P As Point3d) As Double
        Return Math.Round(Math.Sqrt(P.X * P.X + P.Y * P.Y), 1)
    End Function

    ''' <summary>The created objects whose identifier starts with Role and a #.</summary>
    Public Function Created(Of T)(Role As String) As List(Of T)
        Return Joint.CreatedObjects.Where(Function(c) c.JointTransferId.StartsWith(Role & "#")).Select(Function(c) CType(CObj(c.CreatedObject), T)).ToList()
    End Function
End Class
