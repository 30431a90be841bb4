' Holds a list of template components plus a transformation, and turns them into a 3D view, merged
' meshes, and an analysis model. Mouse handlers drive the cGraphicsDX view, and they share the
' last cursor position across calls so that pan and rotation can work from the cursor's movement.
' UpdateDisplay rebuilds the scene: it disposes the old models, adds the axis model first, then
' asks each alive component to add its own. GetSAPModel maps each alive component's polygons to
' areas and matches component end planes into constraints, using the same transformation sequence
' for both. Components whose Alive flag is False are skipped by every gathering method.
Imports ZENLELIX.NAUtil.Gr3D
Imports ZENLELIX.ZENLELIXCommon
Imports ZENLELIX.ExtendedTemplates.DX

Public Class cTemplateModel

    ''' <summary>
    ''' Components must be non-Nothing for every method below, because each one loops over
    ''' Components.Count.
    ''' </summary>
    Public Property Components As cTemplateComponents
    Public Property DisplaySettings As cDisplaySettings

    Public Property Transformation As cObjectTransformation
    Public Property Restraints As Boolean
    Public Property GridLines As Boolean
    Public Property AutoAddAreaSections As Boolean
    Public Property AutoAddConstraints As Boolean

    ''' <summary>
    ''' Cursor position from the previous HandleMouseMove call. Pan and rotation get the old point
    ''' from here and the new point from the event.
    ''' </summary>
    Protected myCurrentMouseX As Double = 0
    Protected myCurrentMouseY As Double = 0

    ''' <summary>
    ''' Only Components and Transformation are created here. AutoAddAreaSections and
    ''' AutoAddConstraints start False, so GetSAPModel uses one shared section and adds no
    ''' constraints unless they are set.
    ''' </summary>
    Public Sub New()
        Components = New cTemplateComponents
        Transformation = New cObjectTransformation
    End Sub

    ''' <summary>
    ''' Appends the component as given. Its Alive flag decides later whether it takes part in
    ''' display, bounds, meshes and the analysis model.
    ''' </summary>
    Public Sub AddComponent(ByVal inObj As cTemplateComponent)
        Components.Add(inObj)
    End Sub

#Region "Mouse Handling Functions"

    Public Overridable Function HandleMouseDown(ByVal inDx As cGraphicsDX, ByVal inPic As PictureBox, ByVal inShiftKey As Boolean, ByVal e As MouseEventArgs) As Boolean
        Select Case e.Button
            Case MouseButtons.Left
                Select Case CurrentMouseTool
                    Case eMouseToolTypes.Pointer

                    Case eMouseToolTypes.SelectPointer


                    Case eMouseToolTypes.Pan

                    ' Starts a zoom rectangle with both corners on the press point.
                    ' HandleMouseMove then moves only the second corner.
                    Case eMouseToolTypes.Zoom
                        inDx.WindowX1 = e.X
                        inDx.WindowY1 = e.Y
                        inDx.WindowX2 = e.X
                        inDx.WindowY2 = e.Y
                        ' RGB(128,128,128) is &H808080, and XOR with it flips the top bit of each
                        ' colour channel. For a white background, &HFFFFFFFF becomes &HFF7F7F7F, a
                        ' mid grey that shows against it. The alpha byte is unchanged.
                        inDx.WindowClr = inPic.BackColor.ToArgb Xor RGB(128, 128, 128)

                    Case eMouseToolTypes.Camera

                    Case eMouseToolTypes.SlideComponent

                End Select
            Case MouseButtons.Right

            Case MouseButtons.Middle

        End Select
        Return True
    End Function
    Public Overridable Function HandleMouseMove(ByVal inDx As cGraphicsDX, ByVal inPic As PictureBox, ByVal e As MouseEventArgs) As Boolean
        ' Keys.Shift is &H10000, Control &H20000 and Alt &H40000, so integer division by &H10000
        ' gives a bitmask of those three. It equals 1 only when Shift is the sole modifier:
        ' Shift+Ctrl gives 3.
        Dim aShiftKey = CShort((Control.ModifierKeys \ &H10000))
        Dim curX As Double = e.X
        Dim curY As Double = e.Y
        If Not inDx Is Nothing Then
            ' Each move is framed by oneFrameUpdate here and oneFrameRender after the tool has
            ' changed the view. Only one frame is redrawn per mouse event.
            inDx.oneFrameUpdate()
            Select Case e.Button
                Case MouseButtons.Left
                    Select Case CurrentMouseTool
                        Case eMouseToolTypes.Pointer

                        Case eMouseToolTypes.SelectPointer

                        ' Grows the zoom box from the corner stored in HandleMouseDown and
                        ' recomputes the contrast colour from the current background.
                        Case eMouseToolTypes.Zoom
                            inDx.DrawWindowBox = True
                            inDx.WindowX2 = curX
                            inDx.WindowY2 = curY
                            inDx.WindowClr = inPic.BackColor.ToArgb Xor RGB(128, 128, 128)

                        Case eMouseToolTypes.Camera
                            ' Rotation and pan both get the current and previous cursor positions.
                            ' Between events the previous one comes only from myCurrentMouseX/Y.
                            inDx.PerformDynamicRotation(inPic, e.X, e.Y, myCurrentMouseX, myCurrentMouseY)
                        Case eMouseToolTypes.Pan
                            inDx.PerformPan(inPic, e.X, e.Y, myCurrentMouseX, myCurrentMouseY)
                    End Select
                Case MouseButtons.Right

                Case MouseButtons.Middle
                    ' With the middle button, Shift alone switches from panning to rotating. Any
                    ' other modifier combination pans.
                    If aShiftKey = 1 Then
                        inDx.PerformDynamicRotation(inPic, e.X, e.Y, myCurrentMouseX, myCurrentMouseY)
                    Else
                        inDx.PerformPan(inPic, e.X, e.Y, myCurrentMouseX, myCurrentMouseY)
                    End If
            End Select
            ' Any exception from rendering is caught and dropped. The handler still stores the
            ' cursor position and returns True.
            Try
                inDx.oneFrameRender()
            Catch errX As Exception

            End Try
        End If
        ' Stored on every move, even when inDx is Nothing, so the next drag step works from this
        ' point.
        myCurrentMouseX = e.X
        myCurrentMouseY = e.Y
        Return True
    End Function
    Public Overridable Function HandleMouseUp(ByVal inDx As cGraphicsDX, ByVal inPic As PictureBox, ByVal e As MouseEventArgs) As Boolean
        Select Case e.Button
            ' Releasing the left button redraws one frame, with render exceptions swallowed as in
            ' HandleMouseMove.
            Case MouseButtons.Left
                Try
                    inDx.oneFrameRender()
                Catch errX As Exception

                End Try
            Case MouseButtons.Right
        End Select
        Return True
    End Function

#End Region

    Public Sub UpdateComponentMesh()
        For i = 0 To Components.Count - 1
            If Components.Item(i).Alive = True Then
                Components.Item(i).UpdateGeometricMesh()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Starts from sBounds3D(0) and gives the same rBounds to each alive component's UpdateBounds.
    ''' With no alive components, the value returned is the one constructed here.
    ''' </summary>
    Public Function ComputeBounds() As sBounds3D
        Dim rBounds = New sBounds3D(0)
        For i = 0 To Components.Count - 1
            If Components.Item(i).Alive = True Then
                Components.Item(i).UpdateBounds(rBounds)
            End If
        Next

        Return rBounds
    End Function

    Public Sub UpdateDisplay(ByVal inDx As cGraphicsDX, ByVal inDispSetting As cDisplaySettingsPiping)
        ' Every existing model is disposed, then the container itself, before anything new is
        ' added. The axis model is therefore the first entry in Models after a rebuild.
        For i = 0 To inDx.GraphicsObjects.Models.Count - 1
            inDx.GraphicsObjects.Models(i).Dispose()
        Next
        inDx.GraphicsObjects.Dispose()

        AddAxisToView(inDx, inDispSetting)

        For idx = 0 To Components.Count - 1
            If Components.Item(idx).Alive = True Then
                Components.Item(idx).UpdateDisplay(inDx, inDispSetting)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Collects the triangle entities from each alive component into one collection, skipping
    ''' Nothing collections and Nothing items.
    ''' </summary>
    Public Function GetModelTriangles(ByVal inDispSetting As cDisplaySettingsPiping) As cGMEntities
        Dim rEntities As New cGMEntities
        For idx = 0 To Components.Count - 1
            If Components.Item(idx).Alive = True Then
                Dim workEntities = Components.Item(idx).GetModelTriangles(inDispSetting)
                If Not workEntities Is Nothing Then
                    For j = 0 To workEntities.Count
                        If Not workEntities.Item(j) Is Nothing Then
                            rEntities.Add(workEntities.Item(j))
                        End If
                    Next
                End If
            End If
        Next
        Return rEntities
    End Function

    ''' <summary>
    ''' Same gathering as GetModelTriangles, but for each component's line entities.
    ''' </summary>
    Public Function GetModelLines(ByVal inDispSetting As cDisplaySettingsPiping) As cGMEntities
        Dim rEntities As New cGMEntities
        For idx = 0 To Components.Count - 1
            If Components.Item(idx).Alive = True Then
                Dim workEntities = Components.Item(idx).GetModelLines(inDispSetting)
                If Not workEntities Is Nothing Then
                    For j = 0 To workEntities.Count
                        If Not workEntities.Item(j) Is Nothing Then
                            rEntities.Add(workEntities.Item(j))
                        End If
                    Next
                End If
            End If
        Next
        Return rEntities
    End Function


    ''' <summary>
    ''' Builds one graphics model named "Axis" that holds three coloured reference lines, three
    ''' arrow meshes and three text labels, then adds it to the scene.
    ''' </summary>
    Protected Sub AddAxisToView(ByVal inDx As cGraphicsDX, ByVal inDispSetting As cDisplaySettingsPiping)

        Dim aModelName = "Axis"
        Dim aDXModel = New cGraphicsModel(aModelName, inDx.m_D3DDev)

        Dim idxMax As Integer = 10
        Dim idx = 1
        ' New Single(10) allocates 11 elements, indexes 0 to 10. The shared idx counter starts at
        ' 1.
        Dim dxLX As Single() = New Single(idxMax) {}
        Dim dxLY As Single() = New Single(idxMax) {}
        Dim dxLZ As Single() = New Single(idxMax) {}
        Dim dxLclr As Integer() = New Integer(idxMax) {}

        ' All sizes come from aLenAxis = 4: arrow length 0.2, arrow width 0.4, pipe length 0.8.
        ' Each centre line therefore runs from -0.8 to 0.8 on its axis.
        Dim aLenAxis As Double = 4
        Dim aLenArrow As Double = aLenAxis / 20
        Dim aWidthArrow As Double = aLenArrow * 2
        Dim aLengthPipe As Double = aWidthArrow * 2

        ' X is red, Y is green and Z is blue, for both the lines and the arrow meshes below.
        AddLineToArrays(New cGMLine(-aLengthPipe, 0, 0, aLengthPipe, 0, 0, ""), Drawing.Color.Red.ToArgb, idx, dxLclr, dxLX, dxLY, dxLZ)
        AddLineToArrays(New cGMLine(0, -aLengthPipe, 0, 0, aLengthPipe, 0, ""), Drawing.Color.Green.ToArgb, idx, dxLclr, dxLX, dxLY, dxLZ)
        AddLineToArrays(New cGMLine(0, 0, -aLengthPipe, 0, 0, aLengthPipe, ""), Drawing.Color.Blue.ToArgb, idx, dxLclr, dxLX, dxLY, dxLZ)
        AddLinesToDXModel(aDXModel, True, idx, dxLclr, dxLX, dxLY, dxLZ)


        Dim Axis(0 To 2) As sArrow
        ' Each arrow runs from the origin to 4 units along its axis and uses the arrow and pipe
        ' sizes above.
        Axis(0) = New sArrow(aLenArrow, aWidthArrow, aLengthPipe, New sPoint3D(0, 0, 0), New sPoint3D(aLenAxis, 0, 0), aWidthArrow, 0)
        Axis(1) = New sArrow(aLenArrow, aWidthArrow, aLengthPipe, New sPoint3D(0, 0, 0), New sPoint3D(0, aLenAxis, 0), aWidthArrow, 0)
        Axis(2) = New sArrow(aLenArrow, aWidthArrow, aLengthPipe, New sPoint3D(0, 0, 0), New sPoint3D(0, 0, aLenAxis), aWidthArrow, 0)

        Dim axisMeshX As cGMEntities = Axis(0).GetGlobalMesh(inDispSetting.MeshPrefs)
        Dim axisMeshy As cGMEntities = Axis(1).GetGlobalMesh(inDispSetting.MeshPrefs)
        Dim axisMeshz As cGMEntities = Axis(2).GetGlobalMesh(inDispSetting.MeshPrefs)

        axisMeshX.AssignColor(Drawing.Color.Red.ToArgb)
        axisMeshy.AssignColor(Drawing.Color.Green.ToArgb)
        axisMeshz.AssignColor(Drawing.Color.Blue.ToArgb)


        ' Both branches merge the three arrows' triangles into one collection built on axisMeshX's
        ' triangles. The display setting then picks which of the two model builders receives that
        ' collection.
        If inDispSetting.UseDXMesh Then
            Dim aMeshColl = axisMeshX.GetEntities(eGeomEntityTypes.CP_Triangle3D)
            aMeshColl.Add(axisMeshy.GetEntities(eGeomEntityTypes.CP_Triangle3D))
            aMeshColl.Add(axisMeshz.GetEntities(eGeomEntityTypes.CP_Triangle3D))

            AddTrianglesToDXModelMesh(aDXModel, aMeshColl, Drawing.Color.Gray.ToArgb, True, False)
        Else
            Dim aMeshColl = axisMeshX.GetEntities(eGeomEntityTypes.CP_Triangle3D)
            aMeshColl.Add(axisMeshy.GetEntities(eGeomEntityTypes.CP_Triangle3D))
            aMeshColl.Add(axisMeshz.GetEntities(eGeomEntityTypes.CP_Triangle3D))
            AddTrianglesToDXModel(aDXModel, aMeshColl, Drawing.Color.Gray.ToArgb, True, False)
        End If

        Dim aClrLabel = Drawing.Color.Blue.ToArgb
        Dim aSpacing As Double = 1
        Dim aTextSize As Double = 1
        ' Each label sits at its axis end with an offset of aSpacing = 1, and the font size is 16
        ' (aTextSize × 16). Z is placed at height 4.5.
        aDXModel.Texts.AddOneText("X", aLenAxis, 0, 0, aLenAxis + aSpacing, 0, 0, aTextSize * 16, aClrLabel, 0, 0, 0, 0, 0)
        aDXModel.Texts.AddOneText("Y", 0, aLenAxis, 0, 0, aLenAxis + aSpacing, 0, aTextSize * 16, aClrLabel, 0, 0, aLenAxis + aSpacing, aSpacing, 0)
        aDXModel.Texts.AddOneText("Z", -aSpacing, 0, aLenAxis + aSpacing / 2, aSpacing, 0, aLenAxis + aSpacing / 2, aTextSize * 16, aClrLabel, 0, 0, 0, 0, 0)

        inDx.GraphicsObjects.Models.Add(aDXModel)

    End Sub

    ''' <summary>
    ''' Concatenates each alive component's geometric mesh, without the view transformation that
    ''' GetSAPModel applies.
    ''' </summary>
    Public Function GetFinalMesh() As cGMEntities
        Dim rEntities As New cGMEntities
        For i = 0 To Components.Count - 1
            If Components.Item(i).Alive = True Then
                Dim aEntities = Components.Item(i).GetGeometricMesh
                rEntities.Add(aEntities)
            End If
        Next
        Return rEntities
    End Function

