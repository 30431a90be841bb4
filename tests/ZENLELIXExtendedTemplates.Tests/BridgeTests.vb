Imports ZENLELIX.NAUtil.Gr3D

''' <summary>
''' The tests build the two-tower cable-stayed template in memory and check its geometry, then show
''' it in fModelView and read the renderer's private state by reflection.
''' </summary>
Public Class BridgeTests

    Private Shared Function Bridge(ByVal pattern As StayCablePatternTypes, ByVal planes As StayCablePlanes) As cCableStayedBridgeTwoTowrs
        Dim b As New cCableStayedBridgeTwoTowrs
        ' The same plane setting goes to both of the last two arguments, so the tests never mix
        ' plane settings.
        b.InitializeDefaultTemplate(BridgeTemplateTypes.CableStayedTwoTowers, pattern, planes, planes)
        Return b
    End Function

    <Fact>
    Public Sub FanTemplateHasTwoTowersAndEightStaysPerSideAndPlaneAnchoredAtTheTop()
        Dim b = Bridge(StayCablePatternTypes.Fan, StayCablePlanes.Double)
        Dim pylons = b.Parts.OfType(Of cBridgePylon)().ToList()
        ' The towers stand at X 250 and 850, and the double-plane layout gives each tower two
        ' pylons, one at each Y of ±20.
        Assert.Equal({250.0, 250, 850, 850}, pylons.Select(Function(p) p.X0).OrderBy(Function(x) x).ToArray())
        Assert.Equal({-20.0, 20}, pylons.Select(Function(p) p.Y0).Distinct().OrderBy(Function(y) y).ToArray())
        Dim stays = b.Parts.OfType(Of cBridgeStayCable)().ToList()
        For Each tower In {250.0, 850.0}
            For Each y In {-20.0, 20.0}
                Dim here = stays.Where(Function(s) s.PylonAnchor.X = tower AndAlso s.PylonAnchor.Y = y).ToList()
                ' With 2 towers, 2 planes and 8 stays each way, the fan has 64 stays in all.
                Assert.Equal(8, here.Where(Function(s) s.DeckAnchor.X < tower).Count())
                Assert.Equal(8, here.Where(Function(s) s.DeckAnchor.X > tower).Count())
            Next
        Next
        ' A fan anchors every stay at the pylon top, Z 150, and the outermost deck anchors fall on
        ' the deck ends at 0 and 1100.
        Assert.All(stays, Sub(s) Assert.Equal(150, s.PylonAnchor.Z))
        Assert.Equal(0, stays.Min(Function(s) s.DeckAnchor.X))
        Assert.Equal(1100, stays.Max(Function(s) s.DeckAnchor.X))
    End Sub

    <Fact>
    Public Sub HarpTemplateSpacesAnchorsUpTheTopHalfOfOnePylonPerTowerAndKeepsEachSidesStaysParallel()
        Dim b = Bridge(StayCablePatternTypes.Harp, StayCablePlanes.Single)
        ' A single plane leaves one pylon per tower.
        Assert.Equal(2, b.Parts.OfType(Of cBridgePylon)().Count())
        ' The first tower's outer side reaches the deck end (250), its inner side mid-span (300).
        For Each reach In {-250.0, 300.0}
            ' The sign of reach picks the side. Negative keeps the stays landing below X 250,
            ' toward the deck end at 0. Positive keeps those landing above it, toward mid-span at
            ' 550, which is 300 from the tower.
            Dim stays = b.Parts.OfType(Of cBridgeStayCable)().Where(Function(s) s.PylonAnchor.X = 250 AndAlso Math.Sign(s.DeckAnchor.X - 250) = Math.Sign(reach)).OrderBy(Function(s) s.PylonAnchor.Z).ToList()
            Assert.Equal(8, stays.Count)
            For i = 0 To 7
                ' The heights run from 75 + 75/8 = 84.375 up to 150 in steps of 9.375, so no
                ' anchor sits in the lower half of the pylon.
                Assert.Equal(75 + 75 * (i + 1) / 8, stays(i).PylonAnchor.Z, 9)
                ' Rise over run is one constant per side. Outside it is 150/250 = 0.6, so the
                ' 84.375 anchor lands 140.625 from the tower, at X 109.375. Inside it is 150/300 =
                ' 0.5.
                Assert.Equal(150 / Math.Abs(reach), stays(i).PylonAnchor.Z / Math.Abs(stays(i).DeckAnchor.X - 250), 9)
            Next
        Next
    End Sub

    <Fact>
    Public Sub BoundsCoverDeckAndPylons()
        Dim bnd = Bridge(StayCablePatternTypes.Fan, StayCablePlanes.Double).ComputeBounds()
        ' Y reaches 4 beyond the ±20 pylon lines, and Z runs from -4 to the pylon top at 150.
        Assert.Equal({0.0, -24, -4, 1100, 24, 150}, {bnd.MinX, bnd.MinY, bnd.MinZ, bnd.MaxX, bnd.MaxY, bnd.MaxZ})
    End Sub

    <Fact>
    Public Sub ModelViewHandsTheBridgeTrianglesAndLinesToTheRendererAndRefreshRenewsThem()
        Dim b = Bridge(StayCablePatternTypes.Fan, StayCablePlanes.Double)
        Using v As New fModelView With {.Bridge = b}
            v.Show()
            Application.DoEvents()
            ' The private sys field is read on each call, so after a reset this returns the
            ' renderer that is current then.
            Dim sys = Function() CType(GetType(fModelView).GetField("sys", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(v), ZENLELIX.ZENLELIXCommon.DX11.System.System)
            ' Each entry of Graphics.Parts is a tuple, and the pair kept is its integer Item1 and
            ' the length of its array Item2.
            Dim sizes = Function() CType(GetType(ZENLELIX.ZENLELIXCommon.DX11.Graphics.Graphics).GetField("Parts", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(sys().Graphics), IEnumerable).Cast(Of Object).Select(Function(p) (CInt(p.GetType().GetField("Item1").GetValue(p)), CType(p.GetType().GetField("Item2").GetValue(p), Array).Length)).ToList()
            Dim ds As New cDisplaySettingsPiping
            Assert.Contains((2, 2 * b.GetLines(ds).Count), sizes())
            Assert.Contains((3, 3 * b.GetTriangles(ds).Count), sizes())
            ' In the solid view triangles and lines carry the display colour (blue) as the view decodes it.
            Assert.All(b.GetTriangles(ds).Items.Skip(1).Concat(b.GetLines(ds).Items.Skip(1)), Sub(e) Assert.Equal(Color.Blue.ToArgb(), v.ConvertIntegerToColor(e.Color).ToArgb()))

            ' Reset shuts the old renderer down; a refresh after a change shows the changed bridge.
            Dim old = sys()
            v.ToolReset.PerformClick()
            Assert.False(old.Enabled)
            b.InitializeDefaultTemplate(BridgeTemplateTypes.CableStayedTwoTowers, StayCablePatternTypes.Harp, StayCablePlanes.Single, StayCablePlanes.Single)
            v.RefreshView(True)
            ' The expected size is taken from the bridge as rebuilt in place, so this checks the
            ' renderer's state after the refresh.
            Assert.Contains((2, 2 * b.GetLines(ds).Count), sizes())
        End Using
    End Sub

End Class
