Imports ZENLELIX.NAUtil.Gr3D

Public Class PipeComponentTests

    Private Const Tol As Double = 0.000001

    Private Shared Function Quads(ByVal c As cTemplateComponent) As List(Of cGMPolygon)
        c.UpdateGeometricMesh()
        ' Item 0 of the list is skipped, and the cast assumes every remaining item is a polygon.
        Return c.GetGeometricMesh().GetEntities(eGeomEntityTypes.Polygon_3D).Items.Skip(1).Cast(Of cGMPolygon).ToList
    End Function

    Private Shared Function Corners(ByVal c As cTemplateComponent) As List(Of sPoint3D)
        ' Gathers the corners of all quads, skipping slot 0 of each. Points shared by neighbouring
        ' quads appear more than once.
        Return Quads(c).SelectMany(Function(q) q.Points.Skip(1)).ToList
    End Function

    Private Shared Sub AssertAt(ByVal x As Double, ByVal y As Double, ByVal p As sPoint3D)
        Assert.True(p.DistanceFromPoint(New sPoint3D(x, y, 0)) < Tol, $"expected ({x}, {y}, 0), got ({p.X}, {p.Y}, {p.Z})")
    End Sub

    <Fact>
    Public Sub EveryQuadHasFourDistinctCornersAUniqueNameAndTheThickness()
        ' All eight components are built at their default sizes.
        For Each c As cTemplateComponent In {New cPipeStraight, New cPipeBentArc, New cPipeSingleUBend, New cPipeUnequalSBend,
                                             New cPipeBentSharply, New cTubeStraight, New cTubeBentSharply, New cTransitionPipePipe}
            Dim qs As List(Of cGMPolygon) = Quads(c)
            Assert.NotEmpty(qs)
            For Each q As cGMPolygon In qs
                ' Five slots: slot 0 is unused and slots 1 to 4 hold the corners.
                Assert.Equal(5, q.Points.Length)
                Assert.True(q.Thickness > 0)
                For i As Integer = 1 To 4
                    For j As Integer = i + 1 To 4
                        ' Every pair among corners 1 to 4 must be more than 0.001 apart, so no
                        ' quad collapses into a triangle.
                        Assert.True(q.Points(i).DistanceFromPoint(q.Points(j)) > 0.001, c.Name & " " & q.IDName)
                    Next
                Next
            Next
            ' IDName must not repeat within one component's mesh.
            Assert.Equal(qs.Count, qs.Select(Function(q) q.IDName).Distinct.Count)
        Next
    End Sub

    <Fact>
    Public Sub RingsLieOnThePath()
        ' Straight pipe: radius 6 about the X axis.
        Assert.All(Corners(New cPipeStraight), Sub(p) Assert.Equal(6, Math.Sqrt(p.Y ^ 2 + p.Z ^ 2), 6))
        ' Arc bend: radius 6 about the arc of radius 36 centred at (0, 36).
        Assert.All(Corners(New cPipeBentArc With {.BendAngle = 60}),
                   Sub(p) Assert.Equal(6, Math.Sqrt((Math.Sqrt(p.X ^ 2 + (p.Y - 36) ^ 2) - 36) ^ 2 + p.Z ^ 2), 6))
        ' Transition: the radius runs from 6 at x = 0 to 4 at x = 24, and the end rings have the two diameters.
        Dim t As New cTransitionPipePipe
        ' The taper is linear: at x = 12 the expected radius is 6 - 2·12/24 = 5.
        Assert.All(Corners(t), Sub(p) Assert.Equal(6 - 2 * p.X / 24, Math.Sqrt(p.Y ^ 2 + p.Z ^ 2), 6))
        ' The start ring has radius 6 and the far ring, EndMeshes(1), has radius 4.
        Assert.All(t.EndMeshes(0).Points, Sub(p) Assert.Equal(6, Math.Sqrt(p.Y ^ 2 + p.Z ^ 2), 6))
        Assert.All(t.EndMeshes(1).Points, Sub(p) Assert.Equal(4, Math.Sqrt(p.Y ^ 2 + p.Z ^ 2), 6))
    End Sub

    <Fact>
    Public Sub EndPlaneCentresAreWhereThePathsEnd()
        Dim s As Double = Math.Sin(Math.PI / 4), c As Double = Math.Cos(Math.PI / 4)
        ' For the sharp bend at 45°, a 36 leg runs along X and a 36 leg runs at 45°, ending at (36
        ' + 36·cos45, 36·sin45). The tube's default end at (36,36) fits a right-angle turn.
        Dim cases As New Dictionary(Of cTemplateComponent, Double()) From {
            {New cPipeStraight, {60, 0}}, {New cTubeStraight, {60, 0}}, {New cTransitionPipePipe, {24, 0}},
            {New cPipeBentArc, {36, 36}}, {New cPipeSingleUBend, {0, 48}},
            {New cPipeUnequalSBend, {24 + 48 * s + 48, 48 * (1 - c)}},
            {New cPipeBentSharply With {.BendAngle = 45}, {36 + 36 * c, 36 * s}}, {New cTubeBentSharply, {36, 36}}}
        For Each kv In cases
            kv.Key.UpdateGeometricMesh()
            kv.Key.UpdateGeometricMesh() ' the planes are rebuilt, not added again
            Assert.Equal(2, kv.Key.EndMeshes.Count)
            ' Every path starts at the origin.
            AssertAt(0, 0, kv.Key.EndMeshes(0).Center)
            AssertAt(kv.Value(0), kv.Value(1), kv.Key.EndMeshes(1).Center)
        Next
    End Sub

    <Fact>
    Public Sub SharpBendsPutAMitreRingOnTheBisectingPlane()
        ' Leg 1 along X to (36, 0, 0), leg 2 turned 60 degrees: the mitre plane's normal is d1 + d2.
        Dim d2 As New sPoint3D(Math.Cos(Math.PI / 3), Math.Sin(Math.PI / 3), 0)
        ' Keeps corners on the plane through (36,0,0) whose normal is d1 + d2 = (1 + cos60, sin60,
        ' 0). Distinct drops the repeats that come from neighbouring quads.
        Dim onPlane = Function(c As cTemplateComponent) Corners(c).Where(Function(p) Math.Abs((p.X - 36) * (1 + d2.X) + p.Y * d2.Y) < Tol).Distinct.ToList
        ' Each mitre point of the pipe is 6 from both leg axes.
        Dim pipe = onPlane(New cPipeBentSharply With {.BendAngle = 60})
        ' One point for each of the ring's 24 divisions.
        Assert.Equal(24, pipe.Count)
        For Each p In pipe
            ' Each point is 6 from leg 1's axis, which is the X axis.
            Assert.Equal(6, Math.Sqrt(p.Y ^ 2 + p.Z ^ 2), 6)
            Dim along As Double = (p.X - 36) * d2.X + p.Y * d2.Y
            ' The squared distance from leg 2's axis is the squared distance from the corner
            ' (36,0,0) minus the squared part along d2, and it must be 6² = 36.
            Assert.Equal(36, (p.X - 36) ^ 2 + p.Y ^ 2 + p.Z ^ 2 - along ^ 2, 6)
        Next
        ' The tube's mitre holds its four corners, on the 8 x 6 outline of leg 1.
        Dim tube = onPlane(New cTubeBentSharply With {.BendAngle = 60})
        Assert.Equal(4, tube.Count)
        ' Max(|y|/4, |z|/3) = 1 holds exactly for points on the rectangle with half-widths 4 and
        ' 3.
        Assert.All(tube, Sub(p) Assert.Equal(1, Math.Max(Math.Abs(p.Y) / 4, Math.Abs(p.Z) / 3), 6))
    End Sub

End Class