#Region "SAP2000 Geometry Extraction"

    ''' <summary>
    ''' Builds the analysis model in two passes. Polygons become areas, then end planes of component
    ''' pairs become constraints, and both get the same transformation.
    ''' </summary>
    Public Function GetSAPModel() As cSapModel
        Dim rModel = New cSapModel

        For a = 0 To Components.Count - 1

            Dim aMeshes = Components.Item(a).GetGeometricMesh
            If Not aMeshes Is Nothing And Components.Item(a).Alive = True Then

                Dim aPolygons = aMeshes.GetEntities(eGeomEntityTypes.CP_Polygon3D)

                ' The steps run in a fixed order: mirrors XY, XZ, YZ, then scale, then rotations
                ' about X, Y and Z (a zero angle is skipped), then translation. Changing the order
                ' changes the result, for example when a non-uniform scale is followed by a
                ' rotation.
                If (Transformation.MirrorXY = True) Then
                    aPolygons.MirrorAboutAxis(eMirrorPlaneTypes.MA_XY, True)
                End If
                If (Transformation.MirrorXZ = True) Then
                    aPolygons.MirrorAboutAxis(eMirrorPlaneTypes.MA_XZ, True)
                End If
                If (Transformation.MirrorYZ = True) Then
                    aPolygons.MirrorAboutAxis(eMirrorPlaneTypes.MA_YZ, True)
                End If
                aPolygons.Scale(Transformation.Sx, Transformation.Sy, Transformation.Sz)
                If Not (Transformation.Rx = 0) Then
                    aPolygons.Rotate(eAxisDirections.GD_X1Dir, Transformation.Rx)
                End If
                If Not (Transformation.Ry = 0) Then
                    aPolygons.Rotate(eAxisDirections.GD_Y1Dir, Transformation.Ry)
                End If
                If Not (Transformation.Rz = 0) Then
                    aPolygons.Rotate(eAxisDirections.GD_Z1Dir, Transformation.Rz)
                End If
                aPolygons.Move(Transformation.Dx, Transformation.Dy, Transformation.Dz)

                If (aPolygons.Count > 0) Then
                    For j As Integer = 1 To aPolygons.Count
                        Dim aPoly = CType(aPolygons.Item(j), cGMPolygon)
                        ' Each polygon becomes one area named by its IDName, using the polygon's
                        ' thickness for both thickness arguments, the material string "4000Psi"
                        ' and the thin shell type.
                        Dim aArea = New cSapArea(aPoly.IDName, aPoly.Points, aPoly.Thickness, aPoly.Thickness, "4000Psi", 0, eShellTypes.ShellThin)
                        rModel.Areas.Add(aArea)
                    Next
                End If

            End If

        Next

        ' When enabled, AddToAreaProps picks a property for each area by its thickness and
        ' material name. Otherwise every area shares one property named "Asec" with value 1.0.
        If Me.AutoAddAreaSections Then
            For a = 0 To rModel.Areas.Count - 1
                rModel.Areas.Item(a).AreaProp = rModel.AddToAreaProps(rModel.Areas.Item(a).Thickness, "A992Fy50")
            Next
        Else
            Dim rProp = New cSAPAreaProp(1.0, "A992Fy50")
            rProp.Name = "Asec"
            rModel.AreaProps.Add(rProp)
            For a = 0 To rModel.Areas.Count - 1
                rModel.Areas.Item(a).AreaProp = rProp
            Next
        End If

        ' The match tolerance is 0.1 times approxLFactor. End planes are compared before any
        ' transformation, so Sx/Sy/Sz do not affect which ends match.
        Const aConTol = 10 / 100.0
        Dim aTol = aConTol * approxLFactor

        For i As Integer = 0 To Components.Count - 1
            If Components.Item(i).Alive = True Then
                ' Starting j at i + 1 tests each unordered pair of alive components once, never a
                ' component against itself.
                For j As Integer = i + 1 To Components.Count - 1
                    If Components.Item(j).Alive = True And (j <> i) Then
                        Dim c1 = Components.Item(i)
                        Dim c2 = Components.Item(j)

                        Dim aConts = GetContraintFromComponentEnds(c1, c2, aTol)
                        For k As Integer = 0 To aConts.Count - 1
                            ' Constraints come from untransformed end planes, so they go through
                            ' the same mirror, scale, rotate and move sequence as the areas to
                            ' stay in line with them.
                            If (Transformation.MirrorXY = True) Then
                                aConts.Item(k).MirrorAboutAxis(eMirrorPlaneTypes.MA_XY, True)
                            End If
                            If (Transformation.MirrorXZ = True) Then
                                aConts.Item(k).MirrorAboutAxis(eMirrorPlaneTypes.MA_XZ, True)
                            End If
                            If (Transformation.MirrorYZ = True) Then
                                aConts.Item(k).MirrorAboutAxis(eMirrorPlaneTypes.MA_YZ, True)
                            End If
                            aConts.Item(k).Scale(Transformation.Sx, Transformation.Sy, Transformation.Sz)
                            If Not (Transformation.Rx = 0) Then
                                aConts.Item(k).Rotate(eAxisDirections.GD_X1Dir, Transformation.Rx)
                            End If
                            If Not (Transformation.Ry = 0) Then
                                aConts.Item(k).Rotate(eAxisDirections.GD_Y1Dir, Transformation.Ry)
                            End If
                            If Not (Transformation.Rz = 0) Then
                                aConts.Item(k).Rotate(eAxisDirections.GD_Z1Dir, Transformation.Rz)
                            End If
                            aConts.Item(k).Move(Transformation.Dx, Transformation.Dy, Transformation.Dz)
                        Next
                        ' Constraints are computed and transformed whatever the flag says, but
                        ' they are added only when AutoAddConstraints is True.
                        If aConts.Count > 0 And AutoAddConstraints = True Then
                            rModel.Constraints.AddRange(aConts)
                        End If
                    End If
                Next
            End If
        Next

        Return rModel
    End Function

    ''' <summary>
    ''' Compares every end plane of inC1 with every end plane of inC2. Each pair whose centres are
    ''' within inTol gives its own constraint, holding both planes' points. For example, centres
    ''' 0.05 apart match at a tolerance of 0.1. If either component has no end planes, the result is
    ''' an empty list.
    ''' </summary>
    Private Function GetContraintFromComponentEnds(ByVal inC1 As cTemplateComponent, ByVal inC2 As cTemplateComponent, ByVal inTol As Double) As List(Of cSAPConstraint)
        Dim rArray = New List(Of cSAPConstraint)
        For Each aCon1 As cComponentEndPlane In inC1.EndMeshes
            For Each aCon2 As cComponentEndPlane In inC2.EndMeshes
                If aCon1.Center.DistanceFromPoint(aCon2.Center) <= inTol Then
                    Dim aCon = New cSAPConstraint
                    aCon.AddToPoints(aCon1.Points, inTol)
                    aCon.AddToPoints(aCon2.Points, inTol)
                    rArray.Add(aCon)
                End If
            Next
        Next
        Return rArray
    End Function

#End Region

End Class
