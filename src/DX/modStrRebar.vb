' Turns a polyline stored in strDXRebar into a closed triangle mesh of a round bar, with helpers
' for angles, bounding-box diagonals and plane geometry. Points are appended with AddPoint after
' Initialize, and CreateTrianguleMesh then walks them in order. It picks one bend-plane normal and
' builds a circular ring at the first and last point with FindTMatrix and CreatePointAroundCenter.
' It builds each interior ring by pushing the previous ring along the incoming segment onto a
' joint plane from FindTMatrix2, using Intersect3D_RayPlane. Rings are then stitched into side
' triangles and two cap fans, and all point and output arrays are 1-based with index 0 left
' unused.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft
Namespace DX
    ''' <summary>
    ''' Axis-aligned bounds held as a max and a min per axis; nothing checks that each max is at or
    ''' above its min, and a swapped pair still gives a positive diagonal.
    ''' </summary>
    Public Structure StrStructureSize
        Dim xMax As Double
        Dim yMax As Double
        Dim zMax As Double
        Dim xMin As Double
        Dim yMin As Double
        Dim zMin As Double
        ''' <summary>
        ''' Length of the box diagonal by Pythagoras over three axes; for example, extents of 3, 4
        ''' and 0 give 5.
        ''' </summary>
        Public Function GetDiagonal() As Double
            Return Math.Sqrt((xMax - xMin) ^ 2 + (yMax - yMin) ^ 2 + (zMax - zMin) ^ 2)
        End Function
    End Structure
    Module modStrRebar
        ''' <summary>
        ''' Vertex count of every ring around the bar path; the mesh needs 12*numPnts+2 vertices.
        ''' </summary>
        Public Const PointsPerRing As Integer = 12
        ''' <summary>
        ''' Returns the direction of (xDiff, yDiff) as an angle in radians from 0 up to below 2π,
        ''' counterclockwise from +x. The inputs are passed ByRef but are never written.
        ''' </summary>
        Public Function CalCulateAngleDX(ByRef xDiff As Double, ByRef yDiff As Double) As Double
            Dim temp As Double
            Dim Pi As Double = 4 * Math.Atan(1)
            'Special Cases
            If xDiff = 0 Then
                If yDiff >= 0 Then temp = Pi / 2 Else temp = 3 * Pi / 2
            End If
            ' The y check runs after the x check, so the zero vector (0, 0) ends with 0 rather
            ' than π/2.
            If yDiff = 0 Then
                If xDiff >= 0 Then temp = 0 Else temp = Pi
            End If
            'Regular Cases
            If xDiff <> 0 And yDiff <> 0 Then
                ' Atan only covers -π/2 to π/2, so its absolute value is mapped per quadrant
                ' below. For example, (-1, -1) gives Atan(1) = π/4, and quadrant III yields π +
                ' π/4 = 5π/4.
                temp = Math.Atan(yDiff / xDiff)
                'Quadrant I
                If xDiff > 0 And yDiff > 0 Then temp = Math.Abs(temp)
                'Quadrant II
                If xDiff < 0 And yDiff > 0 Then temp = Pi - Math.Abs(temp)
                'Quadrant III
                If xDiff < 0 And yDiff < 0 Then temp = Pi + Math.Abs(temp)
                'Quadrant IV
                If xDiff > 0 And yDiff < 0 Then temp = 2 * Pi - Math.Abs(temp)
            End If
            Return temp
        End Function
        ''' <summary>
        ''' Orthogonal projection of Point onto the plane through PlanePoint with normal
        ''' PlaneNormal, where t = -n·(Point-PlanePoint)/(n·n) slides the point along n. Dividing by
        ''' n·n lets the normal have any nonzero length. For example, n = (0,0,2), a plane point at
        ''' the origin and the point (1,1,3) give t = -6/4 = -1.5 and the result (1,1,0).
        ''' </summary>
        Private Function FindPointAtIntersectionOfPlane(ByVal PlaneNormal As Vector3, ByVal PlanePoint As Vector3, ByVal Point As Vector3) As Vector3
            'PlanePoint = Point On The Plane.
            'Point = Point we are finding the attachment Point.
            Dim Vectorfromplane As New Vector3(0, 0, 0)
            Dim FinalPoint As New Vector3(0, 0, 0)
            'subtract the Points
            Dim Root As Double
            Dim Length2 As Double
            Dim t As Double
            Vectorfromplane.X = Point.X - PlanePoint.X
            Vectorfromplane.Y = Point.Y - PlanePoint.Y
            Vectorfromplane.Z = Point.Z - PlanePoint.Z
            Root = -Vector3.Dot(PlaneNormal, Vectorfromplane)
            Length2 = Vector3.Dot(PlaneNormal, PlaneNormal)
            t = Root / Length2
            FinalPoint.X = Point.X + t * PlaneNormal.X
            FinalPoint.Y = Point.Y + t * PlaneNormal.Y
            FinalPoint.Z = Point.Z + t * PlaneNormal.Z
            Return FinalPoint
        End Function
        Private Function Intersect3D_RayPlane(ByVal Sp0 As Vector3, ByVal Sp1 As Vector3, ByVal Pn As Vector3, ByVal pnv0 As Vector3, ByRef I As Vector3) As Integer
            Dim u As New Vector3(Sp1.X - Sp0.X, Sp1.Y - Sp0.Y, Sp1.Z - Sp0.Z)
            Dim w As New Vector3(Sp0.X - pnv0.X, Sp0.Y - pnv0.Y, Sp0.Z - pnv0.Z)
            Dim D, N, sI As Single
            Dim Psi As Single
            D = Vector3.Dot(Pn, u)
            N = -Vector3.Dot(Pn, w)
            ' The parallel test uses D without normalising, so the 0.0001 cutoff scales with the
            ' lengths of Pn and of the segment; a zero-length segment always counts as parallel.
            If Math.Abs(D) < 0.0001 Then
                If N = 0 Then
                    Psi = 2
                Else
                    Psi = 0
                End If
            Else
                ' Example: Sp0 (0,0,0), Sp1 (0,0,10) and the plane z = 4 with normal (0,0,1) give
                ' D = 10, N = 4 and sI = 0.4, so I = (0,0,4).
                sI = N / D
                I = New Vector3(Sp0.X + sI * u.X, Sp0.Y + sI * u.Y, Sp0.Z + sI * u.Z)
                Psi = 1
            End If
            Return Psi
        End Function
        ''' <summary>
        ''' A bar path with its tube radius and a colour value; x, y and z hold the path points at
        ''' indexes 1 to numPnts, and slot 0 is unused.
        ''' </summary>
        Public Structure strDXRebar
            Public numPnts As Integer
            Public radius As Double
            Public x() As Double
            Public y() As Double
            Public z() As Double
            Public clr As Integer
            ''' <summary>
            ''' Must run before AddPoint. It empties the path by shrinking the arrays to the single
            ''' unused slot 0 and setting numPnts to 0.
            ''' </summary>
            Public Sub Initialize(ByVal Radius1 As Double, ByVal inclr As Integer)
                numPnts = 0
                ReDim x(0)
                ReDim y(0)
                ReDim z(0)
                radius = Radius1
                clr = inclr
            End Sub
            ''' <summary>
            ''' Increments numPnts and stores the point at that index, growing each array by one
            ''' with ReDim Preserve, which copies the array on every call; always returns True.
            ''' </summary>
            Public Function AddPoint(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double) As Boolean
                numPnts = numPnts + 1
                ReDim Preserve x(numPnts)
                ReDim Preserve y(numPnts)
                ReDim Preserve z(numPnts)
                x(numPnts) = x1
                y(numPnts) = y1
                z(numPnts) = z1
                Return True
            End Function
            ''' <summary>
            ''' Gives 1/sin(θ/2), where θ is the angle between the unit directions of segments 1→2
            ''' and 2→3; a right-angle turn gives θ/2 = π/4 and a result of about 1.414. When both
            ''' segments point the same way, θ is 0, the guard skips the division, and 0 is
            ''' returned.
            ''' </summary>
            Private Function getRadiusMultiplier(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, _
                                                ByVal y2 As Double, ByVal z2 As Double, ByVal x3 As Double, ByVal y3 As Double, _
                                                ByVal z3 As Double) As Double
                Dim mag As Double

                Dim BaseVector As New Vector3
                Dim NextVector As New Vector3

                Dim RadiusMultiplier As Double = 1
                BaseVector = New Vector3(x2 - x1, y2 - y1, z2 - z1)
                NextVector = New Vector3(x3 - x2, y3 - y2, z3 - z2)
                mag = BaseVector.Length
                BaseVector.X = BaseVector.X / mag
                BaseVector.Y = BaseVector.Y / mag
                BaseVector.Z = BaseVector.Z / mag
                mag = NextVector.Length
                NextVector.X = NextVector.X / mag
                NextVector.Y = NextVector.Y / mag
                NextVector.Z = NextVector.Z / mag
                RadiusMultiplier = Math.Acos(Vector3.Dot(BaseVector, NextVector)) / 2
                If RadiusMultiplier <> 0 Then RadiusMultiplier = Math.Abs(1 / Math.Sin(RadiusMultiplier))
                Return RadiusMultiplier
            End Function

            ''' <summary>
            ''' Builds a closed tube with one ring of PointsPerRing vertices per path point, plus two cap
            ''' centres at NumberPoints-1 (start) and NumberPoints (end). All output arrays are
            ''' 1-based. Needs numPnts &gt;= 2, because with one point the first ring reads x(2).
            ''' For example, 3 points give 38 vertices and 72 triangles.
            ''' </summary>
            Public Function CreateTrianguleMesh(ByRef NumberPoints As Integer, ByRef outX() As Double, ByRef outy() As Double, _
                                                ByRef outZ() As Double, ByRef nx() As Double, ByRef ny() As Double, ByRef nz() As Double, _
                                                ByRef NumberTriangles As Integer, ByRef Connectivity(,) As Integer) As Boolean
                Dim pt1 As Integer
                Dim i As Integer
                Dim PointRadius As Double
                Dim T(,) As Double

                Dim PlaneNormal As New Vector3(0, 0, 0)
                Dim p1 As New Vector3(0, 0, 0)
                Dim p3 As New Vector3(0, 0, 0)
                Dim foundPlaneNormal As Boolean = False
                Dim stepX, stepY, stepZ As Double
                ' Outputs are sized from numPnts before any geometry is built; the ring for path
                ' point k fills slots PointsPerRing*(k-1)+1 to PointsPerRing*k.
                NumberPoints = numPnts * PointsPerRing + 2
                ReDim outX(NumberPoints)
                ReDim outy(NumberPoints)
                ReDim outZ(NumberPoints)
                ReDim nx(NumberPoints)
                ReDim ny(NumberPoints)
                ReDim nz(NumberPoints)
                ' Side triangles are two per ring vertex for each of the numPnts-1 segments, and
                ' the 24 cover two cap fans of PointsPerRing triangles each; here the value only
                ' sizes Connectivity.
                NumberTriangles = (numPnts - 1) * PointsPerRing * 2 + 24
                ReDim Connectivity(NumberTriangles, 3)
                ' Takes the first non-zero cross product of the two legs at an interior point as
                ' the bend-plane normal that every frame below shares. With fewer than three
                ' points, or a straight path, it stays zero and the frame builders fall back to
                ' their own reference vectors.
                For pt1 = 1 To numPnts - 2
                    p1 = New Vector3(x(pt1) - x(pt1 + 1), y(pt1) - y(pt1 + 1), z(pt1) - z(pt1 + 1))
                    p3 = New Vector3(x(pt1 + 2) - x(pt1 + 1), y(pt1 + 2) - y(pt1 + 1), z(pt1 + 2) - z(pt1 + 1))
                    PlaneNormal = Vector3.Cross(p1, p3)
                    If PlaneNormal.Length > 0 Then
                        PlaneNormal.Normalize()
                        foundPlaneNormal = True
                    End If
                    If foundPlaneNormal Then
                        Exit For
                    End If
                Next
                ' Reset so that it counts only side triangles as they are written; cap rows are
                ' filled at fixed positions past them.
                NumberTriangles = 0
                For pt1 = 1 To numPnts
                    Dim px(), py(), pz() As Double
                    ReDim px(0)
                    ReDim py(0)
                    ReDim pz(0)
                    ' Interior ring: each vertex of the previous ring, already stored in
                    ' outX/outy/outZ by the prior iteration, is shot along the incoming segment
                    ' direction onto the plane through this point whose normal is column 3 of T.
                    ' This joins the ring to the previous one, and it means rings must be built in
                    ' increasing pt1.
                    If pt1 > 1 And pt1 < numPnts Then
                        T = FindTMatrix2(x(pt1 - 1), y(pt1 - 1), z(pt1 - 1), x(pt1), y(pt1), z(pt1), x(pt1 + 1), y(pt1 + 1), z(pt1 + 1), PlaneNormal)
                        Dim planeNorm As New Vector3(T(1, 3), T(2, 3), T(3, 3))
                        Dim PlanePoint As New Vector3(x(pt1), y(pt1), z(pt1))
                        ' If the incoming segment has zero length, the step values stay as they
                        ' were, but the ray then has zero length and counts as parallel, so the
                        ' previous ring is copied unchanged.
                        Dim dist As Double = Math.Sqrt((x(pt1) - x(pt1 - 1)) ^ 2 + (y(pt1) - y(pt1 - 1)) ^ 2 + (z(pt1) - z(pt1 - 1)) ^ 2)
                        If dist > 0 Then
                            stepX = (x(pt1) - x(pt1 - 1)) / dist
                            stepY = (y(pt1) - y(pt1 - 1)) / dist
                            stepZ = (z(pt1) - z(pt1 - 1)) / dist
                        End If
                        ReDim px(modStrRebar.PointsPerRing)
                        ReDim py(modStrRebar.PointsPerRing)
                        ReDim pz(modStrRebar.PointsPerRing)
                        Dim index As Integer
                        For i = 1 To modStrRebar.PointsPerRing
                            ' Slots of ring pt1-1; for pt1 = 2 and i = 1 this is slot 1.
                            index = modStrRebar.PointsPerRing * (pt1 - 2) + i
                            Dim RayStart As New Vector3(outX(index), outy(index), outZ(index))
                            Dim RayEnd As New Vector3(outX(index) + (stepX * dist), outy(index) + (stepY * dist), outZ(index) + (stepZ * dist))
                            Dim p12 As New Vector3(0, 0, 0)
                            ' A ray parallel to the plane falls back to moving the vertex the full
                            ' segment length.
                            If Intersect3D_RayPlane(RayStart, RayEnd, planeNorm, PlanePoint, p12) = 1 Then
                                px(i) = p12.X
                                py(i) = p12.Y
                                pz(i) = p12.Z
                            Else
                                px(i) = RayEnd.X
                                py(i) = RayEnd.Y
                                pz(i) = RayEnd.Z
                            End If
                        Next
                    ElseIf pt1 = 1 Then
                        PointRadius = 1
                        T = FindTMatrix(x(pt1), y(pt1), z(pt1), x(pt1 + 1), y(pt1 + 1), z(pt1 + 1), PlaneNormal)
                        CreatePointAroundCenter(x(pt1), y(pt1), z(pt1), T, radius * PointRadius, modStrRebar.PointsPerRing, px, py, pz)
                    ElseIf pt1 = numPnts Then
                        PointRadius = 1
                        T = FindTMatrix(x(pt1 - 1), y(pt1 - 1), z(pt1 - 1), x(pt1), y(pt1), z(pt1), PlaneNormal)
                        CreatePointAroundCenter(x(pt1), y(pt1), z(pt1), T, radius * PointRadius, modStrRebar.PointsPerRing, px, py, pz)
                    End If
                    Dim index1 As Integer
                    ' Copies the ring into its slots; for pt1 = 2 these are slots 13 to 24.
                    For i = 1 To modStrRebar.PointsPerRing
                        index1 = modStrRebar.PointsPerRing * (pt1 - 1) + i
                        outX(index1) = px(i)
                        outy(index1) = py(i)
                        outZ(index1) = pz(i)
                    Next
                    Dim l As Double
                    Dim dirX, dirY, dirZ As Double
                    ' Normals point radially from the path point to each ring vertex. Interior
                    ' rings are not at a fixed distance, so only the direction is kept. A vertex
                    ' lying on the path point keeps the zero normal left by ReDim.
                    For i = 1 To modStrRebar.PointsPerRing
                        l = Math.Sqrt((px(i) - x(pt1)) ^ 2 + (py(i) - y(pt1)) ^ 2 + (pz(i) - z(pt1)) ^ 2)
                        If l > 0 Then
                            dirX = (px(i) - x(pt1)) / l
                            dirY = (py(i) - y(pt1)) / l
                            dirZ = (pz(i) - z(pt1)) / l
                            nx(modStrRebar.PointsPerRing * (pt1 - 1) + i) = dirX
                            ny(modStrRebar.PointsPerRing * (pt1 - 1) + i) = dirY
                            nz(modStrRebar.PointsPerRing * (pt1 - 1) + i) = dirZ
                        End If


                    Next

                    ' Two triangles per quad between this ring and the next, with vertex i+1
                    ' wrapping to 1 after PointsPerRing. For example, pt1 = 1 and i = 12 give (12, 1, 24)
                    ' and (1, 13, 24) in slots 1, 2, 3.
                    If pt1 <> numPnts Then
                        For i = 1 To modStrRebar.PointsPerRing
                            NumberTriangles = NumberTriangles + 1
                            Connectivity(NumberTriangles, 1) = i + (pt1 - 1) * modStrRebar.PointsPerRing
                            Connectivity(NumberTriangles, 2) = i + 1 + (pt1 - 1) * modStrRebar.PointsPerRing
                            If i + 1 > modStrRebar.PointsPerRing Then Connectivity(NumberTriangles, 2) = 1 + (pt1 - 1) * modStrRebar.PointsPerRing
                            Connectivity(NumberTriangles, 3) = i + pt1 * modStrRebar.PointsPerRing
                            NumberTriangles = NumberTriangles + 1
                            Connectivity(NumberTriangles, 3) = i + pt1 * modStrRebar.PointsPerRing
                            Connectivity(NumberTriangles, 2) = i + 1 + pt1 * modStrRebar.PointsPerRing
                            If i + 1 > modStrRebar.PointsPerRing Then Connectivity(NumberTriangles, 2) = 1 + pt1 * modStrRebar.PointsPerRing
                            Connectivity(NumberTriangles, 1) = i + 1 + (pt1 - 1) * modStrRebar.PointsPerRing
                            If i + 1 > modStrRebar.PointsPerRing Then Connectivity(NumberTriangles, 1) = 1 + (pt1 - 1) * modStrRebar.PointsPerRing
                        Next

                    End If

                    ' Start cap: the centre sits in slot NumberPoints-1, and its fan fills the
                    ' PointsPerRing rows right after all side triangles, in slot order (next,
                    ' current, centre). For 3 points these are rows 49 to 60, with centre 37.
                    If pt1 = 1 Then
                        outX(NumberPoints - 1) = x(pt1)
                        outy(NumberPoints - 1) = y(pt1)
                        outZ(NumberPoints - 1) = z(pt1)
                        For i = 1 To modStrRebar.PointsPerRing

                            Connectivity((numPnts - 1) * modStrRebar.PointsPerRing * 2 + i, 3) = NumberPoints - 1
                            Connectivity((numPnts - 1) * modStrRebar.PointsPerRing * 2 + i, 2) = i + (pt1 - 1) * modStrRebar.PointsPerRing
                            If i <> modStrRebar.PointsPerRing Then
                                Connectivity((numPnts - 1) * modStrRebar.PointsPerRing * 2 + i, 1) = i + 1 + (pt1 - 1) * modStrRebar.PointsPerRing
                            Else
                                Connectivity((numPnts - 1) * modStrRebar.PointsPerRing * 2 + i, 1) = 1 + (pt1 - 1) * modStrRebar.PointsPerRing
                            End If
                        Next

                    End If
                    ' End cap: the centre sits in slot NumberPoints and its fan fills the last
                    ' PointsPerRing rows in slot order (centre, current, next), the reverse of the
                    ' start cap, so the two fans wind oppositely. For 3 points these are rows 61
                    ' to 72, with centre 38.
                    If pt1 = numPnts Then
                        outX(NumberPoints) = x(pt1)
                        outy(NumberPoints) = y(pt1)
                        outZ(NumberPoints) = z(pt1)
                        For i = 1 To modStrRebar.PointsPerRing

                            Connectivity((numPnts - 1) * modStrRebar.PointsPerRing * 2 + modStrRebar.PointsPerRing + i, 1) = NumberPoints

                            Connectivity((numPnts - 1) * modStrRebar.PointsPerRing * 2 + modStrRebar.PointsPerRing + i, 2) = i + (pt1 - 1) * modStrRebar.PointsPerRing
                            If i <> modStrRebar.PointsPerRing Then
                                Connectivity((numPnts - 1) * modStrRebar.PointsPerRing * 2 + modStrRebar.PointsPerRing + i, 3) = i + 1 + (pt1 - 1) * modStrRebar.PointsPerRing
                            Else
                                Connectivity((numPnts - 1) * modStrRebar.PointsPerRing * 2 + modStrRebar.PointsPerRing + i, 3) = 1 + (pt1 - 1) * modStrRebar.PointsPerRing
                            End If
                        Next

                    End If

                Next
                ' The loop counted only side triangles, 2*PointsPerRing*(numPnts-1); adding both
                ' cap fans brings the count back to the allocated total.
                NumberTriangles = NumberTriangles + 24
                Return True
            End Function
            ''' <summary>
            ''' Places NumberPoints points evenly around the centre, starting at angle 0. Each point
            ''' is laid out on a circle in the local plane and then mapped by T, whose columns 1 and
            ''' 2 span the ring plane while column 3 is multiplied by zero. With 12 points the step
            ''' is 30°, and point 4 at 90° lands at the centre plus radius times column 2. Outputs
            ''' are resized 1-based, and the function always returns True.
            ''' </summary>
            Private Function CreatePointAroundCenter(ByVal Cenx As Double, ByVal cenY As Double, ByVal cenz As Double, _
                                                     ByVal T As Double(,), ByVal radius As Double, ByVal NumberPoints As Integer, _
                                                     ByRef outx() As Double, ByRef outy() As Double, ByRef outz() As Double) _
                                                     As Boolean
                Dim Angle As Double
                Dim i As Integer
                Dim p0x(), p0y(), p0z() As Double
                ReDim outx(NumberPoints)
                ReDim outy(NumberPoints)
                ReDim outz(NumberPoints)
                ReDim p0x(NumberPoints)
                ReDim p0y(NumberPoints)
                ReDim p0z(NumberPoints)
                Angle = 2 * Math.PI / NumberPoints
                For i = 1 To NumberPoints
                    p0x(i) = radius * Math.Cos(Angle * (i - 1))
                    p0y(i) = radius * Math.Sin(Angle * (i - 1))
                    p0z(i) = 0
                Next i
                For i = 1 To NumberPoints
                    outx(i) = Cenx + p0x(i) * T(1, 1) + p0y(i) * T(1, 2) + p0z(i) * T(1, 3)
                    outy(i) = cenY + p0x(i) * T(2, 1) + p0y(i) * T(2, 2) + p0z(i) * T(2, 3)
                    outz(i) = cenz + p0x(i) * T(3, 1) + p0y(i) * T(3, 2) + p0z(i) * T(3, 3)
                Next

                Return True
            End Function
            ''' <summary>
            ''' Builds a frame for a ring at right angles to segment 1→2, as a 1-based 3×3 matrix.
            ''' Column 3 is the unit segment direction, column 1 is the unit cross product of that
            ''' direction with a reference vector, and column 2 is their cross product. For
            ''' (0,0,0)→(2,0,0) with no bend normal, the reference is +Z and the columns are
            ''' (0,-1,0), (0,0,-1) and (1,0,0).
            ''' </summary>
            Private Function FindTMatrix(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, _
                                         ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, _
                                         ByVal Inplane As Vector3) As Double(,)
                'T(3 by 3) index from 1
                Dim t(3, 3) As Double
                Dim i, j As Integer
                For i = 1 To 3
                    For j = 1 To 3
                        t(i, j) = 0
                    Next j
                Next i
                Dim vector1 As Vector3
                vector1 = New Vector3(x2 - x1, y2 - y1, z2 - z1)
                Dim l As Double
                l = vector1.Length
                ' A zero-length segment gives the identity, so the ring lies in the global XY
                ' plane.
                If l = 0 Then
                    t(1, 1) = 1 : t(2, 2) = 1 : t(3, 3) = 1
                    Return t
                End If
                Dim vector2 As Vector3
                ' When the segment has no component along one axis and non-zero components along
                ' the other two, that axis is already perpendicular to it and becomes the
                ' reference. Otherwise the shared bend normal is used, then +Z.
                If x1 = x2 And y1 <> y2 And z1 <> z2 Then
                    vector2 = New Vector3(1, 0, 0)
                ElseIf y1 = y2 And x1 <> x2 And z1 <> z2 Then
                    vector2 = New Vector3(0, 1, 0)
                ElseIf z1 = z2 And x1 <> x2 And y1 <> y2 Then
                    vector2 = New Vector3(0, 0, 1)
                ElseIf Inplane.Length > 0 Then
                    vector2 = Inplane

                Else
                    vector2 = New Vector3(0, 0, 1)
                End If
                Dim crossVector As Vector3
                crossVector = Vector3.Cross(vector1, vector2)
                Dim l1 As Double = crossVector.Length
                ' A reference parallel to the segment, such as +Z for a vertical segment with no
                ' bend normal, gives a zero cross product and falls back to the identity, whose
                ' column 3 is +Z.
                If l1 = 0 Then
                    t(1, 1) = 1 : t(2, 2) = 1 : t(3, 3) = 1
                    Return t
                End If
                crossVector.X = crossVector.X / l1
                crossVector.Y = crossVector.Y / l1
                crossVector.Z = crossVector.Z / l1
                Dim vx, vy, vz As Vector3
                vx = New Vector3(vector1.X / l, vector1.Y / l, vector1.Z / l)
                vy = New Vector3(crossVector.X, crossVector.Y, crossVector.Z)
                vz = Vector3.Cross(vx, vy)
                l = vz.Length
                vz.X = vz.X / l
                vz.Y = vz.Y / l
                vz.Z = vz.Z / l
                t(1, 1) = vy.X
                t(1, 2) = vz.X
                t(1, 3) = vx.X
                t(2, 1) = vy.Y
                t(2, 2) = vz.Y
                t(2, 3) = vx.Y
                t(3, 1) = vy.Z
                t(3, 2) = vz.Z
                t(3, 3) = vx.Z
                Return t
            End Function
            ''' <summary>
            ''' Builds the frame at interior point 2 between neighbours 1 and 3. Column 1 is the
            ''' unit bisector pointing into the bend, column 3 is the cross product of the bisector
            ''' with a reference vector and serves as the joint-plane normal, and column 2 completes
            ''' the set. For 1 = (-1,0,0), 2 = origin and 3 = (0,1,0), the bisector is
            ''' (-0.707,0.707,0), the reference is +Z, and column 3 is (0.707,0.707,0), giving the
            ''' plane x = -y between the legs.
            ''' </summary>
            Private Function FindTMatrix2(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, _
                                         ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, _
                                         ByVal x3 As Double, ByVal y3 As Double, ByVal z3 As Double, _
                                          ByVal inplane As Vector3) As Double(,)
                'T(3 by 3) index from 1
                Dim t(3, 3) As Double
                Dim i, j As Integer
                For i = 1 To 3
                    For j = 1 To 3
                        t(i, j) = 0
                    Next j
                Next i
                Dim d1, d2 As Double
                d1 = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2 + (z2 - z1) ^ 2)
                d2 = Math.Sqrt((x2 - x3) ^ 2 + (y2 - y3) ^ 2 + (z2 - z3) ^ 2)
                ' Moves both neighbours to unit distance along their legs so the bisector does not
                ' lean toward the longer leg; a zero-length leg skips this step.
                If d1 > 0 And d2 > 0 Then
                    x1 = x2 - (x2 - x1) / d1 : y1 = y2 - (y2 - y1) / d1 : z1 = z2 - (z2 - z1) / d1
                    x3 = x2 - (x2 - x3) / d2 : y3 = y2 - (y2 - y3) / d2 : z3 = z2 - (z2 - z3) / d2
                End If
                Dim vector1 As Vector3
                vector1 = New Vector3(((x1 + x3) / 2) - x2, ((y1 + y3) / 2) - y2, ((z1 + z3) / 2) - z2)

                Dim l, l1 As Double
                l = vector1.Length
                ' On a straight run the two unit legs are opposite and the midpoint falls on point
                ' 2, so the incoming direction is used instead.
                If l = 0 Then
                    vector1 = New Vector3(x2 - x1, y2 - y1, z2 - z1)
                    vector1 = Vector3.Normalize(vector1)
                Else
                    vector1.X = vector1.X / l
                    vector1.Y = vector1.Y / l
                    vector1.Z = vector1.Z / l
                End If

                Dim vector2 As Vector3
                ' A coordinate shared by all three points marks an axis normal to their common
                ' plane. It is tried before the shared bend normal, and +Z comes last.
                If x1 = x2 And x2 = x3 Then
                    vector2 = New Vector3(1, 0, 0)
                ElseIf y1 = y2 And y2 = y3 Then
                    vector2 = New Vector3(0, 1, 0)
                ElseIf z1 = z2 And z2 = z3 Then
                    vector2 = New Vector3(0, 0, 1)
                ElseIf inplane.Length > 0 Then
                    vector2 = inplane

                Else
                    vector2 = New Vector3(0, 0, 1)
                End If
                Dim crossVector As Vector3
                crossVector = Vector3.Cross(vector1, vector2)
                l1 = crossVector.Length
                ' A reference parallel to the bisector gives the identity frame.
                If l1 = 0 Then
                    t(1, 1) = 1 : t(2, 2) = 1 : t(3, 3) = 1
                    Return t
                End If
                Dim vx, vy, vz As Vector3
                ' Column 3 keeps the cross product unscaled. It has unit length when the reference
                ' is at right angles to the bisector, and its length only enters the parallel test
                ' in Intersect3D_RayPlane.
                vz = New Vector3(crossVector.X, crossVector.Y, crossVector.Z)
                vy = New Vector3(vector1.X, vector1.Y, vector1.Z)
                vx = Vector3.Cross(vz, vy)
                l = vx.Length
                vx.X = vx.X / l : vx.Y = vx.Y / l : vx.Z = vx.Z / l
                t(1, 1) = vy.X
                t(1, 2) = vx.X
                t(1, 3) = vz.X

                t(2, 1) = vy.Y
                t(2, 2) = vx.Y
                t(2, 3) = vz.Y
                t(3, 1) = vy.Z
                t(3, 2) = vx.Z
                t(3, 3) = vz.Z
                Return t
            End Function

        End Structure

    End Module
End Namespace
