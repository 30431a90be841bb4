''' <summary>
''' Drives the piping dialog through its buttons and checks that the component list, the template
''' model, the 3D preview and the captured export all agree. The form's private renderer field and
''' the renderer's private part list are read by reflection to see what was handed to the graphics
''' layer. Answer is called before the click that opens a modal editor, so the editor's result and
''' edits are set up in advance. DefineAndAdd puts a component of a given category and type into the
''' form. The export's console text is captured, then parsed back into points, area lines and
''' joints.
''' </summary>
Public Class PipingDialogTests

    Private Shared Function Renderer(ByVal f As fPipingMain) As ZENLELIX.ZENLELIXCommon.DX11.System.System
        ' Reads the form's private sys field. ToolReset replaces this object, so the callers fetch
        ' it afresh every time.
        Return CType(GetType(fPipingMain).GetField("sys", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(f), ZENLELIX.ZENLELIXCommon.DX11.System.System)
    End Function

    ' The parts the renderer was handed: (vertices per primitive, 3 for triangles and 2 for lines; points; colours).
    Private Shared Function RendererParts(ByVal f As fPipingMain) As Object()
        ' Parts is a private field on the renderer's Graphics. Each element is read below through
        ' its Item1, Item2 and Item3 fields by name.
        Dim parts = CType(GetType(ZENLELIX.ZENLELIXCommon.DX11.Graphics.Graphics).GetField("Parts", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Renderer(f).Graphics), IEnumerable)
        Return parts.Cast(Of Object).ToArray()
    End Function

    Private Shared Function RendererPointCount(ByVal f As fPipingMain) As Integer
        ' Adds up the lengths of each part's Item2 point array.
        Return RendererParts(f).Sum(Function(p) CType(p.GetType().GetField("Item2").GetValue(p), Array).Length)
    End Function

    <Fact>
    Public Sub CategoryFillsTheTypeList()
        Using f = ShowDialogForm()
            ' Category index 2 lists the rectangular plate types and index 4 the transitions, in
            ' the order of the enum descriptions.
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
            ' A cancelled editor must leave the list empty.
            Answer(Of fObjectEditor)(DialogResult.Cancel)
            f.btnDefineAdd.PerformClick()
            Assert.Empty(f.lstMain.Items)

            DefineAndAdd(f, 0, 0)
            ' The default name is the type name followed by a counter starting at 1.
            Assert.Equal("PipeStraight1", f.lstMain.Items(0).ToString())
            ' The list holds the very component object that sits in the model.
            Assert.Same(f.lstMain.Items(0), ModelOf(f).Components(0))
            ' Item1 is the number of vertices per primitive, so seeing both 3 and 2 shows that
            ' triangles and lines were sent.
            Dim corners = RendererParts(f).Select(Function(p) CInt(p.GetType().GetField("Item1").GetValue(p)))
            Assert.Contains(3, corners)
            Assert.Contains(2, corners)
            ' The model lines are drawn in the line colour (black); the triangles carry the fill colour.
            Dim lineColours = RendererParts(f).Where(Function(p) CInt(p.GetType().GetField("Item1").GetValue(p)) = 2).SelectMany(Function(p) CType(p.GetType().GetField("Item3").GetValue(p), Integer()))
            Assert.All(lineColours, Sub(c) Assert.Equal(Color.Black.ToArgb(), c))
            ' Slot 0 of the triangle collection is skipped. Each triangle's integer colour
            ' converts back to SlateGray.
            Assert.All(ModelOf(f).GetModelTriangles(New cDisplaySettingsPiping).Items.Skip(1), Sub(t) Assert.Equal(Color.SlateGray.ToArgb(), f.ConvertIntegerToColor(t.Color).ToArgb()))
        End Using
    End Sub

    <Fact>
    Public Sub CopyModifyDeleteAndUndoKeepListAndModelInStep()
        Using f = ShowDialogForm()
            DefineAndAdd(f, 0, 0)
            ' Point count before the copy, so the test can see the copy reach the preview.
            Dim shown = RendererPointCount(f)
            Answer(Of fObjectEditor)(DialogResult.OK, Sub(e)
                                                          e.Component.Name = "Copy"
                                                          ' The copy is shifted 60 along X, one pipe length,
                                                          ' so it lies end to end with the original.
                                                          e.Component.Transformation.Dx = 60
                                                      End Sub)
            f.btnAddCopy.PerformClick()
            Assert.True(RendererPointCount(f) > shown)
            ' The original still has Dx 0, so the editor changed a separate copy.
            Assert.Equal(0.0, ModelOf(f).Components(0).Transformation.Dx)
            f.lstMain.SelectedIndex = 0
            Answer(Of fObjectEditor)(DialogResult.OK, Sub(e) e.Component.Name = "Changed")
            f.btnModify.PerformClick()
            ' These are lambdas so that each assert reads the current state.
            Dim names = Function() ModelOf(f).Components.Select(Function(c) c.Name).ToArray()
            Dim listed = Function() f.lstMain.Items.Cast(Of Object).Select(Function(c) c.ToString()).ToArray()
            ' Modify renames the selected item and keeps the order.
            Assert.Equal({"Changed", "Copy"}, names())
            Assert.Equal(names(), listed())

            f.lstMain.SelectedIndex = 0
            f.btnDelete.PerformClick()
            Assert.Equal({"Copy"}, names())
            Assert.Equal(names(), listed())
            ' Undo puts the deleted component back at its old place and selects it again.
            f.btnUndo.PerformClick()
            Assert.Equal({"Changed", "Copy"}, names())
            Assert.Equal(names(), listed())
            Assert.Equal(0, f.lstMain.SelectedIndex)

            ' A modify after a delete is not undone by Undo.
            f.btnDelete.PerformClick()
            Answer(Of fObjectEditor)(DialogResult.OK, Sub(e) e.Component.Name = "Modified")
            f.btnModify.PerformClick()
            f.btnUndo.PerformClick()
            Assert.Equal({"Modified"}, names())
        End Using
    End Sub

    ' A left-button drag across the preview, as the mouse gives it.
    Private Shared Sub Drag(ByVal f As fPipingMain)
        ' OnMouseDown, OnMouseMove and OnMouseUp are protected on Control, so they are invoked on
        ' the preview box by reflection.
        Dim raise = Sub(name As String, x As Integer, y As Integer) GetType(Control).GetMethod(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(f.picMain, {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
        ' Down at (100,100), then move and up at (130,110): a drag of 30 by 10 pixels.
        raise("OnMouseDown", 100, 100)
        raise("OnMouseMove", 130, 110)
        raise("OnMouseUp", 130, 110)
    End Sub

    <Fact>
    Public Sub PreviewToolbarZoomsRotatesPansAndRestoresTheFullView()
        Using f = ShowDialogForm()
            DefineAndAdd(f, 0, 0)
            Dim eye = Function() Renderer(f).Graphics.Camera.GetPosition()
            Dim focus = Function() Renderer(f).Graphics.Camera.GetFocus()
            ' The starting view, taken after the first component is added.
            Dim eye0 = eye(), focus0 = focus(), dist0 = (eye0 - focus0).Length()
            f.ToolZoomIn.PerformClick()
            ' Zoom in must bring the eye at least 5% closer to the original focus.
            Assert.True((eye() - focus0).Length() < dist0 * 0.95)
            f.ToolZoomOut.PerformClick()
            ' Zoom out must restore the distance to two decimals.
            Assert.Equal(dist0, (eye() - focus0).Length(), 2)

            ' Pan moves eye and focus together; Rotate turns the eye about a fixed focus.
            f.ToolPan.PerformClick()
            Dim view = eye() - focus()
            Drag(f)
            Assert.NotEqual(focus0, focus())
            ' Eye minus focus stays the same within 0.01, so the pair moved together.
            Assert.True((eye() - focus() - view).Length() < 0.01)
            f.ToolRotate.PerformClick()
            Dim eye1 = eye(), focus1 = focus()
            Drag(f)
            Assert.Equal(focus1, focus())
            Assert.True((eye() - eye1).Length() > 1)
            ' The eye stays at the same distance from the unmoved focus.
            Assert.Equal((eye1 - focus1).Length(), (eye() - focus1).Length(), 2)

            ' Reset builds a new renderer and shuts the old one down.
            Dim old = Renderer(f)
            f.ToolReset.PerformClick()
            ' After Reset the view exactly equals the one first set up.
            Assert.Equal(eye0, eye())
            Assert.Equal(focus0, focus())
            Assert.False(old.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub OkExportsTheLocatedAreasOnePropertyPerThicknessAndTheJointsAndAnEmptyListNothing()
        Using f = ShowDialogForm()
            ' With an empty model, OK prints nothing.
            Assert.Equal("", CaptureExport(Sub() f.btnOK.PerformClick()))
        End Using
        Using f = ShowDialogForm()
            ' A straight pipe (12 wide, 60 along +X) and a copy of it 1 thick on the same ends.
            DefineAndAdd(f, 0, 0)
            ' The copy keeps the same geometry but is 1 thick, so the export needs a second
            ' property.
            Answer(Of fObjectEditor)(DialogResult.OK, Sub(e) CType(e.Component, cPipeStraight).Thickness = 1)
            f.btnAddCopy.PerformClick()
            ' Locate: a cancelled lift, then a quarter turn about Z and a move of 100 along X.
            Answer(Of fLocateComponent)(DialogResult.Cancel, Sub(l) CType(l.pgMain.SelectedObject, cObjectTransformation).Dz = 50)
            f.btnLocate.PerformClick()
            Answer(Of fLocateComponent)(DialogResult.OK, Sub(l)
                                                                 ' Every exported point ends up about x = 100, so the
                                                                 ' location applies to both components, with the turn
                                                                 ' taken before the shift.
                                                                 CType(l.pgMain.SelectedObject, cObjectTransformation).Rz = 90
                                                                 CType(l.pgMain.SelectedObject, cObjectTransformation).Dx = 100
                                                             End Sub)
            f.btnLocate.PerformClick()
            ' The first component's areas are numbered 1 to this count with Asec1, and the copy's
            ' continue up to twice this count with Asec2.
            Dim areas = ModelOf(f).Components(0).GetGeometricMesh().GetEntities(ZENLELIX.NAUtil.Gr3D.eGeomEntityTypes.Polygon_3D).Count
            Dim text = CaptureExport(Sub() f.btnOK.PerformClick())
            Assert.Contains("Asec1: shell type 1, material A992Fy50, angle 0, thickness 0.5", text)
            Assert.Contains("Asec2: shell type 1, material A992Fy50, angle 0, thickness 1", text)
            Assert.Contains(areas & ": property Asec1", text)
            Assert.Contains(2 * areas & ": property Asec2", text)
            ' No area line goes past the two components' areas.
            Assert.DoesNotContain((2 * areas + 1) & ": property", text)
            ' The pipe now runs along +Y from 0 to 60 about the line x = 100, z = 0.
            Dim lines = text.Split({Environment.NewLine}, StringSplitOptions.None)
            ' Lines between the "Points:" and "Areas:" headers read as a label, a colon and then
            ' x,y,z. They are parsed with the invariant culture.
            Dim pts = lines.SkipWhile(Function(l) l <> "Points:").Skip(1).TakeWhile(Function(l) l <> "Areas:").Select(Function(l) l.Split(":"c)(1).Split(","c).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray()).ToList()
            ' Every point is 6 from the line x = 100, z = 0.
            Assert.All(pts, Sub(p) Assert.Equal(6, Math.Sqrt((p(0) - 100) ^ 2 + p(2) ^ 2), 6))
            Assert.Equal(0, pts.Min(Function(p) p(1)), 6)
            Assert.Equal(60, pts.Max(Function(p) p(1)), 6)
            ' Both ends joined: one body constraint each, on the 24 points of the ring.
            For Each c In {"C0", "C1"}
                ' Single requires exactly one joint line for each end, indented two spaces, with
                ' six True flags.
                Dim joint = lines.Single(Function(l) l.StartsWith("  " & c & ": body True True True True True True, points "))
                ' Splitting the text from "points" on commas gives one piece per point, 24 for a
                ' ring.
                Assert.Equal(24, joint.Substring(joint.IndexOf("points")).Split(","c).Length)
            Next
            ' OK also closes the dialog with the OK result.
            Assert.Equal(DialogResult.OK, f.DialogResult)
        End Using
    End Sub

End Class
