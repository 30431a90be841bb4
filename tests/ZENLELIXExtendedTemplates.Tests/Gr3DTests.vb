Imports ZENLELIX.NAUtil.Gr3D

Public Class Gr3DTests

    Private Shared Function P(x As Double, y As Double, z As Double) As sPoint3D
        Return New sPoint3D(x, y, z)
    End Function

    Private Shared Sub Near(e As sPoint3D, a As sPoint3D)
        Assert.True(e.DistanceFromPoint(a) < 0.000001, $"expected ({e.X}, {e.Y}, {e.Z}), got ({a.X}, {a.Y}, {a.Z})")
    End Sub

    ' True when the winding's face normal agrees with the stored normal N1.
    Private Shared Function Faces(t As cGMTriangle) As Boolean
        ' Crossing the two edges out of Pt1 gives the right-hand face normal, and a positive dot
        ' product means it points the same way as N1.
        Return t.Pt2.Minus(t.Pt1).Cross(t.Pt3.Minus(t.Pt1)).Dot(t.N1) > 0
    End Function

    <Fact>
    Public Sub CollectionMirrorsScalesRotatesAndMovesPointsAndNormals()
        Dim tri As New cGMTriangle(P(0, 0, 1), P(1, 0, 1), P(0, 1, 1))
        Dim poly As New cGMPolygon("A1", {New sPoint3D, P(0, 0, 0), P(2, 0, 0), P(2, 1, 0), P(0, 1, 0)}, 0.5)
        Dim m As New cGMEntities
        m.Add(tri) : m.Add(poly)

        ' The expected values show z negated and the corner order reversed. The triangle's Pt2 and
        ' Pt3 swap, and the polygon now runs (0,1), (2,1), (2,0), (0,0). This keeps the winding in
        ' agreement with the negated normal.
        m.MirrorAboutAxis(eMirrorPlaneTypes.MA_XY, True)
        Near(P(0, 0, -1), tri.Pt1) : Near(P(0, 1, -1), tri.Pt2) : Near(P(0, 0, -1), tri.N1)
        Assert.True(Faces(tri))
        Near(P(0, 1, 0), poly.Points(1)) : Near(P(0, 0, 0), poly.Points(4))

        ' Scaling by (2,3,4) takes Pt2 from (0,1,-1) to (0,3,-4), but the normal keeps its unit
        ' direction (0,0,-1).
        m.Scale(2, 3, 4)
        Near(P(0, 3, -4), tri.Pt2) : Near(P(0, 0, -1), tri.N2)
        ' A 90° turn about Z maps (x,y) to (-y,x). Pt2 (0,3,-4) becomes (-3,0,-4), and polygon
        ' corner 3, which is (4,0,0) after scaling, becomes (0,4,0).
        m.Rotate(eAxisDirections.Zaxis, 90)
        Near(P(-3, 0, -4), tri.Pt2) : Near(P(0, 4, 0), poly.Points(3))
        ' A 90° turn about X maps (x,y,z) to (x,-z,y). The normal (0,0,-1) becomes (0,1,0), and
        ' Pt2 becomes (-3,4,0).
        m.Rotate(eAxisDirections.GD_X1Dir, 90)
        Near(P(0, 1, 0), tri.N1)
        ' The move shifts points only: Pt2 goes from (-3,4,0) to (-2,6,3), while the normals stay
        ' at (0,1,0).
        m.Move(1, 2, 3)
        Near(P(-2, 6, 3), tri.Pt2) : Near(P(0, 1, 0), tri.N3)
    End Sub

    <Fact>
    Public Sub PolygonSplitsIntoTrianglesWithPlateNormalAndClosedEdges()
        ' A quad with one point inserted on its first edge: the fan gives one degenerate triangle.
        Dim poly As New cGMPolygon("A1", {New sPoint3D, P(0, 0, 0), P(1, 0, 0), P(2, 0, 0), P(2, 2, 0), P(0, 2, 0)}, 0.5) With {.Color = 7}
        ' The fan from corner 1 gives triangles (1,2,3), (1,3,4) and (1,4,5) at indices 1 to 3,
        ' with slot 0 left Nothing. The first triangle is collinear.
        Dim tris() As cGMTriangle = poly.GetTriangles(True)
        Assert.Equal(4, tris.Length)
        Assert.Null(tris(0))
        Assert.False(tris(1).CheckNormalValid)
        Assert.True(tris(2).CheckNormalValid And tris(3).CheckNormalValid)
        ' Even the degenerate triangle carries the plate normal (0,0,1), not a normal computed
        ' from its own corners.
        Near(P(0, 0, 1), tris(2).N3) : Near(P(0, 0, 1), tris(1).N1)
        Assert.Equal(7, tris(3).Color)

        Dim edges As cGMEntities = poly.GetEdgeLines()
        ' There is one edge per side, and edges(5) is the one closing corner 5 back to corner 1.
        Assert.Equal(5, edges.Count)
        Dim last As cGMLine = edges(5)
        Near(P(0, 2, 0), last.Pt1) : Near(P(0, 0, 0), last.Pt2)
        Assert.Equal(7, last.Color)
    End Sub

    <Fact>
    Public Sub BoundsStartEmptyGrowAndResizeAboutTheirCentre()
        Dim b As New sBounds3D
        ' A new bounds reports a huge diagonal, so the first UpdateBounds takes the line's
        ' extremes as they are.
        Assert.True(b.DiagonalLength > 1.7014117331926443E+38)
        Dim m As New cGMEntities
        m.Add(New cGMLine(1, 2, 3, 5, 4, 6, ""))
        m.UpdateBounds(b)
        Assert.Equal({1.0, 2, 3, 5, 4, 6}, {b.MinX, b.MinY, b.MinZ, b.MaxX, b.MaxY, b.MaxZ})
        ' The widths are 4, 2 and 3, so the diagonal is √(16+4+9) = √29.
        Assert.Equal(Math.Sqrt(29), b.DiagonalLength, 9)

        ' sBounds3D(0) starts as the origin, so an update can only grow it, and the minimums stay
        ' at 0.
        Dim o As New sBounds3D(0)
        m.UpdateBounds(o)
        Assert.Equal({0.0, 0, 0, 5, 4, 6}, {o.MinX, o.MinY, o.MinZ, o.MaxX, o.MaxY, o.MaxZ})

        ' AverageSize returns (4+2+3)/3 = 3. As the next assert shows, it also reshapes b into a
        ' cube of side 3 about its centre (3, 3, 4.5).
        Assert.Equal(3, b.AverageSize(), 9) ' widths 4, 2, 3
        Assert.Equal({1.5, 1.5, 3, 4.5, 4.5, 6}, {b.MinX, b.MinY, b.MinZ, b.MaxX, b.MaxY, b.MaxZ})
        ' A factor of 2 on X doubles the width from 3 to 6 about the centre, so x now runs 0..6.
        b.ExpandShrink(2, 1, 1)
        Assert.Equal(6, b.WidthX, 9)
        ' With False the amounts are added to the widths, half on each side, so x goes from 0..6
        ' to -0.5..6.5.
        b.ExpandShrink(1, 1, 1, False)
        Assert.Equal({-0.5, 1, 2.5, 6.5, 5, 6.5}, {b.MinX, b.MinY, b.MinZ, b.MaxX, b.MaxY, b.MaxZ})
        ' Scale multiplies coordinates about the origin, not the centre: x becomes -0.5·0.5 =
        ' -0.25 and y becomes 5·2 = 10.
        b.Scale(0.5, 2, 1)
        Assert.Equal({-0.25, 2, 2.5, 3.25, 10, 6.5}, {b.MinX, b.MinY, b.MinZ, b.MaxX, b.MaxY, b.MaxZ})
    End Sub

End Class
