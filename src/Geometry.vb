Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DotNetRoots.Units
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling

Module Geometry
    Public Enum norvalin_eBeamPlanes
        norvalin_BeamWeb = 1
        norvalin_BeamFlange = 2
    End Enum

    Public Enum norvalin_eMatrixVectors
        'pass an RCS matrix to retrieve one of our axes vectors
        norvalin_XVector = 1
        norvalin_YVector = 2
        norvalin_ZVector = 3
    End Enum

    ''' <summary>
    ''' Creates a point in the provided direction at the given fixed distance from the origin
    ''' </summary>
    ''' <param name="OriginPoint">The point from which the new point will be created</param>
    ''' <param name="Direction">A vector pointing in the direction from the origin</param>
    ''' <param name="Distance">The new points distance from the origin</param>
    ''' <returns>A new point located in the given direction the given distance from the origin</returns>
    Function GetPointInDirection(ByVal OriginPoint As Point3d, ByVal Direction As Vector3d, ByVal Distance As Double) As Point3d

        Dim NewPoint As New Point3d
        NewPoint.Set(OriginPoint.X, OriginPoint.Y, OriginPoint.Z)

        Direction.Normalize()

        ' Direction is normalized, so the result is exactly Distance from the origin whatever
        ' Direction's length, and a negative Distance goes the opposite way. For example, origin
        ' (0,0,0), Direction (0,0,5) and Distance 10 give (0,0,10).
        Return NewPoint + Direction * Distance

    End Function

    ''' <summary>
    ''' Takes a potential point of interest at some point around the bend of a tube and returns a reference point through which a 
    ''' proejcting plane would intersect the tubes center curve
    ''' </summary>
    ''' <param name="OriginPoint">A potential point of interest</param>
    ''' <param name="XDirection">The x direction extent of the encompasing region of interest</param>
    ''' <param name="YDirection">The y direction extent of the encompasing region of interest</param>
    ''' <param name="Distance">How far along each axes direction extent should we go</param>
    ''' <returns>A reference point with which to project a plane cut normal to the tubes tangent at that location</returns>
    Function GetPointAroundBend(ByVal OriginPoint As Point3d, ByVal XDirection As Vector3d, ByVal YDirection As Vector3d, ByVal Distance As Double) As Point3d
        '' This looks odd to do it this way but it prevents data loss on the X Y Z coordinates.
        Dim XPoint As New Point3d(OriginPoint)
        Dim YPoint As Point3d = GetPointInDirection(XPoint, XDirection, Distance)
        ' The two steps add. With X (1,0,0), Y (0,1,0), the origin at 0 and Distance 5, the result
        ' is (5,5,0), about 7.07 from the origin.
        Dim ZPoint As Point3d = GetPointInDirection(YPoint, YDirection, Distance)
        Return ZPoint
    End Function

    ''' <summary>
    ''' Gets a collection of potential end points that sit on an edge of a bounding plane which are some distance from an adjacent plane.
    ''' </summary>
    ''' <param name="TestPoints">An enumerable list of potential points to test.</param>
    ''' <param name="TestPlane">The foruth plane which is normal to the plane containing the candidate points.</param>
    ''' <param name="MaxDistance">Minimum distance from plane.</param>
    ''' <returns>An entry from those provided that is nearest to a provided plane.</returns>
    Function GetPointFarFromPlane(ByVal TestPoints As List(Of Point3d), ByVal TestPlane As Plane, ByRef MaxDistance As Double) As Point3d
        Dim SelectedPoint As Point3d = Nothing
        For Each item As Point3d In TestPoints
            Dim POrthoProject As Point3d = item.OrthoProject(TestPlane)
            If Not IsNothing(POrthoProject) Then
                Dim DistanceOfNormal As Double = item.DistanceTo(POrthoProject)
                ' MaxDistance is both the threshold and the result. Only points strictly farther
                ' than the value passed in are taken, ties keep the earlier point, and on return
                ' MaxDistance holds the chosen distance. Passing 0 selects the farthest point. If
                ' none exceeds the threshold, Nothing is returned and MaxDistance is unchanged.
                If DistanceOfNormal > MaxDistance Then
                    MaxDistance = DistanceOfNormal
                    SelectedPoint = New Point3d(item)
                End If
            End If
        Next

        Return SelectedPoint
    End Function

    ''' <summary>
    ''' Gets a collection of points that sit on a plane from a list of curves
    ''' </summary>
    ''' <param name="MyPlane">The plane </param>
    ''' <param name="MyListOfCurves"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Referenced from the documentation "C:\Program Files\Autodesk\Advance Steel 2020\DotNet Wizards"
    ''' </remarks>
    Function GetPointsAtPlane(ByVal MyPlane As Plane, ByVal MyListOfCurves As List(Of Curve3d)) As List(Of Point3d)
        Dim pnts() As Point3d = Nothing
        Dim lstIntsctnPts As New List(Of Point3d)
        ' Intersections use a tolerance of one tenth of the library's default epsilons.
        Dim gvszTol As New Tol(gvkEpsilon / 10, gvkAngleEpsilon / 10)
        For Each mcrv As Curve3d In MyListOfCurves
            pnts = Nothing
            If (MyPlane.IntersectWith(mcrv, pnts, gvszTol) = True) Then
                ' Points are appended in curve order and no duplicates are removed, so an
                ' intersection shared by two curves can appear twice. Curves that miss the plane
                ' add nothing, and the list may come back empty.
                For Each pnt As Point3d In pnts
                    lstIntsctnPts.Add(pnt)
                Next
            End If
        Next
        Return lstIntsctnPts
    End Function

    ''' <summary>
    ''' Gets a vector that points towards the ends of a beam 
    ''' </summary>
    ''' <param name="CurrentBeam">The beam to construct the direction.</param>
    ''' <param name="RelationalEndPoint">The point from which the vector will originate</param>
    ''' <returns>Vector that points to the end</returns>
    Function AsVector(ByVal CurrentBeam As StraightBeam, Optional ByVal RelationalEndPoint As Point3d = Nothing) As Vector3d

        Dim ReturnVector As Vector3d = Nothing

        ' With no reference point the result runs from start to end, and its length is the beam
        ' length. Neither branch normalizes the vector.
        If Not IsNothing(RelationalEndPoint) Then

            Dim CorrectedStart As Point3d = Nothing
            Dim EndDist As Double = CurrentBeam.GetPointAtEnd.DistanceTo(RelationalEndPoint)
            Dim StartDist As Double = CurrentBeam.GetPointAtStart.DistanceTo(RelationalEndPoint)

            ' This branch chooses the end farther from RelationalEndPoint, and an equal distance
            ' picks the end point. The vector runs from RelationalEndPoint to that far end.
            If EndDist < StartDist Then
                CorrectedStart = CurrentBeam.GetPointAtStart
            Else
                CorrectedStart = CurrentBeam.GetPointAtEnd
            End If

            '' The end point must be the origin to return the correct vector 
            ReturnVector = CorrectedStart.Subtract(RelationalEndPoint)
        Else
            '' The end point must be the origin to return the correct vector 
            ReturnVector = CurrentBeam.GetPointAtEnd.Subtract(CurrentBeam.GetPointAtStart)
        End If

        Return ReturnVector
    End Function

    Function GetCloesetEndPoint(ByVal CurrentBeam As StraightBeam, ByVal RefPoint As Point3d, ByRef ReturnEnd As Beam.eEnd) As Point3d

        Dim EndPoint As Point3d = Nothing
        Dim EndDist As Double = CurrentBeam.GetPointAtEnd.DistanceTo(RefPoint)
        Dim StartDist As Double = CurrentBeam.GetPointAtStart.DistanceTo(RefPoint)

        ' An equal distance returns the start, so ReturnEnd is kStart on a tie.
        If EndDist < StartDist Then
            EndPoint = CurrentBeam.GetPointAtEnd
            ReturnEnd = Beam.eEnd.kEnd
        Else
            EndPoint = CurrentBeam.GetPointAtStart
            ReturnEnd = Beam.eEnd.kStart
        End If

        Return EndPoint


    End Function


    ''' <summary>
    ''' Gets a point that has the closest normal to the provided plane.
    ''' </summary>
    ''' <param name="TestPoints">An enumerable list of potential points to test.</param>
    ''' <param name="TestPlane">The foruth plane which is normal to the plane containing the candidate points.</param>
    ''' <param name="MinDistance">Minimum distance from plane.</param>
    ''' <returns>An entry from those provided that is nearest to a provided plane.</returns>
    Function GetPointClosestFromPlane(ByVal TestPoints As List(Of Point3d), ByVal TestPlane As Plane, ByRef MinDistance As Double) As Point3d
        Dim SelectedPoint As Point3d = Nothing
        For Each item As Point3d In TestPoints
            Dim POrthoProject As Point3d = item.OrthoProject(TestPlane)
            If Not IsNothing(POrthoProject) Then
                Dim DistanceOfNormal As Double = item.DistanceTo(POrthoProject)
                ' MinDistance works the same way in reverse. Pass a value larger than any expected
                ' distance, such as Double.MaxValue, to get the nearest point; ties keep the
                ' earlier point.
                If DistanceOfNormal < MinDistance Then
                    MinDistance = DistanceOfNormal
                    SelectedPoint = New Point3d(item)
                End If
            End If
        Next

        Return SelectedPoint
    End Function


    ''' <summary>
    ''' Gets a point that lies midway between two points
    ''' </summary>
    ''' <param name="OriginPoint">The first point</param>
    ''' <param name="SecondPoint">The second point</param>
    ''' <returns>A point that is midway</returns>
    Function GetMidPointBetween(ByVal OriginPoint As Point3d, ByVal SecondPoint As Point3d) As Point3d

        Dim ReturnPoint As New Point3d
        Dim BetweenVector As Vector3d = SecondPoint.Subtract(OriginPoint)
        BetweenVector.Normalize()

        ' This walks half the distance along the unit direction, so (0,0,0) and (10,0,0) give
        ' (5,0,0).
        ReturnPoint = OriginPoint + OriginPoint.DistanceTo(SecondPoint) / 2 * BetweenVector

        Return ReturnPoint
    End Function

    ''' <summary>
    ''' Returns a specific vector component from the incoming matrix.
    ''' </summary>
    ''' <param name="passedMatrix">Origin Matrix.</param>
    ''' <param name="WhichComponent">Which vector are we after.</param>
    ''' <returns>Normalized vector component.</returns>
    Function GetMatrixComponent(ByVal passedMatrix As Matrix3d, ByVal WhichComponent As norvalin_eMatrixVectors) As Vector3d
        'pass an RCS matrix to retrieve on of our axes vectors
        Dim outputOfVector As Vector3d
        Dim pnt3d As New Point3d

        Dim outputVec As New Vector3d
        Dim vecY As New Vector3d
        Dim vecZ As New Vector3d

        passedMatrix.GetCoordSystem(pnt3d, outputVec, vecY, vecZ)   'this contains all 3 unit vectors
        Select Case WhichComponent
            Case norvalin_eMatrixVectors.norvalin_XVector
                outputOfVector = outputVec
            Case norvalin_eMatrixVectors.norvalin_YVector
                outputOfVector = vecY
            Case norvalin_eMatrixVectors.norvalin_ZVector
                outputOfVector = vecZ
            Case Else
                ' Any value outside the enum yields Nothing.
                outputOfVector = Nothing
        End Select

        Return outputOfVector
    End Function

    ''' <summary>
    ''' Returns a rotated matrix 
    ''' </summary>
    ''' <param name="CurrentMatrix">RCS matrix at current position.</param>
    ''' <param name="RotationVec">Vector.</param>
    ''' <param name="RotateValueRad">Rotate by angle In Radians.</param>
    ''' <returns>Original matrix rotated about the provided vector by the radian value 
    ''' <para>If no vector or angle then returns original matrix.</para></returns>
    ''' <remarks></remarks>
    Function RotateAroundAxisByValue(ByVal CurrentMatrix As Matrix3d, ByVal RotationVec As Vector3d, ByVal RotateValueRad As Double) As Matrix3d
        Dim RotatedMatrix As New Matrix3d
        Dim pntOriginal As New Point3d

        Dim outputVecAxisX As New Vector3d
        Dim vecYY As New Vector3d
        Dim vecZZ As New Vector3d

        CurrentMatrix.GetCoordSystem(pntOriginal, outputVecAxisX, vecYY, vecZZ)         'this contains all 3 unit vectors

        ' Only the axes are rotated about RotationVec. The origin is copied unchanged, so the
        ' frame turns in place. An angle of Math.PI / 2 is a quarter turn.
        outputVecAxisX = outputVecAxisX.RotateBy(RotateValueRad, RotationVec)
        vecYY = vecYY.RotateBy(RotateValueRad, RotationVec)
        vecZZ = vecZZ.RotateBy(RotateValueRad, RotationVec)

        RotatedMatrix.SetCoordSystem(pntOriginal, outputVecAxisX, vecYY, vecZZ)

        Return RotatedMatrix
    End Function


    ''' <summary>
    ''' Returns just the origin of the matrix.
    ''' </summary>
    ''' <param name="passedMatrix">Original matrix.</param>
    ''' <returns>Origin point.</returns>
    ''' <remarks></remarks>
    Function GetMatrixOrigin(ByVal passedMatrix As Matrix3d) As Point3d
        Dim returnOrigin As New Point3d
        Dim outputVec As New Vector3d
        Dim vecY As New Vector3d
        Dim vecZ As New Vector3d

        passedMatrix.GetCoordSystem(returnOrigin, outputVec, vecY, vecZ)

        Return returnOrigin
    End Function

    ''' <summary>
    ''' Reset origin or original matrix
    ''' </summary>
    ''' <param name="passedMatrix">Original matrix.</param>
    ''' <param name="NewOrigin">Point for new origin.</param>
    ''' <returns>Tranfomed matrix</returns>
    ''' <remarks></remarks>
    Function SetMatrixOrigin(ByVal passedMatrix As Matrix3d, ByVal NewOrigin As Point3d) As Matrix3d

        Dim pos2 As Point3d = NewOrigin
        ' The axes are read from the existing matrix and written back with NewOrigin, so only the
        ' translation changes.
        Dim Xvec As Vector3d = GetMatrixComponent(passedMatrix, norvalin_eMatrixVectors.norvalin_XVector)
        Dim Yvec As Vector3d = GetMatrixComponent(passedMatrix, norvalin_eMatrixVectors.norvalin_YVector)
        Dim Zvec As Vector3d = GetMatrixComponent(passedMatrix, norvalin_eMatrixVectors.norvalin_ZVector)

        Return passedMatrix.SetCoordSystem(pos2, Xvec, Yvec, Zvec)
    End Function

    ''' <summary>
    ''' Takes two beams and determines if the axis are parallel to each other
    ''' </summary>
    ''' <param name="PassedBeam">The first beam to compare against the second</param>
    ''' <param name="SecondBeam">The beam to compare against the passed beam</param>
    ''' <returns>Boolean true or false</returns>
    Function CheckBeamAlignByAxis(ByVal PassedBeam As Beam, ByVal SecondBeam As Beam) As Boolean
        Dim Check As Boolean = False

        ' Only the axis directions are compared, so beams on offset parallel lines still return
        ' True.
        Dim PassedBeamX As Vector3d = PassedBeam.GetPointAtEnd.Subtract(PassedBeam.GetPointAtStart)
        Dim SecondBeamX As Vector3d = SecondBeam.GetPointAtEnd.Subtract(SecondBeam.GetPointAtStart)

        If PassedBeamX.IsParallelTo(SecondBeamX) Then
            Check = True
        End If

        Return Check
    End Function

    ''' <summary>
    ''' Gets the same vector but in the inversed direction
    ''' </summary>
    ''' <param name="RefVector"></param>
    ''' <param name="Normalise"></param>
    ''' <returns></returns>
    Function GetVectorInverse(ByVal RefVector As Vector3d, Optional Normalise As Boolean = False) As Vector3d

        ' The negation is taken on a new vector built from RefVector. Normalizing is optional and
        ' off by default.
        Dim ReturnVector As Vector3d = New Vector3d(RefVector).Negate

        If Normalise Then
            ReturnVector.Normalize()
        End If

        Return ReturnVector
    End Function

    Function GetVectorBetweenPoints(ByVal SP As Point3d, ByVal EP As Point3d) As Vector3d

        Dim Check As Boolean = True
        Dim ReturnVector As Vector3d = Nothing

        ' If either point is missing, Nothing is returned instead of a vector. Otherwise the
        ' result runs from SP to EP and is not normalized.
        If SP = Nothing Then Check = False
        If EP = Nothing Then Check = False

        If Check Then
            ReturnVector = EP.Subtract(SP)
        End If

        Return ReturnVector

    End Function

    ''' <summary>
    ''' Gets a plane normal to the flange or web of the beam.
    ''' </summary>
    ''' <param name="passedBeam">The beam from which to obtain the plane.</param>
    ''' <param name="WhichPlane">Flange or web.</param>
    ''' <returns>The requested plane</returns>
    Function GetPlaneFromBeam(ByVal passedBeam As Beam, ByVal WhichPlane As norvalin_eBeamPlanes) As Plane
        Dim FinalPlane As Plane = Nothing

        ' Both planes pass through the CS origin. The web plane takes the Y axis as its normal and
        ' the flange plane the Z axis. Any other WhichPlane value returns Nothing.
        Select Case WhichPlane
            Case norvalin_eBeamPlanes.norvalin_BeamWeb

                FinalPlane = New Plane(GetMatrixOrigin(passedBeam.CS), GetMatrixComponent(passedBeam.CS, norvalin_eMatrixVectors.norvalin_YVector))

            Case norvalin_eBeamPlanes.norvalin_BeamFlange
                FinalPlane = New Plane(GetMatrixOrigin(passedBeam.CS), GetMatrixComponent(passedBeam.CS, norvalin_eMatrixVectors.norvalin_ZVector))
        End Select

        Return FinalPlane

    End Function

    ''' <summary>
    ''' Assuming the perpendicular bisecting plane is at 90deg fro mthe surface of the object. this function takes a point on the current object and
    ''' Derives a mid point which is at 90deg to the plane defined by the cross of reference point, point ot yuhr surface and the intersection point of the adjacent object.
    ''' </summary>
    ''' <param name="IntersectingPoint"></param>
    ''' <param name="PointOnCurrentObject"></param>
    ''' <param name="PointOnNextObject"></param>
    ''' <returns></returns>
    Function GetBisectingPerpendicularVector(ByVal IntersectingPoint As Point3d, ByVal PointOnCurrentObject As Point3d, ByVal PointOnNextObject As Point3d) As Vector3d

        '' Create a reference vector
        Dim CurrObjectVector As Vector3d = PointOnCurrentObject.Subtract(IntersectingPoint)
        Dim NextObjectVector As Vector3d = PointOnNextObject.Subtract(IntersectingPoint)

        '' Create a point on the current and the next object
        Dim CurrentPoint As Point3d = GetPointInDirection(IntersectingPoint, CurrObjectVector, 10)
        ' Both points sit 10 units from the intersection, so their midpoint lies on the angle
        ' bisector whatever the input distances. That makes NextPoint minus MidPoint perpendicular
        ' to the bisector. With the intersection at the origin, the current object on X and the
        ' next on Y, the points are (10,0,0) and (0,10,0), the midpoint is (5,5,0) and the result
        ' is about (-0.707, 0.707, 0).
        Dim NextPoint As Point3d = GetPointInDirection(IntersectingPoint, NextObjectVector, 10)

        '' Create a point between the current and next object
        Dim MidPoint As Point3d = GetMidPointBetween(CurrentPoint, NextPoint)

        '' the perpendicular bisecting plane should be normal to the surface of the target
        Return NextPoint.Subtract(MidPoint).Normalize

    End Function

    ''' <summary>
    ''' Gets a point that sits on the intersection of two planes
    ''' </summary>
    ''' <param name="TestPoint">Point to test.</param>
    ''' <param name="MyPlaneY">First plane.</param>
    ''' <param name="MyPlaneZ">Second plane.</param>
    ''' <returns>Point3d on CenterOfPlane, or NULL.</returns>
    Function GetPointOnCentreOfplaneIntersection(ByVal TestPoint As Point3d, ByVal MyPlaneY As Plane, ByVal MyPlaneZ As Plane) As Point3d
        'this function may be useful if used further
        Dim ptYtrue As Point3d = TestPoint.OrthoProject(MyPlaneY)    'orthoproject pnt # to plane

        ' Projecting onto MyPlaneZ keeps the point on MyPlaneY only when the two planes are
        ' perpendicular. Otherwise the result leaves the first plane and is not on their
        ' intersection line.
        Dim ptZtrue As Point3d = ptYtrue.OrthoProject(MyPlaneZ)  'second orthoproject
        Return ptZtrue
    End Function

    ''' <summary>
    ''' Creates a list of points frmo the existing list of points around a plane sorted into an order that creates a continous perimeter
    ''' </summary>
    ''' <param name="Points">The points array to sort for a perimeeter.</param>
    ''' <returns>A listreturn containing the points in speciifc order.</returns>
    Function GetPointsSortedForPerimeter(ByVal Points As List(Of Point3d)) As List(Of Point3d)

        ' The first point is kept, then every odd index in ascending order, then every even index
        ' in descending order down to 2. For eight points the order is 0, 1, 3, 5, 7, 6, 4, 2. An
        ' empty list throws at Points(0).
        Dim PointList As New List(Of Point3d)

        '' Store points in a specific order
        Dim FirstPoint As Boolean = True

        '' Each plane will provide us with two corners and two midpoints. Because the objects origin is at the centroid of the plate we only account for one midpoint
        '' We store these points in such a way that when they are converted to cartesian form we have a continguous list of points 
        '' Current order is From corner at origin point 0 of the point list. You will note this is first point, at the end of the for loop as this corner is the same
        '' Corner as the last point we will loop through the point collection in reverse and so avoiding needing a double reverse at floats.

        PointList.Add(Points(0))                                                                             '' Add the corner
        For x As Integer = 1 To Points.Count - 1
            Dim IsAnOddIntegerIndex As Boolean = IsOdd(x)
            ' FirstPoint is never changed, so this pass takes only the odd indices.
            If IsAnOddIntegerIndex = FirstPoint Then
                PointList.Add(Points(x))                                                                     '' Add the Mid Point
            End If
        Next

        '' We should now by this point have a midlist
        For x As Integer = Points.Count - 1 To 1 Step -1
            Dim IsAnOddIntegerIndex As Boolean = IsOdd(x)
            If Not IsAnOddIntegerIndex Then
                PointList.Add(Points(x))                                                                     '' Add the corner point will also realculate MiD POINT On NEXT ITERATION And so really We can ignore this.
            End If
        Next

        Return PointList

    End Function

    ''' <summary>
    ''' Points is read as a grid stored in runs of YCount, so the index is column * YCount + row. If
    ''' either count is 1, only the ends are returned. Otherwise the four corners come back in
    ''' perimeter order. An IgnoreInner other than 0 or 1 returns an empty list.
    ''' </summary>
    Function GetPointsSortedForPerimeter(ByVal Points As List(Of Point3d), ByVal XCount As Integer, ByVal YCount As Integer, ByVal IgnoreInner As Integer) As List(Of Point3d)

        Dim PointList As New List(Of Point3d)

        '' This only applies if there is more than one origin point
        If XCount = 1 Or YCount = 1 Then
            '' This is most likely meaninf a line of points. in this case we will set the first and last point
            '' As there is no point tryign to creare a continguous pattern
            PointList.Add(Points.First)
            ' When both counts are 1 the grid is a single point, so only Points.First is returned.
            If XCount > 1 Or YCount > 1 Then
                PointList.Add(Points.Last)
            End If
            Return PointList
        End If

        Select Case IgnoreInner
            Case 0
                '' In this loop we want to ignore the inner points as there is a plate sitting plumb the base.
                '' For the full plane scenario use the pattern below
                '' Just take the four corners to ensure a closed within the projection. The result of a boolean should just snip these points
                '' 1 2 3
                '' 4 5 6
                '' 7 8 9
                PointList.Add(Points.First)                                                                             '' Add the corner
                PointList.Add(Points(YCount - 1))                                 '' Add the Mid Point
                PointList.Add(Points(XCount * YCount - 1))                                                              '' Add the Current Corner
                ' With XCount = 3 and YCount = 3 this picks indices 0, 2, 8 and 6. Those are
                ' points 1, 3, 9 and 7 in the pattern above, so the square is walked in order.
                PointList.Add(Points((XCount * YCount) - YCount))                                ' Add the other corner

            Case 1
                PointList.Add(Points.First)                                                                             '' Add the corner
                PointList.Add(Points(YCount - 1))                                                                       '' Add the Mid Point
                ' Here the list already omits the inner points, so its count is XCount * YCount
                ' less (YCount - 2) * (XCount - 2). For a 3 by 3 grid that is 9 - 1 = 8 points,
                ' and the corners are indices 0, 2, 7 and 5.
                PointList.Add(Points((XCount * YCount) - ((YCount - 2) * (XCount - 2)) - 1))                            '' Add the Current Corner
                PointList.Add(Points((XCount * YCount) - ((YCount - 2) * (XCount - 2)) - 1 - (YCount - 1)))             ' Add the Other corner


        End Select

        Return PointList

    End Function

    ''' <summary>
    ''' For each inner column from 1 to XCount - 2, this returns the first and last point of that
    ''' column's run of YCount points, so the full grid including inner points must be present. For
    ''' XCount = 4 and YCount = 3 this gives the index pairs (3, 5) and (6, 8). If either count is 2
    ''' or less the list comes back empty.
    ''' </summary>
    Function GetPointsMiddlePerimeter(ByVal Points As List(Of Point3d), ByVal XCount As Integer, ByVal YCount As Integer) As List(Of List(Of Point3d))

        Dim PointList As New List(Of List(Of Point3d))

        '' This only applies if there is more than one origin point
        If XCount <= 2 Or YCount <= 2 Then
            '' This is most likely meaninf a line of points. since we have to have four corners if we do not have these comeback with nothing
            Return PointList
        End If

        Dim LeftRightSide As List(Of Point3d)

        For x As Integer = 1 To XCount - 2
            LeftRightSide = New List(Of Point3d)
            Dim FirstPointIndex As Integer = YCount * x
            LeftRightSide.Add(Points(FirstPointIndex))
            LeftRightSide.Add(Points((FirstPointIndex) + (YCount - 1)))

            PointList.Add(LeftRightSide)
            LeftRightSide = Nothing
        Next

        Return PointList

    End Function

    ''' <summary>
    ''' Updates the list of points with the vector offset to move them by the given length
    ''' </summary>
    ''' <param name="Points">List of points to move.</param>
    ''' <param name="Direction">Vector of direction.</param>
    ''' <param name="Distance">Distance to move.</param>
    ''' <returns>List of newly moved point.</returns>
    Function GetPointsAdjustedByVector(ByVal Points As List(Of Point3d), ByVal Direction As Vector3d, ByVal Distance As Double) As List(Of Point3d)

        '' Exceptions will need to be made for the first and last end of plate configuration as moving the top 
        '' plate by the half thickness of the bottom plate will cause a plate that lacks mass in the center of the top plate
        '' A poor representation of how a plate will really behave.

        Dim AdjustedList As New List(Of Point3d)

        For i As Integer = 0 To Points.Count - 1
            ' Every point moves the same Distance along the normalized Direction, and the Points
            ' list itself is not modified.
            AdjustedList.Add(GetPointInDirection(Points.Item(i), Direction, Distance))
        Next i

        Return AdjustedList

    End Function

    Function GetPointsAdjustedByVectorCircUp(ByVal Points As List(Of Point3d), ByVal Direction As Vector3d, ByVal Distance As Double) As List(Of Point3d)

        '' Exceptions will need to be made for the first and last end of plate configuration as moving the top 
        '' plate by the half thickness of the bottom plate will cause a plate that lacks mass in the center of the top plate
        '' A poor representation of how a plate will really behave.

        Dim AdjustedList As New List(Of Point3d)

        For i As Integer = 0 To Points.Count - 1
            Select Case i
                Case 0
                    AdjustedList.Add(GetPointInDirection(Points.Item(i), Direction, Distance))
                Case Points.Count - 1
                    ' The last point is placed at zero distance, so it keeps its position while
                    ' the rest move by Distance. Select Case takes the first matching case, so a
                    ' one-point list moves by Distance.
                    AdjustedList.Add(GetPointInDirection(Points.Item(i), Direction, 0))
                Case Else
                    AdjustedList.Add(GetPointInDirection(Points.Item(i), Direction, Distance))
            End Select
        Next i

        Return AdjustedList

    End Function

    Function GetPointsAdjustedByVectorCircDn(ByVal Points As List(Of Point3d), ByVal Direction As Vector3d, ByVal Distance As Double) As List(Of Point3d)

        '' Exceptions will need to be made for the first and last end of plate configuration as moving the top 
        '' plate by the half thickness of the bottom plate will cause a plate that lacks mass in the center of the top plate
        '' A poor representation of how a plate will really behave.

        Dim AdjustedList As New List(Of Point3d)

        For i As Integer = 0 To Points.Count - 1
            Select Case i
                Case 0
                    ' The first and last points move twice as far as the middle ones, and a single
                    ' point moves 2 * Distance.
                    AdjustedList.Add(GetPointInDirection(Points.Item(i), Direction, 2 * Distance))
                Case Points.Count - 1
                    AdjustedList.Add(GetPointInDirection(Points.Item(i), Direction, 2 * Distance))
                Case Else
                    AdjustedList.Add(GetPointInDirection(Points.Item(i), Direction, Distance))
            End Select
        Next i

        Return AdjustedList

    End Function

    Function GetPointsAdjustedByVectorTriUp(ByVal Points As List(Of Point3d), ByVal Direction As Vector3d, ByVal Distance As Double) As List(Of Point3d)

        '' Exceptions will need to be made for the first and last end of plate configuration as moving the top 
        '' plate by the half thickness of the bottom plate will cause a plate that lacks mass in the center of the top plate
        '' A poor representation of how a plate will really behave.

        Dim AdjustedList As New List(Of Point3d)

        For i As Integer = 0 To Points.Count - 1
            ' Only indices 0 to 2 have a case, so later points are left out and at most three
            ' points come back. The first moves by Distance, and the second and third by 2 *
            ' Distance.
            Select Case i
                Case 0
                    AdjustedList.Add(GetPointInDirection(Points.Item(i), Direction, Distance))
                Case 1
                    AdjustedList.Add(GetPointInDirection(Points.Item(i), Direction, 2 * Distance))
                Case 2
                    AdjustedList.Add(GetPointInDirection(Points.Item(i), Direction, 2 * Distance))

            End Select
        Next i

        Return AdjustedList

    End Function

    Function GetPointsAdjustedByVectorTriDn(ByVal Points As List(Of Point3d), ByVal Direction As Vector3d, ByVal Distance As Double) As List(Of Point3d)

        '' Exceptions will need to be made for the first and last end of plate configuration as moving the top 
        '' plate by the half thickness of the bottom plate will cause a plate that lacks mass in the center of the top plate
        '' A poor representation of how a plate will really behave.

        Dim AdjustedList As New List(Of Point3d)

        For i As Integer = 0 To Points.Count - 1
            Select Case i
                Case 0
                    AdjustedList.Add(GetPointInDirection(Points.Item(i), Direction, Distance))
                Case 1
                    ' The middle point keeps its position, and the first and third move by
                    ' Distance. Points after index 2 are left out.
                    AdjustedList.Add(GetPointInDirection(Points.Item(i), Direction, 0))
                Case 2
                    AdjustedList.Add(GetPointInDirection(Points.Item(i), Direction, Distance))

            End Select
        Next i

        Return AdjustedList

    End Function

    ''' <summary>
    ''' Tests if the value is odd
    ''' </summary>
    ''' <param name="value">Vaule to test</param>
    ''' <returns>Boolean True or False</returns>
    Function IsOdd(ByVal value As Integer) As Boolean
        ' The test is against 0 rather than 1 so negative odd values also count, since -3 Mod 2 is
        ' -1.
        Return value Mod 2 <> 0
    End Function

    Function DegreesToRadians(ByVal Deg As Double) As Double
        ' For example, 180 degrees gives Math.PI.
        Return Deg * Math.PI / 180.0
    End Function

    Function RadiansToDegrees(ByVal RadValue As Double) As Double
        Return RadValue * 180.0 / Math.PI
    End Function

    '''<summary>
    '''Gets a list of curves that are straight lines.
    '''</summary>
    '''<param name="ListOfCurves">Curves collection to test.</param>
    '''<param name="RefPoint">The point to use For ordinate calculations (usually bolt point).</param>
    '''<param name="WhichStraightCurves">Outer Or inner ring?</param>
    '''<returns>List Of straights.</returns>
    Function GetStraightsFromList(ByVal ListOfCurves As List(Of Curve3d), ByVal RefPoint As Point3d, ByVal WhichStraightCurves As WhichStraights) As List(Of Curve3d)

        Dim StraightCurves As New List(Of Curve3d)
        Dim CurveInfo As New List(Of CurveDets)
        Dim OuterStraightDistance As Double = Nothing
        '' Prepare to sort the curve straight lines
        '' Ordinate 3d the CS principal axes first. Then use the driving point Px Py in same fashion. Then compare test point distances. If the distances between are similar then add them to the list of inner curves

        '' Loop through the list of curves

        For i As Integer = 0 To ListOfCurves.Count - 1

            Dim Acurve As Curve3d = ListOfCurves(i)

            '' We want to extract  stright line denoted by the flat edge. All other segments of the HSS coping should be circular arcs (some 9 degrees)
            Select Case Acurve.GetType()
                ' Only lines and rays that report both a start and an end point are measured. Arcs
                ' and other curve types never reach the result.
                Case Curve3d.EntityType.AdLine, Curve3d.EntityType.AdRay ' Yes, it's straight curve    
                    '' Check the distance of the center of the line from the bolt point. If it is greater than what is stored then store the center each as Px Py
                    '' We'll set the catch tol to 1mm for now then test.
                    Dim StartPoint As New Point3d
                    Dim EndPoint As New Point3d

                    If Acurve.HasStartPoint(StartPoint) AndAlso Acurve.HasEndPoint(EndPoint) Then
                        '' Get the midpoint of the line
                        Dim MidPoint As Point3d = GetMidPointBetween(StartPoint, EndPoint)
                        '' Get the distance of the midpoint from the driving bolt point, in plan (Px Py)
                        Dim MidPointDistance As Double = New Point3d(MidPoint.X, MidPoint.Y, RefPoint.Z).DistanceTo(RefPoint)
                        ' OuterStraightDistance starts at 0, because Nothing converts to 0 for a
                        ' Double. After the loop it holds the farthest midpoint distance of any
                        ' straight.
                        If MidPointDistance > OuterStraightDistance Then
                            OuterStraightDistance = MidPointDistance
                        End If
                        '' Store each straight line
                        CurveInfo.Add(New CurveDets(i, MidPointDistance))
                    End If

            End Select
        Next

        '' Now that we have a list of all the straights we will read the Distance and Index and determine which are the outer straights and inner straights
        '' Call this once for outer straight curves and once for the inner straight curves.

        For Each item As CurveDets In CurveInfo


            Dim CheckDist As Boolean = False

            Select Case WhichStraightCurves
                Case WhichStraights.OuterStraights

                    ' Each straight carries a band of 1 unit either side of its midpoint distance.
                    ' Outer keeps the straights within 1 unit of the farthest one. With a farthest
                    ' distance of 50, a straight at 49.2 is kept and one at 48.5 is not.
                    CheckDist = (item.DistanceUpper > OuterStraightDistance)

                Case WhichStraights.InnerStraights

                    ' Inner keeps the straights that Outer leaves: those more than 1 unit nearer
                    ' than the farthest one.
                    CheckDist = (item.DistanceUpper <= OuterStraightDistance)

            End Select

            If CheckDist Then
                StraightCurves.Add(ListOfCurves(item.ListIndex))
            End If

            CheckDist = Nothing

        Next

        Return StraightCurves

    End Function

    Enum WhichStraights

        OuterStraights = 1
        InnerStraights = 2

    End Enum


    '' In this instance we want to experiment to see what is stored so rather than create a custom class we'll just store what we think will make sense.
    '' It may need to be converted to a class later.
    Private Structure CurveDets

        ''' <summary>
        ''' ListIndex points back into ListOfCurves, so that list must keep its order between the
        ''' two loops.
        ''' </summary>
        Dim ListIndex As Integer
        Dim DistanceUpper As Double
        Dim DistanceLower As Double
        Public Sub New(ByVal Index As Integer, ByVal Dist As Double)

            ListIndex = Index
            ' The band is fixed at 1 model unit either side of the distance, whatever the size of
            ' the curve.
            DistanceUpper = Dist + 1
            DistanceLower = Dist - 1

        End Sub
    End Structure

End Module
