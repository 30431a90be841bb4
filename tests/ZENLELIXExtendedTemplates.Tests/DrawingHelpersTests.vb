Imports Microsoft.DirectX.Direct3D
Imports ZENLELIX.ExtendedTemplates.DX
Imports ZENLELIX.NAUtil.Gr3D

Public Class DrawingHelpersTests

    Private Shared Function Tri(ByVal parent As String, ByVal x As Double) As cGMTriangle
        Return New cGMTriangle(New sPoint3D(x, 0, 0), New sPoint3D(x + 1000, 0, 0), New sPoint3D(x, 1000, 0)) With {.ParentType = parent}
    End Function

    ' The mesh that the helper handed to the model, read back from the collection.
    Private Shared Function OnlyMesh(ByVal m As cGraphicsModel) As Mesh
        Dim f = GetType(cGraphicsMeshCollection).GetField("m_MeshIndex", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Return CType(f.GetValue(m.Meshes), SortedDictionary(Of Integer, Mesh)).Values.Single()
    End Function

    <Fact>
    Public Sub TrianglesAreFilteredByParentScaledAndNumberedFromOne()
        Dim tris As New cGMEntities
        tris.Add(Tri("|P1", 0))      ' id found after the first character: kept
        tris.Add(Tri("P1|", 5000))   ' id at the first character: dropped
        tris.Add(Tri("", 9000))      ' no parent: kept
        xApp.CordFactor = 1000
        Try
            For Each add As Action(Of cGraphicsModel) In {
                    Sub(m) mTemplatesMain.AddTrianglesToDXModelMesh(m, tris, "P1", 77, False, True),
                    Sub(m) xGraphicsSupport.AddTrianglesToDXModelMesh(m, tris, "P1", 77, False, True)}
                Dim model As New cGraphicsModel("m", Nothing)
                add(model)
                Dim mesh = OnlyMesh(model)
                Assert.Equal(2, mesh.NumberFaces)
                Dim v = CType(mesh.LockVertexBuffer(GetType(CustomVertex.PositionNormalColored), LockFlags.None, mesh.NumberVertices), CustomVertex.PositionNormalColored())
                Assert.Equal({0.0F, 1.0F, 0.0F, 9.0F, 10.0F, 9.0F}, v.Select(Function(p) p.X).ToArray())
                Assert.All(v, Sub(p) Assert.Equal(Color.FromArgb(255, Color.FromArgb(77)).ToArgb, p.Color))
                Dim ib = CType(mesh.LockIndexBuffer(GetType(Short), LockFlags.None, 6), Short())
                Assert.Equal(New Short() {0, 1, 2, 3, 4, 5}, ib)
            Next
        Finally
            xApp.CordFactor = 1
        End Try
    End Sub

    <Fact>
    Public Sub LinesTakeTheGivenColourOrTheirPointColours()
        Dim lines As New cGMEntities
        Dim l As New cGMLine(0, 0, 0, 2000, 0, 0, "")
        l.Pt1.Color = 5 : l.Pt2.Color = 6
        lines.Add(l)
        xApp.CordFactor = 1000
        Try
            Dim model As New cGraphicsModel("m", Nothing)
            xGraphicsSupport.AddLinesToDXModel(model, lines, 9, False, True)
            Dim v = model.Lines.Vertices.Values.ToArray()
            Assert.Equal({0.0F, 2.0F}, v.Select(Function(p) p.X).ToArray())
            Assert.Equal({9, 9}, v.Select(Function(p) p.Color).ToArray())

            model = New cGraphicsModel("m", Nothing)
            xGraphicsSupport.AddLinesToDXModel(model, lines, 9, True, True)
            Assert.Equal({5, 6}, model.Lines.Vertices.Values.Select(Function(p) p.Color).ToArray())
        Finally
            xApp.CordFactor = 1
        End Try
    End Sub

    <Fact>
    Public Sub PipingSettingsDefaultsAndOnlyDecksAreRed()
        Dim ds As New cDisplaySettingsPiping
        Assert.Equal(300, ds.Sizes.AxisLength)
        Assert.Equal(Color.White, ds.BackColor)
        Assert.NotNull(ds.ViewSetting)
        Assert.Equal(Color.Red.ToArgb, ds.GetColorForObjectTag(Nothing, BridgeObjectDisplayTags.Deck))
        Assert.Equal(Color.Gray.ToArgb, ds.GetColorForObjectTag(Nothing, BridgeObjectDisplayTags.Pylon))
    End Sub

End Class
