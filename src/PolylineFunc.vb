Imports Autodesk.AdvanceSteel.Geometry
Module PolylineFunc

    ''' <summary>
    ''' Rod dimensions shared by the builders: Projection above the base point, Embedment below it,
    ''' Radius of each bend, Width_Extension across, and JReturn for the last leg of GetJFlat.
    ''' </summary>
    Public Structure BoltValues
        Public Projection As Double
        Public Projection2 As Double
        Public Embedment As Double
        Public Width_Extension As Double
        Public Radius As Double
        Public JReturn As Double

        ''' <summary>
        ''' Straight height from the top point to the bottom of the bend, e.g. Projection 100 and
        ''' Embedment 300 give 400.
        ''' </summary>
        Function Depth() As Double
            Return Projection + Embedment
        End Function
        Function ValueMinusRad(Distance As Double) As Double
            Return Distance - Radius
        End Function
    End Structure

    Public Function GetU(USBP As Point3d, BoltDets As BoltValues, Xvec As Vector3d, YVec As Vector3d, FlatOption As Boolean) As Polyline3d
        Dim PointCount As Integer = 6
        Dim IndexVert As Integer = 0
        ' A width of exactly two radii leaves no flat bottom, so one half-circle joins the legs in
        ' four vertices; any other width gets two bends and a flat run in six. The test is exact
        ' Double equality.
        If (BoltDets.Radius * 2) = BoltDets.Width_Extension Then
            PointCount = 4
            IndexVert = 1
        Else
            PointCount = 6
            IndexVert = 0
        End If
        If FlatOption Then
            ' FlatOption turns Xvec a quarter turn about YVec and reverses it, so the U lies in
            ' the other plane through YVec.
            Xvec = Geometry.GetVectorInverse(Xvec.RotateBy(Geometry.DegreesToRadians(90), YVec), False)
        End If

        Dim PointsArray() As Point3d = Enumerable.Repeat(New Point3d, PointCount).ToArray
        Dim BulgeArray() As VertexInfo = Enumerable.Repeat(New VertexInfo, PointCount).ToArray
        Select Case IndexVert
            Case 0
                ' The legs sit Width_Extension/2 either side of the base point. With Projection
                ' 100, Embedment 300, Radius 25 and width 200, offsets (X, Y) are P0 (100,100), P1
                ' (100,-275), centre (75,-275), P2 (75,-300), P3 (-75,-300), centre (-75,-275), P4
                ' (-100,-275), P5 (-100,100).
                Dim StartPoint As Point3d = Geometry.GetPointInDirection(USBP, Xvec, BoltDets.Width_Extension / 2)
                For i = 0 To PointCount - 1
                    Select Case i
                        Case 0
                            PointsArray(i) = Geometry.GetPointInDirection(StartPoint, YVec, BoltDets.Projection)
                        Case 1
                            PointsArray(i) = GetPointInDirection(PointsArray(i - 1), GetVectorInverse(YVec), BoltDets.Depth - BoltDets.Radius)
                            ' The arc centre lies one radius inward along -Xvec, and P2 one radius
                            ' below it, so the bend ends level with the bottom.
                            BulgeArray(i) = New VertexInfo(BoltDets.Radius, GetPointInDirection(PointsArray(i), GetVectorInverse(Xvec), BoltDets.Radius), YVec.CrossProduct(Xvec))
                        Case 2
                            PointsArray(i) = GetPointInDirection(BulgeArray(i - 1).Center, GetVectorInverse(YVec), BoltDets.Radius)
                        Case 3
                            ' The flat run is the width less both bends, 150 in the example, which
                            ' keeps the legs Width_Extension apart.
                            PointsArray(i) = GetPointInDirection(PointsArray(i - 1), GetVectorInverse(Xvec), BoltDets.Width_Extension - (BoltDets.Radius * 2))
                            BulgeArray(i) = New VertexInfo(BoltDets.Radius, GetPointInDirection(PointsArray(i), YVec, BoltDets.Radius), YVec.CrossProduct(Xvec))
                        Case 4
                            PointsArray(i) = GetPointInDirection(BulgeArray(i - 1).Center, GetVectorInverse(Xvec), BoltDets.Radius)
                        Case 5
                            PointsArray(i) = GetPointInDirection(PointsArray(i - 1), YVec, BoltDets.Depth - BoltDets.Radius)
                    End Select
                Next
            Case 1
                Dim StartPoint As Point3d = Geometry.GetPointInDirection(USBP, Xvec, BoltDets.Width_Extension / 2)
                For i = 0 To PointCount - 1
                    Select Case i
                        Case 0
                            PointsArray(i) = Geometry.GetPointInDirection(StartPoint, YVec, BoltDets.Projection)
                        Case 1
                            PointsArray(i) = GetPointInDirection(PointsArray(i - 1), GetVectorInverse(YVec), BoltDets.Depth - BoltDets.Radius)
                            BulgeArray(i) = New VertexInfo(BoltDets.Radius, GetPointInDirection(PointsArray(i), GetVectorInverse(Xvec), BoltDets.Radius), YVec.CrossProduct(Xvec))
                        Case 2
                            ' With Radius 50 and width 100, the centre from P1 lands right under
                            ' the base point and P2 a full diameter across from P1, giving one
                            ' half-circle.
                            PointsArray(i) = GetPointInDirection(BulgeArray(i - 1).Center, GetVectorInverse(Xvec), BoltDets.Radius)
                        Case 3
                            PointsArray(i) = GetPointInDirection(PointsArray(i - 1), YVec, BoltDets.Depth - BoltDets.Radius)
                    End Select
                Next
        End Select

        Return New Polyline3d(PointsArray, BulgeArray, False, True)
    End Function
    Public Function GetI(USBP As Point3d, BoltDets As BoltValues, Xvec As Vector3d, YVec As Vector3d) As Polyline3d
        Dim PointCount As Integer = 2

        Dim PointsArray() As Point3d = Enumerable.Repeat(New Point3d, PointCount).ToArray
        Dim BulgeArray() As VertexInfo = Enumerable.Repeat(New VertexInfo, PointCount).ToArray

        ' The rod runs from Projection above the base point down by Depth, ending Embedment below
        ' it.
        PointsArray(0) = Geometry.GetPointInDirection(USBP, YVec, BoltDets.Projection)
        PointsArray(1) = Geometry.GetPointInDirection(PointsArray(0), GetVectorInverse(YVec), BoltDets.Depth)
        Return New Polyline3d(PointsArray, BulgeArray, False, True)
    End Function
    Public Function GetJ(USBP As Point3d, BoltDets As BoltValues, Xvec As Vector3d, YVec As Vector3d, FlatOption As Boolean) As Polyline3d
        Dim PointCount As Integer = 4
        Dim PointsArray() As Point3d = Enumerable.Repeat(New Point3d, PointCount).ToArray
        Dim BulgeArray() As VertexInfo = Enumerable.Repeat(New VertexInfo, PointCount).ToArray
        ' The J forms start their leg on the base point itself, and FlatOption only reverses Xvec,
        ' sending the hook to the other side.
        If FlatOption Then Xvec = Geometry.GetVectorInverse(Xvec)
        For i = 0 To PointCount - 1
            Select Case i
                Case 0
                    PointsArray(i) = Geometry.GetPointInDirection(USBP, YVec, BoltDets.Projection)
                Case 1
                    PointsArray(i) = GetPointInDirection(PointsArray(i - 1), GetVectorInverse(YVec), BoltDets.Depth - BoltDets.Radius)
                    BulgeArray(i) = New VertexInfo(BoltDets.Radius, GetPointInDirection(PointsArray(i), GetVectorInverse(Xvec), BoltDets.Radius), YVec.CrossProduct(Xvec))
                Case 2
                    PointsArray(i) = GetPointInDirection(BulgeArray(i - 1).Center, GetVectorInverse(YVec), BoltDets.Radius)
                Case 3
                    ' The foot tip ends Width_Extension - Radius from the leg's line, e.g. 175 for
                    ' width 200 and radius 25.
                    PointsArray(i) = GetPointInDirection(PointsArray(i - 1), GetVectorInverse(Xvec), BoltDets.Width_Extension - (BoltDets.Radius * 2))
            End Select
        Next
        Return New Polyline3d(PointsArray, BulgeArray, False, True)
    End Function
    Public Function GetJRound(USBP As Point3d, BoltDets As BoltValues, Xvec As Vector3d, YVec As Vector3d, FlatOption As Boolean) As Polyline3d
        Dim PointCount As Integer = 4
        Dim PointsArray() As Point3d = Enumerable.Repeat(New Point3d, PointCount).ToArray
        Dim BulgeArray() As VertexInfo = Enumerable.Repeat(New VertexInfo, PointCount).ToArray
        If FlatOption Then Xvec = Geometry.GetVectorInverse(Xvec)
        For i = 0 To PointCount - 1
            Select Case i
                Case 0
                    PointsArray(i) = Geometry.GetPointInDirection(USBP, YVec, BoltDets.Projection)
                Case 1
                    PointsArray(i) = GetPointInDirection(PointsArray(i - 1), GetVectorInverse(YVec), BoltDets.Depth - BoltDets.Radius)
                    BulgeArray(i) = New VertexInfo(BoltDets.Radius, GetPointInDirection(PointsArray(i), GetVectorInverse(Xvec), BoltDets.Radius), YVec.CrossProduct(Xvec))
                Case 2
                    ' P2 is two radii across from the leg at the same height as P1, so the hook is
                    ' a half-circle turning back up.
                    PointsArray(i) = GetPointInDirection(BulgeArray(i - 1).Center, GetVectorInverse(Xvec), BoltDets.Radius)
                Case 3
                    ' The length of the upward return comes from Width_Extension, not JReturn.
                    PointsArray(i) = GetPointInDirection(PointsArray(i - 1), YVec, BoltDets.Width_Extension - BoltDets.Radius)
            End Select
        Next
        Return New Polyline3d(PointsArray, BulgeArray, False, True)
    End Function
    ''' <summary>
    ''' Uses the same six vertices as the wide U, but starts on the base point instead of centring
    ''' on it and takes its last leg from JReturn.
    ''' </summary>
    Public Function GetJFlat(USBP As Point3d, BoltDets As BoltValues, Xvec As Vector3d, YVec As Vector3d, FlatOption As Boolean) As Polyline3d
        Dim PointCount As Integer = 6
        Dim PointsArray() As Point3d = Enumerable.Repeat(New Point3d, PointCount).ToArray
        Dim BulgeArray() As VertexInfo = Enumerable.Repeat(New VertexInfo, PointCount).ToArray
        If FlatOption Then Xvec = Geometry.GetVectorInverse(Xvec)
        For i = 0 To PointCount - 1
            Select Case i
                Case 0
                    PointsArray(i) = Geometry.GetPointInDirection(USBP, YVec, BoltDets.Projection)
                Case 1
                    PointsArray(i) = GetPointInDirection(PointsArray(i - 1), GetVectorInverse(YVec), BoltDets.Depth - BoltDets.Radius)
                    BulgeArray(i) = New VertexInfo(BoltDets.Radius, GetPointInDirection(PointsArray(i), GetVectorInverse(Xvec), BoltDets.Radius), YVec.CrossProduct(Xvec))
                Case 2
                    PointsArray(i) = GetPointInDirection(BulgeArray(i - 1).Center, GetVectorInverse(YVec), BoltDets.Radius)
                Case 3
                    PointsArray(i) = GetPointInDirection(PointsArray(i - 1), GetVectorInverse(Xvec), BoltDets.Width_Extension - (BoltDets.Radius * 2))
                    BulgeArray(i) = New VertexInfo(BoltDets.Radius, GetPointInDirection(PointsArray(i), YVec, BoltDets.Radius), YVec.CrossProduct(Xvec))
                Case 4
                    PointsArray(i) = GetPointInDirection(BulgeArray(i - 1).Center, GetVectorInverse(Xvec), BoltDets.Radius)
                Case 5
                    ' The return tip ends JReturn above the bottom run: with Embedment 300, Radius
                    ' 25 and JReturn 125 it sits 175 below the base point.
                    PointsArray(i) = GetPointInDirection(PointsArray(i - 1), YVec, BoltDets.JReturn - BoltDets.Radius)
            End Select
        Next
        Return New Polyline3d(PointsArray, BulgeArray, False, True)
    End Function
End Module
