Imports ZENLELIX.NAUtil.Gr3D

Public Class PlateAndConnectionTests

    ' Meshes the component and returns its quads, checking each has 4 distinct corners and its own name.
    Private Shared Function Quads(ByVal c As cTemplateComponent) As List(Of cGMPolygon)
        c.UpdateGeometricMesh()
        Dim r As List(Of cGMPolygon) = c.GetGeometricMesh().GetEntities(eGeomEntityTypes.Polygon_3D).Items.OfType(Of cGMPolygon).ToList
        Assert.NotEmpty(r)
        For Each q As cGMPolygon In r
            Assert.Equal(4, q.Points.Skip(1).Select(Function(p) Key(New sPoint3D(Math.Round(p.X, 6), Math.Round(p.Y, 6), Math.Round(p.Z, 6)))).Distinct.Count)
            Assert.True(q.Thickness > 0)
        Next
        Assert.Equal(r.Count, r.Select(Function(q) q.IDName).Distinct.Count)
        Return r
    End Function

    Private Shared Function Key(ByVal p As sPoint3D) As String
        Return String.Format("{0:R} {1:R} {2:R}", p.X, p.Y, p.Z)
    End Function

    ' The cross product of the diagonals: the way the quad faces by its corner order (the analysis
    ' program's local axis 3), twice its area long.
    Private Shared Function Normal(ByVal q As cGMPolygon) As sPoint3D
        Return q.Points(3).Minus(q.Points(1)).Cross(q.Points(4).Minus(q.Points(2)))
    End Function

    Private Shared Function Area(ByVal q As cGMPolygon) As Double
        Return Normal(q).Length / 2
    End Function

    ' The distinct points of the quads chosen that lie on the circle of radius inR about the X axis (inAxisX) or the Z axis.
    Private Shared Function RingKeys(ByVal inQuads As IEnumerable(Of cGMPolygon), ByVal inR As Double, ByVal inAxisX As Boolean) As List(Of String)
        Return inQuads.SelectMany(Function(q) q.Points.Skip(1)).Where(Function(p) Math.Abs(If(inAxisX, Math.Sqrt(p.Y ^ 2 + p.Z ^ 2), Math.Sqrt(p.X ^ 2 + p.Y ^ 2)) - inR) < 0.01 AndAlso If(inAxisX, p.X = 36, p.Z = 0)).Select(AddressOf Key).Distinct.OrderBy(Function(s) s).ToList
    End Function

    <Fact>
    Public Sub PlatesCoverTheirOutlineAndLeaveTheHoleOpen()
        ' A circle is meshed as the polygon of NumMeshRadial (24) corners inscribed in it; rectangles exactly.
        Dim circle = Function(d As Double) 12 * (d / 2) ^ 2 * Math.Sin(2 * Math.PI / 24)
        Dim plates() As cTemplateComponent = {New cPlateRectangle, New cPlateRectangleHoleCircle, New cPlateRectangleHoleRectangle,
                                              New cPlateCircle, New cPlateCircleHoleCircle, New cPlateCircleHoleRectangle}
        Dim areas() As Double = {48 * 36, 48 * 36 - circle(12), 48 * 36 - 16 * 12, circle(36), circle(36) - circle(12), circle(36) - 12 * 8}
        For i As Integer = 0 To plates.Length - 1
            Dim q As List(Of cGMPolygon) = Quads(plates(i))
            Assert.Equal(areas(i), q.Sum(Function(p) Area(p)), 6)
            Assert.All(q, Sub(p) Assert.True(p.Points.Skip(1).All(Function(pt) pt.Z = 0)))
            Assert.Empty(plates(i).EndMeshes)
        Next
    End Sub

    <Fact>
    Public Sub ConnectionPlateAndPipeShareThePipesBottomRing()
        For Each c As cTemplateComponent In {New cConnectionPipeRectPlate, New cConnectionPipeCirclePlate}
            Dim q As List(Of cGMPolygon) = Quads(c)
            Dim pipe As List(Of String) = RingKeys(q.Where(Function(p) p.Thickness = 0.5), 6, False)
            Assert.Equal(24, pipe.Count)
            Assert.Equal(pipe, RingKeys(q.Where(Function(p) p.Thickness = 1), 6, False))
            Assert.Equal(36, c.EndMeshes.Single.Center.Z, 6)
        Next
    End Sub

    <Fact>
    Public Sub PlateAreasFaceUpAndPipeWallsOutward()
        For Each c As cTemplateComponent In {New cPlateRectangle, New cPlateRectangleHoleCircle, New cPlateRectangleHoleRectangle,
                                             New cPlateCircle, New cPlateCircleHoleCircle, New cPlateCircleHoleRectangle,
                                             New cConnectionPipeRectPlate, New cConnectionPipeCirclePlate}
            For Each q As cGMPolygon In Quads(c)
                Dim n As sPoint3D = Normal(q), m As sPoint3D = q.Points(1).Plus(q.Points(3)).Times(0.5)
                If q.Points.Skip(1).All(Function(p) p.Z = 0) Then Assert.True(n.Z > 0) Else Assert.True(n.X * m.X + n.Y * m.Y > 0)
            Next
        Next
        ' Pipe to pipe: both walls face away from the X axis; the joining plate faces back along the first pipe.
        For Each q As cGMPolygon In Quads(New cConnectionPipePipe2)
            Dim n As sPoint3D = Normal(q), m As sPoint3D = q.Points(1).Plus(q.Points(3)).Times(0.5)
            If q.Points.Skip(1).All(Function(p) p.X = 36) Then Assert.True(n.X < 0) Else Assert.True(n.Y * m.Y + n.Z * m.Z > 0)
        Next
    End Sub

    <Fact>
    Public Sub AnnularPlateOfPipePipe2JoinsBothRings()
        Dim c As New cConnectionPipePipe2
        Dim q As List(Of cGMPolygon) = Quads(c)
        Dim plate As List(Of cGMPolygon) = q.Where(Function(p) p.Points.Skip(1).All(Function(pt) pt.X = 36)).ToList
        Dim pipes As List(Of cGMPolygon) = q.Except(plate).ToList
        Assert.NotEmpty(plate)
        For Each r As Double In {6, 4}
            Assert.Equal(24, RingKeys(pipes, r, True).Count)
            Assert.Equal(RingKeys(pipes, r, True), RingKeys(plate, r, True))
        Next
        Assert.Equal({0.0, 72.0}, c.EndMeshes.Select(Function(e) Math.Round(e.Center.X, 6)).OrderBy(Function(x) x).ToArray)
    End Sub

End Class
