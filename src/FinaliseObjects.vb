Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.Modelling
''' <summary>
''' Each overload tags the object with its role, saves it, and appends a record whose identifier is
''' "Role#RoleIndex". The overloads differ only in the attributes they attach to that record.
''' </summary>
Public Module FinaliseObjects

    ''' <summary>
    ''' Appends object to array of objects.
    ''' </summary>
    ''' <param name="FinalObject">Resulting object (ConnectionHolePlate).</param>
    ''' <param name="arrCOI">Array of results.</param>
    ''' <param name="Role">Role transfer to the mark for ASBOM.</param>
    ''' <param name="RoleIndex">Index increment with same Role as identificator.</param>
    ''' <returns>True if the resulting object is successfully appended to list of resulting objects.</returns>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As ConnectionHolePlate, ByRef arrCOI As List(Of CreatedObjectInformation), ByVal Role As String, ByRef RoleIndex As Integer) As Boolean
        Dim COI As CreatedObjectInformation
        ' Stays False when FinalObject is Nothing. In that case nothing is written, and neither
        ' arrCOI nor RoleIndex changes.
        Dim bAppended As Boolean = False

        'Add resulting object to array of resulting objects:
        If Not IsNothing(FinalObject) Then
            ' Role is set before WriteToDb so that the saved object carries the role.
            FinalObject.Role = Role
            FinalObject.WriteToDb()
            COI = New CreatedObjectInformation()
            COI.CreatedObject = FinalObject
            ' For example, Role "Plate" with RoleIndex 2 gives "Plate#2". Callers should pass the
            ' same counter for every object with that role so the identifiers stay distinct.
            COI.JointTransferId = Role & "#" & RoleIndex.ToString()
            '-->This identification Is important here
            COI.Attributes = {eObjectsAttribute.e_IsJointPart}
            ' arrCOI must not be Nothing, or Add raises a NullReferenceException after the object
            ' has already been written.
            arrCOI.Add(COI)
            ' The counter moves on only after a record is appended, so the next object with this
            ' role gets the next number.
            RoleIndex += 1
            bAppended = True
        End If

        Return bAppended

    End Function

    ''' <summary>
    ''' Appends object to array of objects.
    ''' </summary>
    ''' <param name="FinalObject">Resulting object (BeamShortening).</param>
    ''' <param name="arrCOI">Array of results.</param>
    ''' <param name="Role">Role transfer to the mark for ASBOM.</param>
    ''' <param name="RoleIndex">Index increment with same Role as identificator.</param>
    ''' <returns>True if the resulting object is successfully appended to list of resulting objects.</returns>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As BeamShortening, ByRef arrCOI As List(Of CreatedObjectInformation), ByVal Role As String, ByRef RoleIndex As Integer) As Boolean
        Dim COI As CreatedObjectInformation
        Dim bAppended As Boolean = False

        'Add resulting object to array of resulting objects:
        If Not IsNothing(FinalObject) Then
            ' Role is set before WriteToDb so that the saved object carries the role.
            FinalObject.Role = Role
            FinalObject.WriteToDb()
            COI = New CreatedObjectInformation()
            COI.CreatedObject = FinalObject
            COI.JointTransferId = Role & "#" & RoleIndex.ToString()
            '-->This identification Is important here
            COI.Attributes = {eObjectsAttribute.e_IsSymb2DAssistant}
            arrCOI.Add(COI)
            RoleIndex += 1
            bAppended = True
        End If

        Return bAppended

    End Function

    ''' <summary>
    ''' Appends object to array of objects.
    ''' </summary>
    ''' <param name="FinalObject">Resulting object (AnchorPattern).</param>
    ''' <param name="arrCOI">Array of results.</param>
    ''' <param name="Role">Role transfer to the mark for ASBOM.</param>
    ''' <param name="RoleIndex">Index increment with same Role as identificator.</param>
    ''' <returns>True if the resulting object is successfully appended to list of resulting objects.</returns>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As AnchorPattern, ByRef arrCOI As List(Of CreatedObjectInformation), ByVal Role As String, ByRef RoleIndex As Integer) As Boolean
        Dim COI As CreatedObjectInformation
        Dim bAppended As Boolean = False

        'Add resulting object to array of resulting objects:
        If Not IsNothing(FinalObject) Then
            ' Role is set before WriteToDb so that the saved object carries the role.
            FinalObject.Role = Role
            FinalObject.WriteToDb()
            COI = New CreatedObjectInformation()
            COI.CreatedObject = FinalObject
            COI.JointTransferId = Role & "#" & RoleIndex.ToString()
            '-->This identification Is important here
            COI.Attributes = {eObjectsAttribute.e_IsOptionalPart}
            arrCOI.Add(COI)
            RoleIndex += 1
            bAppended = True
        End If

        Return bAppended

    End Function

    ''' <summary>
    ''' Appends object to array of objects.
    ''' </summary>
    ''' <param name="FinalObject">Resulting object (PlateFeatVertFillet).</param>
    ''' <param name="arrCOI">Array of results.</param>
    ''' <param name="Role">Role transfer to the mark for ASBOM.</param>
    ''' <param name="RoleIndex">Index increment with same Role as identificator.</param>
    ''' <returns>True if the resulting object is successfully appended to list of resulting objects.</returns>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As PlateFeatVertFillet, ByRef arrCOI As List(Of CreatedObjectInformation), ByVal Role As String, ByRef RoleIndex As Integer) As Boolean
        Dim COI As CreatedObjectInformation
        Dim bAppended As Boolean = False

        'Add resulting object to array of resulting objects:
        If Not IsNothing(FinalObject) Then
            ' Role is set before WriteToDb so that the saved object carries the role.
            FinalObject.Role = Role
            FinalObject.WriteToDb()
            COI = New CreatedObjectInformation()
            COI.CreatedObject = FinalObject
            COI.JointTransferId = Role & "#" & RoleIndex.ToString()
            'This identification Is important here
            COI.Attributes = {eObjectsAttribute.e_IsJointPart, eObjectsAttribute.e_IsDependent}
            arrCOI.Add(COI)
            bAppended = True
        End If

        Return bAppended

    End Function

    ''' <summary>
    ''' Appends object to array of objects.
    ''' </summary>
    ''' <param name="FinalObject">Resulting object (PlateFeatContour).</param>
    ''' <param name="arrCOI">Array of results.</param>
    ''' <param name="Role">Role transfer to the mark for ASBOM.</param>
    ''' <param name="RoleIndex">Index increment with same Role as identificator.</param>
    ''' <returns>True if the resulting object is successfully appended to list of resulting objects.</returns>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As PlateFeatContour, ByRef arrCOI As List(Of CreatedObjectInformation), ByVal Role As String, ByRef RoleIndex As Integer) As Boolean
        Dim COI As CreatedObjectInformation
        Dim bAppended As Boolean = False

        'Add resulting object to array of resulting objects:
        If Not IsNothing(FinalObject) Then
            ' Role is set before WriteToDb so that the saved object carries the role.
            FinalObject.Role = Role
            FinalObject.WriteToDb()
            COI = New CreatedObjectInformation()
            COI.CreatedObject = FinalObject
            COI.JointTransferId = Role & "#" & RoleIndex.ToString()
            '-->This identification Is important here
            COI.Attributes = {eObjectsAttribute.e_IsJointPart, eObjectsAttribute.e_IsDependent}
            arrCOI.Add(COI)
            bAppended = True
        End If

        Return bAppended

    End Function

    ''' <summary>
    ''' Anchor bolt bar: the rules raise their own counter after each bar, so RoleIndex is left as is.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As PolyBeam, ByRef arrCOI As List(Of CreatedObjectInformation), ByVal Role As String, ByRef RoleIndex As Integer) As Boolean
        Return AppendCreatedObject(FinalObject, arrCOI, Role, RoleIndex, False)
    End Function

    ''' <summary>
    ''' Nut or washer: every point of one stack item shares the index, and CreateNutsWasher raises it.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As SpecialPart, ByRef arrCOI As List(Of CreatedObjectInformation), ByVal Role As String, ByRef RoleIndex As Integer) As Boolean
        Return AppendCreatedObject(FinalObject, arrCOI, Role, RoleIndex, False)
    End Function

    ''' <summary>
    ''' Plate: called in loops with one counter, so RoleIndex moves on with each record.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As Plate, ByRef arrCOI As List(Of CreatedObjectInformation), ByVal Role As String, ByRef RoleIndex As Integer) As Boolean
        Return AppendCreatedObject(FinalObject, arrCOI, Role, RoleIndex, True)
    End Function

    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As StraightBeam, ByRef arrCOI As List(Of CreatedObjectInformation), ByVal Role As String, ByRef RoleIndex As Integer) As Boolean
        Return AppendCreatedObject(FinalObject, arrCOI, Role, RoleIndex, True)
    End Function

    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As BentBeam, ByRef arrCOI As List(Of CreatedObjectInformation), ByVal Role As String, ByRef RoleIndex As Integer) As Boolean
        Return AppendCreatedObject(FinalObject, arrCOI, Role, RoleIndex, True)
    End Function

    ''' <summary>
    ''' Weld: joins the given parts before it is saved; called in loops with one counter.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As WeldPoint, ByRef arrCOI As List(Of CreatedObjectInformation), ByVal Role As String, ByRef RoleIndex As Integer, ByVal WeldObjects As FilerObject()) As Boolean
        If Not IsNothing(FinalObject) Then FinalObject.Connect(WeldObjects)
        Return AppendCreatedObject(FinalObject, arrCOI, Role, RoleIndex, True)
    End Function

    Private Function AppendCreatedObject(ByVal FinalObject As FilerObject, ByRef arrCOI As List(Of CreatedObjectInformation), ByVal Role As String, ByRef RoleIndex As Integer, ByVal RaiseIndex As Boolean) As Boolean
        If IsNothing(FinalObject) Then Return False
        FinalObject.Role = Role
        FinalObject.WriteToDb()
        arrCOI.Add(New CreatedObjectInformation() With {.CreatedObject = FinalObject, .JointTransferId = Role & "#" & RoleIndex.ToString(), .Attributes = {eObjectsAttribute.e_IsJointPart}})
        If RaiseIndex Then RoleIndex += 1
        Return True
    End Function

End Module
