Public Class PipingDialogTests

    ' The parts the renderer was handed: (vertices per primitive, 3 for triangles and 2 for lines; points; colours).
    Private Shared Function RendererParts(ByVal f As fPipingMain) As Object()
        Dim sys = CType(GetType(fPipingMain).GetField("sys", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(f), ZENLELIX.ZENLELIXCommon.DX11.System.System)
        Dim parts = CType(GetType(ZENLELIX.ZENLELIXCommon.DX11.Graphics.Graphics).GetField("Parts", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(sys.Graphics), IEnumerable)
        Return parts.Cast(Of Object).ToArray()
    End Function

    Private Shared Function RendererPointCount(ByVal f As fPipingMain) As Integer
        Return RendererParts(f).Sum(Function(p) CType(p.GetType().GetField("Item2").GetValue(p), Array).Length)
    End Function

    <Fact>
    Public Sub CategoryFillsTheTypeList()
        Using f = ShowDialogForm()
            f.cboCompCat.SelectedIndex = 2
            Assert.Equal(xApp.GetEnumDescriptionArray(GetType(eComponentPlatesRectangular)), f.cboCompType.Items.Cast(Of String).ToArray())
            f.cboCompCat.SelectedIndex = 4
            Assert.Equal(xApp.GetEnumDescriptionArray(GetType(eComponentTransitions)), f.cboCompType.Items.Cast(Of String).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub DefineAndAddAddsAPipeToListModelAndPreviewAndCancelAddsNothing()
        Using f = ShowDialogForm()
            f.cboCompCat.SelectedIndex = 0
            f.cboCompType.SelectedIndex = 0
            Answer(Of fObjectEditor)(DialogResult.Cancel)
            f.btnDefineAdd.PerformClick()
            Assert.Empty(f.lstMain.Items)

            DefineAndAdd(f, 0, 0)
            Assert.Equal("PipeStraight1", f.lstMain.Items(0).ToString())
            Assert.Same(f.lstMain.Items(0), ModelOf(f).Components(0))
            Dim corners = RendererParts(f).Select(Function(p) CInt(p.GetType().GetField("Item1").GetValue(p)))
            Assert.Contains(3, corners)
            Assert.Contains(2, corners)
        End Using
    End Sub

    <Fact>
    Public Sub CopyModifyDeleteAndUndoKeepListAndModelInStep()
        Using f = ShowDialogForm()
            DefineAndAdd(f, 0, 0)
            Dim shown = RendererPointCount(f)
            Answer(Of fObjectEditor)(DialogResult.OK, Sub(e) e.Component.Name = "Copy")
            f.btnAddCopy.PerformClick()
            Assert.True(RendererPointCount(f) > shown)
            f.lstMain.SelectedIndex = 0
            Answer(Of fObjectEditor)(DialogResult.OK, Sub(e) e.Component.Name = "Changed")
            f.btnModify.PerformClick()
            Dim names = Function() ModelOf(f).Components.Select(Function(c) c.Name).ToArray()
            Dim listed = Function() f.lstMain.Items.Cast(Of Object).Select(Function(c) c.ToString()).ToArray()
            Assert.Equal({"Changed", "Copy"}, names())
            Assert.Equal(names(), listed())

            f.lstMain.SelectedIndex = 0
            f.btnDelete.PerformClick()
            Assert.Equal({"Copy"}, names())
            Assert.Equal(names(), listed())
            f.btnUndo.PerformClick()
            Assert.Equal({"Changed", "Copy"}, names())
            Assert.Equal(names(), listed())
            Assert.Equal(0, f.lstMain.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub OkExportsThePipesAreasAndAnEmptyListExportsNothing()
        Using f = ShowDialogForm()
            Assert.Equal("", CaptureExport(Sub() f.btnOK.PerformClick()))
        End Using
        Using f = ShowDialogForm()
            DefineAndAdd(f, 0, 0)
            Dim areas = ModelOf(f).Components(0).GetGeometricMesh().GetEntities(ZENLELIX.NAUtil.Gr3D.eGeomEntityTypes.Polygon_3D).Count
            Dim text = CaptureExport(Sub() f.btnOK.PerformClick())
            Assert.Contains("Asec1: shell type 1, material A992Fy50, angle 0, thickness 0.5", text)
            Assert.Contains(areas & ": property Asec1", text)
            Assert.DoesNotContain((areas + 1) & ": property", text)
            Assert.Equal(DialogResult.OK, f.DialogResult)
        End Using
    End Sub

End Class
