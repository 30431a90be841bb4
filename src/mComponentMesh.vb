Imports ZENLELIX.NAUtil.Gr3D

''' <summary>
''' Mesh helpers shared by the template components. A ring or loop is a closed List(Of sPoint3D)
''' (the first point is not repeated); every quad is a 4-corner cGMPolygon named "A" and its
''' index in the mesh, so names stay unique within one component mesh.
''' </summary>
Friend Module mComponentMesh

    Friend ReadOnly XDir As New sPoint3D(1, 0, 0)
    Friend ReadOnly YDir As New sPoint3D(0, 1, 0)
    Friend ReadOnly ZDir As New sPoint3D(0, 0, 1)

    ''' <summary>
    ''' The in-plane axes of the plane normal to inNormal: U = Z x normal (X when the normal is
    ''' along Z), V = normal x U. For a normal along +X, U is +Y and V is +Z.
    ''' </summary>
    Private Sub PlaneAxes(ByVal inNormal As sPoint3D, ByRef u As sPoint3D, ByRef v As sPoint3D)
        Dim n As sPoint3D = inNormal.Unit()
        u = ZDir.Cross(n)
        If u.Length < 0.000000001 Then u = XDir Else u = u.Unit()
        v = n.Cross(u)
    End Sub

    ''' <summary>inCount points of the circle of diameter inDiameter about inCenter, normal to inNormal, starting on U.</summary>
    Friend Function CircleRing(ByVal inCenter As sPoint3D, ByVal inNormal As sPoint3D, ByVal inDiameter As Double, ByVal inCount As Integer) As List(Of sPoint3D)
        Dim u As sPoint3D, v As sPoint3D
        PlaneAxes(inNormal, u, v)
        Dim r As New List(Of sPoint3D)
        For k As Integer = 0 To inCount - 1
            Dim a As Double = 2 * Math.PI * k / inCount
            r.Add(inCenter.Plus(u.Times(inDiameter / 2 * Math.Cos(a))).Plus(v.Times(inDiameter / 2 * Math.Sin(a))))
        Next
        Return r
    End Function

    ''' <summary>
    ''' The rectangle inWidth (along U) by inHeight (along V) about inCenter, normal to inNormal,
    ''' from the (-U, -V) corner on; each side cut into ceil(side / inMaxSize) parts.
    ''' </summary>
    Friend Function RectangleRing(ByVal inCenter As sPoint3D, ByVal inNormal As sPoint3D, ByVal inWidth As Double, ByVal inHeight As Double, ByVal inMaxSize As Double) As List(Of sPoint3D)
        Dim u As sPoint3D, v As sPoint3D
        PlaneAxes(inNormal, u, v)
        Dim corners() As sPoint3D = {u.Times(-inWidth / 2).Plus(v.Times(-inHeight / 2)), u.Times(inWidth / 2).Plus(v.Times(-inHeight / 2)),
                                     u.Times(inWidth / 2).Plus(v.Times(inHeight / 2)), u.Times(-inWidth / 2).Plus(v.Times(inHeight / 2))}
        Dim r As New List(Of sPoint3D)
        For c As Integer = 0 To 3
            Dim a As sPoint3D = corners(c), b As sPoint3D = corners((c + 1) Mod 4)
            Dim n As Integer = Parts(b.Minus(a).Length, inMaxSize)
            For k As Integer = 0 To n - 1
                r.Add(inCenter.Plus(a).Plus(b.Minus(a).Times(k / n)))
            Next
        Next
        Return r
    End Function

    ''' <summary>ceil(inLength / inSize), at least 1.</summary>
    Friend Function Parts(ByVal inLength As Double, ByVal inSize As Double) As Integer
        Return Math.Max(1, CInt(Math.Ceiling(inLength / inSize)))
    End Function

    ''' <summary>
    ''' One quad between each pair of neighbouring points of two rings of equal count (the rings close).
    ''' It faces along (next point - point) x (inRing2 - inRing1): outward where a ring counter-clockwise
    ''' about its normal is swept along it, +Z where inRing1 is the outer of two such loops about +Z.
    ''' </summary>
    Friend Sub AddQuads(ByVal inMesh As cGMEntities, ByVal inRing1 As List(Of sPoint3D), ByVal inRing2 As List(Of sPoint3D), ByVal inThickness As Double)
        Dim n As Integer = inRing1.Count
        For i As Integer = 0 To n - 1
            Dim j As Integer = (i + 1) Mod n
            inMesh.Add(New cGMPolygon("A" & (inMesh.Count + 1), {New sPoint3D, inRing1(i), inRing1(j), inRing2(j), inRing2(i)}, inThickness))
        Next
    End Sub

    ''' <summary>inRows rows of quads from inRing1 to inRing2, the rows between them spaced evenly along each point's straight path.</summary>
    Friend Sub AddRows(ByVal inMesh As cGMEntities, ByVal inRing1 As List(Of sPoint3D), ByVal inRing2 As List(Of sPoint3D), ByVal inRows As Integer, ByVal inThickness As Double)
        Dim prev As List(Of sPoint3D) = inRing1
        For k As Integer = 1 To inRows
            Dim t As Double = k / inRows
            Dim cur As List(Of sPoint3D)
            If k = inRows Then
                cur = inRing2
            Else
                cur = New List(Of sPoint3D)
                For i As Integer = 0 To inRing1.Count - 1
                    Dim p As sPoint3D = inRing1(i)
                    cur.Add(p.Plus(inRing2(i).Minus(p).Times(t)))
                Next
            End If
            AddQuads(inMesh, prev, cur, inThickness)
            prev = cur
        Next
    End Sub

    ''' <summary>Sweeps inRing inLength along inDir (ceil(length / inSizeLong) divisions) and returns the end ring.</summary>
    Friend Function SweepStraight(ByVal inMesh As cGMEntities, ByVal inRing As List(Of sPoint3D), ByVal inDir As sPoint3D, ByVal inLength As Double, ByVal inSizeLong As Double, ByVal inThickness As Double) As List(Of sPoint3D)
        Dim d As sPoint3D = inDir.Unit().Times(inLength)
        Dim r As New List(Of sPoint3D)
        For Each p As sPoint3D In inRing
            r.Add(p.Plus(d))
        Next
        AddRows(inMesh, inRing, r, Parts(inLength, inSizeLong), inThickness)
        Return r
    End Function

    ''' <summary>
    ''' Sweeps inRing by inDegrees (positive = counter-clockwise seen from +Z) about the Z-parallel
    ''' axis through inCenter, the path at inRadius from it: ceil(arc length / inSizeLong)
    ''' divisions, at least one per 15 degrees. Returns the end ring.
    ''' </summary>
    Friend Function SweepArc(ByVal inMesh As cGMEntities, ByVal inRing As List(Of sPoint3D), ByVal inCenter As sPoint3D, ByVal inDegrees As Double, ByVal inRadius As Double, ByVal inSizeLong As Double, ByVal inThickness As Double) As List(Of sPoint3D)
        Dim n As Integer = Math.Max(Parts(Math.Abs(inDegrees) * Math.PI / 180 * inRadius, inSizeLong), Parts(Math.Abs(inDegrees), 15))
        Dim prev As List(Of sPoint3D) = inRing
        For k As Integer = 1 To n
            Dim a As Double = inDegrees * k / n
            Dim cur As New List(Of sPoint3D)
            For Each p As sPoint3D In inRing
                cur.Add(p.Minus(inCenter).Rotated(eAxisDirections.Zaxis, a).Plus(inCenter))
            Next
            AddQuads(inMesh, prev, cur, inThickness)
            prev = cur
        Next
        Return prev
    End Function

    ''' <summary>Each point of inRing moved along inDir onto the plane through inPlanePoint normal to inPlaneNormal.</summary>
    Friend Function ProjectRing(ByVal inRing As List(Of sPoint3D), ByVal inDir As sPoint3D, ByVal inPlanePoint As sPoint3D, ByVal inPlaneNormal As sPoint3D) As List(Of sPoint3D)
        Dim r As New List(Of sPoint3D)
        For Each p As sPoint3D In inRing
            r.Add(p.Plus(inDir.Times(inPlanePoint.Minus(p).Dot(inPlaneNormal) / inDir.Dot(inPlaneNormal))))
        Next
        Return r
    End Function

    ''' <summary>
    ''' The mitre ring at inCorner where a leg along inDir1 meets a leg along inDir2: inRing (a
    ''' ring of the first leg) moved along inDir1 onto the plane that halves the angle between the
    ''' legs (normal inDir1 + inDir2, both unit).
    ''' </summary>
    Friend Function MitreRing(ByVal inRing As List(Of sPoint3D), ByVal inDir1 As sPoint3D, ByVal inCorner As sPoint3D, ByVal inDir2 As sPoint3D) As List(Of sPoint3D)
        Return ProjectRing(inRing, inDir1, inCorner, inDir1.Unit().Plus(inDir2.Unit()))
    End Function

    ''' <summary>Quads between two closed loops of equal count in one plane: ceil(largest gap / inMaxSize) rows.</summary>
    Friend Sub Loft(ByVal inMesh As cGMEntities, ByVal inLoop1 As List(Of sPoint3D), ByVal inLoop2 As List(Of sPoint3D), ByVal inMaxSize As Double, ByVal inThickness As Double)
        Dim aGap As Double = 0
        For i As Integer = 0 To inLoop1.Count - 1
            aGap = Math.Max(aGap, inLoop1(i).DistanceFromPoint(inLoop2(i)))
        Next
        AddRows(inMesh, inLoop1, inLoop2, Parts(aGap, inMaxSize), inThickness)
    End Sub

    ''' <summary>
    ''' Two straight legs from inRing (at the origin, normal to +X): leg 1 inLeg1 along +X to the
    ''' mitre ring, leg 2 inLeg2 along +X turned inDegrees toward +Y. Returns the end ring.
    ''' </summary>
    Friend Function SweepMitred(ByVal inMesh As cGMEntities, ByVal inRing As List(Of sPoint3D), ByVal inLeg1 As Double, ByVal inDegrees As Double, ByVal inLeg2 As Double, ByVal inSizeLong As Double, ByVal inThickness As Double) As List(Of sPoint3D)
        Dim d2 As sPoint3D = XDir.Rotated(eAxisDirections.Zaxis, inDegrees)
        Dim aCorner As sPoint3D = XDir.Times(inLeg1)
        Dim aMitre As List(Of sPoint3D) = MitreRing(inRing, XDir, aCorner, d2)
        Dim aEnd As List(Of sPoint3D) = ProjectRing(aMitre, d2, aCorner.Plus(d2.Times(inLeg2)), d2)
        AddRows(inMesh, inRing, aMitre, Parts(inLeg1, inSizeLong), inThickness)
        AddRows(inMesh, aMitre, aEnd, Parts(inLeg2, inSizeLong), inThickness)
        Return aEnd
    End Function

    ''' <summary>Clears inPlanes and adds one end plane for each ring.</summary>
    Friend Sub SetEndPlanes(ByVal inPlanes As List(Of cComponentEndPlane), ByVal ParamArray inRings() As List(Of sPoint3D))
        inPlanes.Clear()
        For Each r As List(Of sPoint3D) In inRings
            inPlanes.Add(New cComponentEndPlane(r))
        Next
    End Sub

    ''' <summary>
    ''' The rectangle inWidth (along X) by inLength (along Y) about the origin in the XY plane, met by
    ''' the rays from the origin through the points of inRing (so at the same angles); then each corner
    ''' replaces the point nearest to it, so the loop keeps the whole outline.
    ''' </summary>
    Friend Function RectangleAt(ByVal inRing As List(Of sPoint3D), ByVal inWidth As Double, ByVal inLength As Double) As List(Of sPoint3D)
        Dim r As New List(Of sPoint3D)
        For Each p As sPoint3D In inRing
            r.Add(p.Times(Math.Min(inWidth / 2 / Math.Abs(p.X), inLength / 2 / Math.Abs(p.Y))))
        Next
        For Each c As sPoint3D In {New sPoint3D(inWidth / 2, inLength / 2, 0), New sPoint3D(-inWidth / 2, inLength / 2, 0), New sPoint3D(-inWidth / 2, -inLength / 2, 0), New sPoint3D(inWidth / 2, -inLength / 2, 0)}
            ' The first of the points nearest to the corner.
            Dim aNearest As Integer = 0
            Dim aNearestDist As Double = r(0).DistanceFromPoint(c)
            For i As Integer = 1 To r.Count - 1
                Dim d As Double = r(i).DistanceFromPoint(c)
                If d < aNearestDist Then
                    aNearest = i
                    aNearestDist = d
                End If
            Next
            r(aNearest) = c
        Next
        Return r
    End Function

    ''' <summary>One quad per cell of the grid of the lines x = inXs and y = inYs in the XY plane.</summary>
    Friend Sub AddGrid(ByVal inMesh As cGMEntities, ByVal inXs() As Double, ByVal inYs() As Double, ByVal inThickness As Double)
        For i As Integer = 0 To inXs.Length - 2
            For j As Integer = 0 To inYs.Length - 2
                inMesh.Add(New cGMPolygon("A" & (inMesh.Count + 1), {New sPoint3D, New sPoint3D(inXs(i), inYs(j), 0), New sPoint3D(inXs(i + 1), inYs(j), 0), New sPoint3D(inXs(i + 1), inYs(j + 1), 0), New sPoint3D(inXs(i), inYs(j + 1), 0)}, inThickness))
            Next
        Next
    End Sub

End Module
