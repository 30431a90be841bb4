' Draws the snap marker, blinking guide lines and selection highlights on the Direct3D device, and
' rebuilds the projection or view matrix for panning, orbiting, window zoom, wheel zoom and
' zoom-previous. The methods share a small view state: the pan offsets DXProjection and
' DyProjection, kept as fractions of the picture width and height; ZoomFactorX, the world units
' per pixel of width; and the visible extent DXZoomWidth and DXZoomHeight. Pan and window zoom
' choose OrthoOffCenterRH for ISO, ISO2 or a zero aperture angle and PerspectiveOffCenterRH
' otherwise, while the wheel and zoom-previous methods come as separate ortho and 3D versions.
' Each builds its matrix from the shared values, passes it to ChangeProjection, and only then
' rewrites those values. Window zoom and the 3D wheel zoom save the old values first, either to
' ByRef arguments or to the m_DXPrevious fields, so that a zoom-previous call can rebuild the
' earlier projection.
Imports ZENLELIX.ExtendedTemplates.DX
Imports System.Math
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Runtime.InteropServices

Namespace DX
Partial Public Class cGraphicsDX


#Region "FPS Conversions"



    ''' <summary>
    ''' Draws the snap marker only when snapping is both on and shown; returns True in every case,
    ''' including when nothing is drawn. A snapped point takes priority over a snapped edge, because
    ''' the edge branch is reached only when m_SnapPtIndex is zero or less.
    ''' </summary>
    Public Function DrawSnapLines() As Boolean
        If m_SnapisOn = True And m_ShowSnap = True Then
            If m_SnapPtIndex > 0 Then
                Dim Pt As snpPoint = SnapModel(m_SnapPtIndex)
                Dim x As Double = Pt.x
                Dim y As Double = Pt.y
                Dim z As Double = Pt.z
                Dim Dx, Dy, Dz As Double
                ' The marker is built from pre-transformed screen vertices, so the point is first
                ' converted to pixel coordinates. The style offsets added below are therefore in
                ' pixels, and the marker keeps the same size at any zoom.
                TransformRealToScreen(x, y, z, Dx, Dy, Dz)
                Dim NumberLines As Integer
                Dim TotalNumberLines As Integer
                NumberLines = SnapModel.SnapStyle(m_SnapStyleIndex).NumberLines
                TotalNumberLines = 2 * NumberLines
                If vbCubeSnap IsNot Nothing Then vbCubeSnap.Dispose()
                ' The buffer of the previous call is disposed before a new one is made. It holds 1
                ' + 2 × NumberLines vertices: slot 0 is never written and drawing starts at vertex
                ' 1, so with 4 style lines the slots used are 1 to 8.
                vbCubeSnap = New VertexBuffer(GetType(CustomVertex.TransformedColored), 1 + TotalNumberLines, m_D3DDev, 0, CustomVertex.TransformedColored.Format, Microsoft.DirectX.Direct3D.Pool.Managed)
                Dim vbData() As CustomVertex.TransformedColored
                vbData = CType(vbCubeSnap.Lock(0, Nothing), CustomVertex.TransformedColored())
                ''==Setup the array of custom vertices
                Dim dataIndex As Integer = 0
                Dim vcolor As Integer
                Dim d3dColor As System.Drawing.Color
                Dim vcd As Integer
                Dim i As Integer
                vcd = 200
                ''==Loop Through Snap Points
                For i = 1 To NumberLines
                    Dim SnapStyle As snpStyle = SnapModel.SnapStyle(m_SnapStyleIndex)
                    d3dColor = ConvertIntegerToColor(SnapStyle.clr, vcd)
                    vcolor = d3dColor.ToArgb
                    ' The first vertex of each segment uses the style's NodeI offset and the
                    ' second uses NodeJ. The style's x and y arrays are indexed by these node
                    ' numbers, not by the line number i.
                    Dim IndexJ As Integer = SnapStyle.NodeI(i)
                    Dim IndexI As Integer = SnapStyle.NodeJ(i)
                    ' dataIndex is incremented before each write, so the first vertex lands in
                    ' slot 1 and the last one in slot 2 × NumberLines, which is the final slot of
                    ' the buffer.
                    dataIndex = dataIndex + 1
                    x = Dx + SnapStyle.x(IndexJ)
                    y = Dy + SnapStyle.y(IndexJ)
                    z = Dz
                    vbData(dataIndex) = New CustomVertex.TransformedColored(x, y, z, 0, vcolor)

                    dataIndex = dataIndex + 1
                    x = Dx + SnapStyle.x(IndexI)
                    y = Dy + SnapStyle.y(IndexI)
                    vbData(dataIndex) = New CustomVertex.TransformedColored(x, y, z, 0, vcolor)
                    SnapStyle = Nothing
                Next
                ''==Unlock
                vbCubeSnap.Unlock()
                ' Lighting, alpha blending and line antialiasing are switched only for this draw
                ' and set back afterwards. Later draws on the same device expect lighting on and
                ' blending off.
                m_D3DDev.RenderState.Lighting = False
                m_D3DDev.SetStreamSource(0, vbCubeSnap, 0)
                m_D3DDev.VertexFormat = CustomVertex.TransformedColored.Format
                m_D3DDev.SetTexture(0, Nothing)
                m_D3DDev.RenderState.AlphaBlendEnable = True
                m_D3DDev.RenderState.AntiAliasedLineEnable = True
                ' LineList starting at vertex 1 with NumberLines primitives consumes exactly 2 ×
                ' NumberLines vertices, which matches the filled slots.
                m_D3DDev.DrawPrimitives(PrimitiveType.LineList, 1, NumberLines)
                m_D3DDev.RenderState.AlphaBlendEnable = False
                m_D3DDev.RenderState.AntiAliasedLineEnable = False
                m_D3DDev.RenderState.Lighting = True
            ElseIf m_SnapEdgeIndex > 0 Then
                ' For a snapped edge, both end nodes are converted to screen space. The marker is
                ' then placed at a fraction m_SnapRelativeDistance along the screen segment
                ' between them.
                Dim Pt1 As snpPoint = SnapModel(SnapModel.SnapEdge(m_SnapEdgeIndex).NodeI)
                Dim x1 As Double = Pt1.x
                Dim y1 As Double = Pt1.y
                Dim z1 As Double = Pt1.z
                Dim Dx1, Dy1, Dz1 As Double
                TransformRealToScreen(x1, y1, z1, Dx1, Dy1, Dz1)
                Dim Pt2 As snpPoint = SnapModel(SnapModel.SnapEdge(m_SnapEdgeIndex).NodeJ)
                Dim x2 As Double = Pt2.x
                Dim y2 As Double = Pt2.y
                Dim z2 As Double = Pt2.z
                Dim Dx2, Dy2, Dz2 As Double
                TransformRealToScreen(x2, y2, z2, Dx2, Dy2, Dz2)
                Dim DxE, DyE, DzE As Double
                ' This is linear interpolation in screen space. With Dx1 = 100, Dx2 = 200 and a
                ' relative distance of 0.25, the result is 100 + 100 × 0.25 = 125.
                DxE = Dx1 + (Dx2 - Dx1) * m_SnapRelativeDistance
                DyE = Dy1 + (Dy2 - Dy1) * m_SnapRelativeDistance
                Dim NumberLines As Integer
                Dim TotalNumberLines As Integer
                ' From here the vertex buffer is built and drawn the same way as in the
                ' snapped-point branch, but around the interpolated point (DxE, DyE).
                NumberLines = SnapModel.SnapStyle(m_SnapStyleIndex).NumberLines
                TotalNumberLines = 2 * NumberLines
                If vbCubeSnap IsNot Nothing Then vbCubeSnap.Dispose()
                vbCubeSnap = New VertexBuffer(GetType(CustomVertex.TransformedColored), 1 + TotalNumberLines, m_D3DDev, 0, CustomVertex.TransformedColored.Format, Microsoft.DirectX.Direct3D.Pool.Managed)
                Dim vbData() As CustomVertex.TransformedColored
                vbData = CType(vbCubeSnap.Lock(0, Nothing), CustomVertex.TransformedColored())
                ''==Setup the array of custom vertices
                Dim dataIndex As Integer = 0
                Dim vcolor As Integer
                Dim d3dColor As System.Drawing.Color
                Dim vcd As Integer
                Dim i As Integer
                vcd = 200
                ''==Loop Through Snap Points
                For i = 1 To NumberLines
                    Dim SnapStyle As snpStyle = SnapModel.SnapStyle(m_SnapStyleIndex)
                    d3dColor = ConvertIntegerToColor(SnapStyle.clr, vcd)
                    vcolor = d3dColor.ToArgb
                    Dim IndexJ As Integer = SnapStyle.NodeI(i)
                    Dim IndexI As Integer = SnapStyle.NodeJ(i)
                    dataIndex = dataIndex + 1
                    Dim X As Double = DxE + SnapStyle.x(IndexJ)
                    Dim Y As Double = DyE + SnapStyle.y(IndexJ)
                    Dim Z As Double = DzE
                    vbData(dataIndex) = New CustomVertex.TransformedColored(X, Y, Z, 0, vcolor)

                    dataIndex = dataIndex + 1
                    X = DxE + SnapStyle.x(IndexI)
                    Y = DyE + SnapStyle.y(IndexI)
                    vbData(dataIndex) = New CustomVertex.TransformedColored(X, Y, Z, 0, vcolor)
                    SnapStyle = Nothing
                Next
                ''==Unlock
                vbCubeSnap.Unlock()
                m_D3DDev.RenderState.Lighting = False
                m_D3DDev.SetStreamSource(0, vbCubeSnap, 0)
                m_D3DDev.VertexFormat = CustomVertex.TransformedColored.Format
                m_D3DDev.SetTexture(0, Nothing)
                m_D3DDev.RenderState.AlphaBlendEnable = True
                m_D3DDev.RenderState.AntiAliasedLineEnable = True
                m_D3DDev.DrawPrimitives(PrimitiveType.LineList, 1, NumberLines)
                m_D3DDev.RenderState.AlphaBlendEnable = False
                m_D3DDev.RenderState.AntiAliasedLineEnable = False
                m_D3DDev.RenderState.Lighting = True
            End If
        End If
        Return True
    End Function


    Public Function DrawBlinkerLines() As Boolean
        If DXNumberBlinkerLines = 0 Then Return False
        For I = 1 To DXNumberBlinkerLines
            ' A new D3DX Line is created for every column and disposed at the end of the same
            ' iteration, so no line object outlives the call.
            Dim TheLine As New Line(m_D3DDev)
            Dim v(1) As Vector2
            v(0).X = DXBlinkerLines(1, I)
            v(0).Y = DXBlinkerLines(2, I)
            v(1).X = DXBlinkerLines(4, I)
            v(1).Y = DXBlinkerLines(5, I)
            Dim vcd As Integer
            vcd = DXBlinkerLines(10, I)
            Dim D3DColor As Drawing.Color = ConvertIntegerToColor(DXBlinkerLines(7, I), vcd)
            Dim vcolor As Integer = D3DColor.ToArgb
            ' The width is applied only when it is positive; zero or negative keeps the Line's
            ' default width.
            If DXBlinkerLines(8, I) > 0 Then
                TheLine.Width = DXBlinkerLines(8, I)
            End If
            TheLine.Antialias = True
            ' Style 1 applies a fixed dash pattern at scale 1. Style 0 and any other value leave
            ' the default solid line.
            Select Case DXBlinkerLines(9, I)
                Case 0

                Case 1
                    TheLine.Pattern = &H3FFFFFC
                    TheLine.PatternScale = 1
            End Select
            TheLine.Begin()
            TheLine.Draw(v, D3DColor)
            TheLine.[End]()
            TheLine.Dispose()
        Next
        Return True
    End Function


    ''' <summary>
    ''' Draws the selected lines first and the selected triangles second, covering every model in
    ''' m_GraphicsObjects.
    ''' </summary>
    Public Sub DrawSelection()
        DrawSelectionLines()
        DrawSelectionTriangles()
    End Sub

    ''' <summary>
    ''' Draws each model's selection triangle buffer when its selected-triangle count is positive.
    ''' Drawing starts at vertex 1, and the count is the number of triangles, not vertices. Always
    ''' returns True.
    ''' </summary>
    Public Function DrawSelectionTriangles() As Boolean
        Dim GO As cGraphicsModel
        For Each GO In m_GraphicsObjects.Models
            If GO.Triangles.SelectedTriangles > 0 Then
                ' The world matrix is set to identity, so the selection vertices are used as they
                ' stand. It stays identity after the loop for whatever is drawn next.
                Dim UserMatModifier As Matrix = Matrix.Identity
                m_D3DDev.SetStreamSource(0, GO.Triangles.VBTrianglesForSelection, 0)
                m_D3DDev.VertexFormat = CustomVertex.PositionNormalColored.Format
                m_D3DDev.Transform.World = UserMatModifier
                m_D3DDev.SetTexture(0, Nothing)
                m_D3DDev.RenderState.AlphaBlendEnable = True
                m_D3DDev.DrawPrimitives(PrimitiveType.TriangleList, 1, GO.Triangles.SelectedTriangles)
                m_D3DDev.RenderState.AlphaBlendEnable = False
            End If
            GO = Nothing
        Next
        Return True
    End Function

    ''' <summary>
    ''' For each model that has selected lines, PrepareSelectedLines is called and then
    ''' vbCubeSelection is drawn. The same buffer field serves every model in turn, so each model is
    ''' prepared and drawn before the next one is handled. Always returns True.
    ''' </summary>
    Public Function DrawSelectionLines() As Boolean
        Dim MaxNumberlinesSelected As Integer
        Dim NumberLines As Integer
        Dim SelectList() As Boolean
        Dim GO As cGraphicsModel

        ''==Loop Through Collection of Graphic Objects
        For Each GO In m_GraphicsObjects.Models
            With GO
                If .Lines.SelectedLines > 0 Then
                    NumberLines = .Lines.SelectedLines
                    SelectList = .Lines.SelectedList
                    ' NumberLines is tested again after this call before anything is drawn.
                    ' MaxNumberlinesSelected is used afterwards as a vertex count, which is halved
                    ' to get the number of lines.
                    PrepareSelectedLines(NumberLines, SelectList, MaxNumberlinesSelected, GO)
                    If NumberLines > 0 Then
                        m_D3DDev.RenderState.Lighting = False

                        ' Render the vertex buffer
                        m_D3DDev.SetStreamSource(0, vbCubeSelection, 0)
                        m_D3DDev.VertexFormat = CustomVertex.TransformedColored.Format
                        m_D3DDev.SetTexture(0, Nothing)
                        m_D3DDev.RenderState.AlphaBlendEnable = True
                        m_D3DDev.RenderState.AntiAliasedLineEnable = True
                        ' CInt rounds halves to even, so a vertex count of 7 gives 3.5 and then 4
                        ' lines, while a count of 5 gives 2.5 and then 2 lines.
                        m_D3DDev.DrawPrimitives(PrimitiveType.LineList, 1, CInt(MaxNumberlinesSelected / 2))
                        m_D3DDev.RenderState.AlphaBlendEnable = False
                        m_D3DDev.RenderState.AntiAliasedLineEnable = False
                        m_D3DDev.RenderState.Lighting = True

                    End If
                End If
            End With
        Next
        Return True
    End Function


    ''' <summary>
    ''' Rebuilds the projection so that the view shifts by the mouse movement since (MouseDownX,
    ''' MouseDownY). The new offsets are written back into DXProjection and DyProjection. Each call
    ''' adds its delta to the stored offset, so the pan tracks the cursor one to one only when the
    ''' mouse-down point passed in is the position from the previous call.
    ''' </summary>
    Public Function PerformPan(ByVal picDX As System.Windows.Forms.PictureBox, ByVal EX As Integer, ByVal EY As Integer, ByVal MouseDownX As Double, ByVal MouseDownY As Double) As Boolean
        Dim DxFact As Single
        Dim DyFact As Single
        Dim MatProj As Matrix
        Dim l_DistFocusEye As Single
        Dim l_SpaceHeight As Single
        Dim l_DistFocusFarPlane As Single
        Dim l_SpaceWidth As Single
        Dim l_ZoomFactor As Double
        ' The return value is used as the far plane. l_DistFocusEye is used as the near plane of
        ' the perspective branch.
        l_DistFocusFarPlane = GetSuitableEyeDistanceFromFocus(l_DistFocusEye)
        ''=------ Build Projection
        If m_OrthoView = eOrtho.ISO Or m_OrthoView = eOrtho.ISO2 Or m_AperAngle = 0 Then
            l_ZoomFactor = ZoomFactorX
            ' The offset is kept as a fraction of the picture width. For example, with a width of
            ' 800, a stored DXProjection of 0.1 and a drag of 80 pixels to the right, the result
            ' is (80 + 80) / 800 = 0.2.
            DxFact = ((DXProjection * picDX.Width) + (EX - MouseDownX)) / picDX.Width
            DyFact = ((DyProjection * picDX.Height) + (EY - MouseDownY)) / picDX.Height
            ' The limits are centred on the pan offset in world units. With a width of 800,
            ' ZoomFactorX = 0.5 and DxFact = 0.2, the first limit is -200 - 80 = -280 and the
            ' second is 200 - 80 = 120. The window moves toward negative x, so the content appears
            ' to move right with the drag.
            Dim RtLim As Single = (-(picDX.Width) / 2 * l_ZoomFactor) - (DxFact * picDX.Width * l_ZoomFactor)
            Dim LtLim As Single = ((picDX.Width) / 2 * l_ZoomFactor) - (DxFact * picDX.Width * l_ZoomFactor)
            ' Dragging down makes EY greater than MouseDownY, which raises DyFact. Both vertical
            ' limits are shifted up by that amount, so the content moves down with the cursor even
            ' though screen Y grows downward.
            Dim TpLim As Single = ((picDX.Height) / 2 * l_ZoomFactor) + (DyFact * picDX.Height * l_ZoomFactor)
            Dim BmLim As Single = (-(picDX.Height) / 2 * l_ZoomFactor) + (DyFact * picDX.Height * l_ZoomFactor)
            MatProj = Matrix.OrthoOffCenterRH(RtLim, LtLim, BmLim, TpLim, 0.1!, l_DistFocusFarPlane)
        Else
            l_ZoomFactor = ZoomFactorX
            DxFact = ((DXProjection * picDX.Width) + (EX - MouseDownX)) / picDX.Width
            DyFact = ((DyProjection * picDX.Height) + (EY - MouseDownY)) / picDX.Height
            ' In perspective, the half extents come from m_ZoomWidth and m_ZoomHeight instead of
            ' the picture size times the zoom, while the offset term is still DxFact × ZoomFactorX
            ' × the picture size.
            l_SpaceWidth = m_ZoomWidth
            l_SpaceHeight = m_ZoomHeight
            Dim RtLim As Single = ((-l_SpaceWidth) / 2 - (DxFact * l_ZoomFactor * picDX.Width))
            Dim LtLim As Single = ((l_SpaceWidth) / 2 - (DxFact * l_ZoomFactor * picDX.Width))
            Dim TpLim As Single = ((l_SpaceHeight) / 2 + (DyFact * l_ZoomFactor * picDX.Height))
            Dim BmLim As Single = ((-l_SpaceHeight) / 2 + (DyFact * l_ZoomFactor * picDX.Height))
            MatProj = Matrix.PerspectiveOffCenterRH(RtLim, LtLim, BmLim, TpLim, l_DistFocusEye, l_DistFocusFarPlane)
        End If
        ' The offsets are stored only after the new projection has been applied. The next pan,
        ' zoom or zoom-previous starts from these values.
        ChangeProjection(MatProj)
        DXProjection = DxFact
        DyProjection = DyFact
        Return True
    End Function


    ''' <summary>
    ''' Orbits the eye around the focus point while keeping their distance fixed, then reissues the
    ''' view matrix. A horizontal drag turns the angle in the XY plane, and a vertical drag tilts
    ''' the angle measured from the +Z axis.
    ''' </summary>
    Public Function PerformDynamicRotation(ByVal picDx As System.Windows.Forms.PictureBox, ByVal EX As Integer, ByVal EY As Integer, ByVal MouseDownX As Double, ByVal MouseDownY As Double) As Boolean
        ''=------- Get Current View Vectors and distance between Eye Position
        '' and Focus
        Dim NewEye As Vector3 = EyePosition
        Dim NewFocus As Vector3
        Dim DistVector As Double
        NewFocus = FocusPosition
        ' DistVector is the eye-to-focus distance. It is reused as the radius of the new eye
        ' position, so zooming by distance never happens here.
        DistVector = (Sqrt(((NewEye.X - NewFocus.X) ^ 2) + ((NewEye.Y - NewFocus.Y) ^ 2) + ((NewEye.Z - NewFocus.Z) ^ 2)))
        ''==Handle Z Rotation
        Dim ZRot As Double
        Dim YRot As Double
        Dim Xrot As Double
        Dim DX, DY, DZ As Double
        Dim DTP As Double
        Dim ApEx, ApEy As Double
        Dim ApEz As Double
        ' With a user plane active, DX, DY and DZ stay at zero and the eye offset is saved in
        ' ApEx, ApEy and ApEz instead. The eye is later rebuilt from that saved offset, so the
        ' view matrix is reissued without changing the eye position.
        If IsUserPlaneActive = True Then
            ApEx = -NewFocus.X + NewEye.X
            ApEy = -NewFocus.Y + NewEye.Y
            ApEz = -NewFocus.Z + NewEye.Z
        Else
            DX = NewEye.X - NewFocus.X
            DY = NewEye.Y - NewFocus.Y
            DZ = NewEye.Z - NewFocus.Z
        End If
        ' DTP is the horizontal distance between eye and focus. Together with DZ it gives the tilt
        ' angle.
        DTP = Sqrt((DX ^ 2) + (DY ^ 2))
        YRot = 0
        Try
            YRot = Acos(DZ / DistVector)
        Catch exc As Exception
            ZRot = ZRot
        End Try
        Xrot = YRot
        ' The rebuild below treats ZRot as the angle in the XY plane (cosine gives X, sine gives
        ' Y) and YRot as the angle from the +Z axis (cosine gives Z).
        ZRot = CalCulateAngle2(DX, DY)
        YRot = CalCulateAngle2(DZ, DTP)
        Xrot = YRot
        ''==Get Offset Angle From starting point
        ZRot = ZRot + ((MouseDownX - EX) / picDx.Width * Math.PI / 2)
        ' Dragging down makes EY greater than MouseDownY and reduces YRot. A drag across the full
        ' picture height changes it by π/2.
        YRot = YRot - (EY - MouseDownY) / picDx.Height * Math.PI / 2
        ' If the tilt goes to -π or lower, it is replaced by the negated starting tilt (Xrot holds
        ' the angle from before the drag).
        If YRot <= -Math.PI Then YRot = -Xrot
        If YRot >= Math.PI Then
            ZRot = ZRot
        End If
        ''=------Calculate New Position
        If IsUserPlaneActive = True Then
            DX = DistVector * Abs(Sin(YRot)) * Cos(ZRot)
            DY = DistVector * Abs(Sin(YRot)) * Sin(ZRot)
            DZ = DistVector * Cos(YRot)
            NewEye.X = NewFocus.X + ApEx
            NewEye.Y = NewFocus.Y + ApEy
            NewEye.Z = NewFocus.Z + ApEz
        Else
            ' Abs(Sin(YRot)) keeps the horizontal offset on the ZRot side for negative tilts, so
            ' -π/4 places the eye horizontally where π/4 does. Because sin² + cos² = 1, the eye
            ' stays exactly DistVector from the focus.
            NewEye.X = NewFocus.X + DistVector * Abs(Sin(YRot)) * Cos(ZRot)
            NewEye.Y = NewFocus.Y + DistVector * Abs(Sin(YRot)) * Sin(ZRot)
            NewEye.Z = NewFocus.Z + DistVector * Cos(YRot)
        End If
        ''==15) Perform Change View Matrix
        Dim MatView As New Matrix
        ' The view matrix is built and applied before EyePosition and FocusPosition are updated,
        ' and both are stored only after ChangeView.
        MatView = LookAt(NewEye, NewFocus)
        ChangeView(MatView)
        ''==Save new Eye Position
        EyePosition = NewEye
        FocusPosition = NewFocus
        Return True
    End Function

    Public Sub PerformPanEnd(ByVal PicDx As System.Windows.Forms.PictureBox)
        Dim DxFact As Single
        Dim DyFact As Single
        Dim RtLim As Single
        Dim LtLim As Single
        Dim TpLim As Single
        Dim BmLim As Single
        Dim ZoomFact As Double
        ZoomFact = ZoomFactorX
        If m_OrthoView = eOrtho.ISO Or m_OrthoView = eOrtho.ISO2 Then
            DxFact = DXProjection
            DyFact = DyProjection
            RtLim = (-(PicDx.Width) / 2 - (DxFact * PicDx.Width))
            LtLim = ((PicDx.Width) / 2 - (DxFact * PicDx.Width))
            TpLim = ((PicDx.Height) / 2 + (DyFact * PicDx.Height))
            BmLim = ((-(PicDx.Height)) / 2 + (DyFact * PicDx.Height))
        Else
            ''==For 3D Model, we do not store values like this
        End If
    End Sub


    ''' <summary>
    ''' Zooms to the rubber-band rectangle that runs from (WindowX1, WindowY1) to (EX, EY). The
    ''' pre-zoom state is written to the five ByRef arguments so that the caller can later pass them
    ''' to a zoom-previous overload. Returns False without changing anything if either side is 10
    ''' pixels or less.
    ''' </summary>
    Public Function PerformZoomWindow(ByVal picDx As System.Windows.Forms.PictureBox, ByVal EX As Integer, ByVal EY As Integer,
                                      ByRef DXPreviousHeight As Single, ByRef DXPreviousWidth As Single, ByRef DxPreviousZoomFactor As Single, ByRef DXPreviousCurrentDX As Single, ByRef DXPreviousCurrentDY As Single) As Boolean
        Dim Sx1, Sy1 As Integer
        Dim Sx2, Sy2 As Integer
        Dim w, h As Integer
        ' The corners are normalised so that Sx1 ≤ Sx2 and Sy1 ≤ Sy2, whichever direction the user
        ' dragged.
        Sx1 = CInt(WindowX1)
        Sy1 = CInt(WindowY1)
        If EX < Sx1 Then
            Sx1 = EX
            w = WindowX1 - Sx1
            Sx2 = CInt(WindowX1)
        Else
            w = EX - Sx1
            Sx2 = EX
        End If
        ''==Event.y
        If EY < Sy1 Then
            Sy1 = EY
            h = WindowY1 - Sy1
            Sy2 = WindowY1
        Else
            h = EY - Sy1
            Sy2 = EY
        End If
        If h <= 10 Or w <= 10 Then Return False
        Dim CurrentEyeHeight As Double
        Dim DxFact As Single
        Dim DyFact As Single
        DxFact = DXProjection
        DyFact = DyProjection
        ' The rectangle is widened in one direction, keeping its centre, until it matches the
        ' picture's aspect ratio. For an 800 × 600 picture and a 200 × 100 rectangle, 600 / 800 ×
        ' 200 = 150 is more than 100, so h becomes 150. Results are stored in Integer variables
        ' and rounded.
        If picDx.Height / picDx.Width * w > h Then
            h = picDx.Height / picDx.Width * w
            Sy1 = CInt((Sy1 + Sy2) / 2 - (h / 2))
            Sy2 = Sy1 + (h)
        Else
            w = picDx.Width / picDx.Height * h
            Sx1 = CInt((Sx1 + Sx2) / 2 - (w / 2))
            Sx2 = Sx1 + (w)
        End If
        '' 20) Save Previous values for later
        CurrentEyeHeight = DXZoomHeight
        ' The current state is captured before the zoom helpers overwrite DXZoomHeight,
        ' DXZoomWidth, ZoomFactorX and the pan offsets.
        DXPreviousHeight = DXZoomHeight
        DXPreviousWidth = DXZoomWidth
        DxPreviousZoomFactor = ZoomFactorX
        DXPreviousCurrentDX = DxFact
        DXPreviousCurrentDY = DyFact
        ''=========================
        ''======= Check if Ortho View
        If m_OrthoView = eOrtho.ISO Or m_OrthoView = eOrtho.ISO2 Or m_AperAngle = 0 Then
            PerformZoomWindowOrtho(picDx, Sx1, Sy1, Sx2, Sy2, w, h)
            Return True
        Else
            PerformZoomWindow3D(picDx, Sx1, Sy1, Sx2, Sy2, w, h)
            Return True
        End If

    End Function
    ''' <summary>
    ''' Works like the overload above but keeps the pre-zoom state in the m_DXPrevious fields for
    ''' the parameterless zoom-previous methods. StorePreviousValues runs before the size check, so
    ''' it runs even when the rectangle is rejected.
    ''' </summary>
    Public Function PerformZoomWindow(ByVal picDx As System.Windows.Forms.PictureBox, ByVal EX As Integer, ByVal EY As Integer) As Boolean
        Dim Sx1, Sy1 As Integer
        Dim Sx2, Sy2 As Integer
        Dim w, h As Integer
        StorePreviousValues()
        Sx1 = CInt(WindowX1)
        Sy1 = CInt(WindowY1)
        If EX < Sx1 Then
            Sx1 = EX
            w = WindowX1 - Sx1
            Sx2 = WindowX1
        Else
            w = EX - Sx1
            Sx2 = EX
        End If
        ''==Event.y
        If EY < Sy1 Then
            Sy1 = EY
            h = WindowY1 - Sy1
            Sy2 = WindowY1
        Else
            h = EY - Sy1
            Sy2 = EY
        End If
        If h <= 10 Or w <= 10 Then Return False
        Dim CurrentEyeHeight As Double
        Dim DxFact As Single
        Dim DyFact As Single
        DxFact = DXProjection
        DyFact = DyProjection
        If picDx.Height / picDx.Width * w > h Then
            h = picDx.Height / picDx.Width * w
            Sy1 = CInt((Sy1 + Sy2) / 2 - (h / 2))
            Sy2 = Sy1 + (h)
        Else
            w = picDx.Width / picDx.Height * h
            Sx1 = CInt((Sx1 + Sx2) / 2 - (w / 2))
            Sx2 = Sx1 + (w)
        End If
        '' 20) Save Previous values for later
        CurrentEyeHeight = DXZoomHeight
        ' These fields are read back by the parameterless PerformZoomPreviousOrtho and
        ' PerformZoomPrevious3D.
        m_DXPreviousHeight = DXZoomHeight
        m_DXPreviousWidth = DXZoomWidth
        m_DXPreviousZoomFactor = ZoomFactorX
        m_DXPreviousCurrentDX = DxFact
        m_DXPreviousCurrentDY = DyFact
        ''=========================
        ''======= Check if Ortho View
        If m_OrthoView = eOrtho.ISO Or m_OrthoView = eOrtho.ISO2 Or m_AperAngle = 0 Then
            PerformZoomWindowOrtho(picDx, Sx1, Sy1, Sx2, Sy2, w, h)
            Return True
        Else
            PerformZoomWindow3D(picDx, Sx1, Sy1, Sx2, Sy2, w, h)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Recentres the view on the rectangle's centre and sets the visible extent to w × h pixels at
    ''' the current zoom. It then rescales the offsets to the new ZoomFactorX so that the same world
    ''' point stays at the centre.
    ''' </summary>
    Private Function PerformZoomWindowOrtho(ByVal PicDx As System.Windows.Forms.PictureBox, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal w As Double, ByVal h As Double) As Boolean
        Dim DxFact As Single
        Dim DyFact As Single
        Dim RtLim As Single
        Dim LtLim As Single
        Dim TpLim As Single
        Dim BmLim As Single
        Dim ZoomFact As Double
        Dim DistFocusEye As Single
        Dim MatProj As Matrix
        Dim DistFocusFarPlane As Single
        DistFocusFarPlane = GetSuitableEyeDistanceFromFocus(DistFocusEye)
        Dim CenterX As Double = PicDx.Width / 2
        Dim CenterY As Double = PicDx.Height / 2
        Dim NewCenterX As Double = (x1 + x2) / 2
        Dim NewCenterY As Double = (y1 + y2) / 2
        ''=------ Build Projection
        ZoomFact = ZoomFactorX
        '' 16) Update DxFact & DyFact
        DxFact = ((DXProjection * PicDx.Width) - (NewCenterX - CenterX)) / PicDx.Width
        DyFact = ((DyProjection * PicDx.Height) - (NewCenterY - CenterY)) / PicDx.Height
        ' The limits use the rectangle size rather than the picture size, which is what gives the
        ' magnification. The offset term is still scaled by the old zoom factor.
        RtLim = ((-w / 2 * ZoomFact) - (DxFact * PicDx.Width * ZoomFact))
        LtLim = ((w / 2 * ZoomFact) - (DxFact * PicDx.Width * ZoomFact))
        TpLim = ((h / 2 * ZoomFact) + (DyFact * PicDx.Height * ZoomFact))
        BmLim = ((-h / 2 * ZoomFact) + (DyFact * PicDx.Height * ZoomFact))
        MatProj = Matrix.OrthoOffCenterRH(RtLim, LtLim, BmLim, TpLim, 0.1!, DistFocusFarPlane)
        ChangeProjection(MatProj)
        ' The visible extent in world units is the rectangle size times the old zoom factor.
        DXZoomHeight = h * ZoomFact
        DXZoomWidth = w * ZoomFact
        ' The new ZoomFactorX is the new world width per picture pixel. With a rectangle 200
        ' pixels wide, an old ZoomFactorX of 1 and a picture 800 pixels wide, it becomes 0.25.
        ZoomFactorX = w * ZoomFact / PicDx.Width
        ' The offset is rescaled so that its world value, DXProjection × width × ZoomFactorX, does
        ' not change. In the example, -0.125 × 1 / 0.25 = -0.5, and -0.5 × 800 × 0.25 = -100 =
        ' -0.125 × 800 × 1. Both axes divide by the same factor, which holds because the rectangle
        ' was already matched to the picture's aspect ratio.
        DXProjection = DxFact * ZoomFact / ZoomFactorX
        DyProjection = DyFact * ZoomFact / ZoomFactorX
        DxFact = DxFact * ZoomFact / ZoomFactorX
        DyFact = DyFact * ZoomFact / ZoomFactorX
        ZoomFact = ZoomFactorX
        Return True
    End Function
    ''==============================================
    ''=======================================================================
    ''=============================================================
    ''
    Private Function PerformZoomWindow3D(ByVal PicDx As System.Windows.Forms.PictureBox, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal w As Double, ByVal h As Double) As Boolean
        Dim DxFact As Single
        Dim DyFact As Single
        Dim RtLim As Single
        Dim LtLim As Single
        Dim TpLim As Single
        Dim BmLim As Single
        Dim ZoomFact As Double
        Dim DistFocusEye As Single
        Dim MatProj As Matrix
        Dim DistFocusFarPlane As Single
        DistFocusFarPlane = GetSuitableEyeDistanceFromFocus(DistFocusEye)
        Dim CenterX As Double = PicDx.Width / 2
        Dim CenterY As Double = PicDx.Height / 2
        Dim NewCenterX As Double = (x1 + x2) / 2
        Dim NewCenterY As Double = (y1 + y2) / 2
        ''=------ Build Projection
        ZoomFact = ZoomFactorX
        '' 16) Update DxFact & DyFact
        DxFact = ((DXProjection * PicDx.Width) - (NewCenterX - CenterX)) / PicDx.Width
        DyFact = ((DyProjection * PicDx.Height) - (NewCenterY - CenterY)) / PicDx.Height
        RtLim = ((-w / 2 * ZoomFact) - (DxFact * PicDx.Width * ZoomFact))
        LtLim = ((w / 2 * ZoomFact) - (DxFact * PicDx.Width * ZoomFact))
        TpLim = ((h / 2 * ZoomFact) + (DyFact * PicDx.Height * ZoomFact))
        BmLim = ((-h / 2 * ZoomFact) + (DyFact * PicDx.Height * ZoomFact))
        MatProj = Matrix.PerspectiveOffCenterRH(RtLim, LtLim, BmLim, TpLim, DistFocusEye, DistFocusFarPlane)
        ChangeProjection(MatProj)
        DXZoomHeight = h * ZoomFact
        DXZoomWidth = w * ZoomFact
        ZoomFactorX = w * ZoomFact / PicDx.Width
        DXProjection = DxFact * ZoomFact / ZoomFactorX
        DyProjection = DyFact * ZoomFact / ZoomFactorX
        DxFact = DxFact * ZoomFact / ZoomFactorX
        DyFact = DyFact * ZoomFact / ZoomFactorX
        ZoomFact = ZoomFactorX
        Return True
    End Function


    ''' <summary>
    ''' Rebuilds an orthographic projection from a state captured by the ByRef PerformZoomWindow
    ''' overload, then makes that state current again.
    ''' </summary>
    Public Function PerformZoomPreviousOrtho(ByVal picDx As System.Windows.Forms.PictureBox, ByRef DXPreviousHeight As Single, ByRef DXPreviousWidth As Single, ByRef DxPreviousZoomFactor As Single, ByRef DXPreviousCurrentDX As Single, ByRef DXPreviousCurrentDY As Single) As Boolean
        Dim DxFact As Single
        Dim DyFact As Single
        Dim ZoomFact As Double
        Dim MatProj As Matrix
        ''=======================
        '' Performed: Apr 28,2015----
        Dim RTLim As Single
        Dim LTLim As Single
        Dim TpLim As Single
        Dim BMLim As Single
        Dim DistFocuseEye As Single
        Dim DistfocusFarPlane As Single
        DistfocusFarPlane = GetSuitableEyeDistanceFromFocus(DistFocuseEye)
        ZoomFact = DxPreviousZoomFactor
        DxFact = DXPreviousCurrentDX
        DyFact = DXPreviousCurrentDY
        Dim height As Single = DXPreviousHeight
        Dim width As Single = DXPreviousWidth
        ' The saved width and height are already world extents, so only the offset terms are
        ' multiplied by the saved zoom factor.
        RTLim = (-(width) / 2 - (DxFact * picDx.Width * ZoomFact))
        LTLim = ((width) / 2 - (DxFact * picDx.Width * ZoomFact))
        TpLim = ((height) / 2 + (DyFact * picDx.Height * ZoomFact))
        BMLim = ((-(height)) / 2 + (DyFact * picDx.Height * ZoomFact))
        MatProj = Matrix.OrthoOffCenterRH(RTLim, LTLim, BMLim, TpLim, 0.1!, DistfocusFarPlane)
        ''=============In Ortho Model This method not so good

        ChangeProjection(MatProj)
        DXZoomHeight = height
        DXZoomWidth = width
        ' ZoomFactorX is recomputed from the saved width rather than copied. It matches the saved
        ' factor whenever the state came from a window zoom, because that width equals ZoomFactorX
        ' × picture width.
        ZoomFactorX = width / picDx.Width
        DXProjection = DxFact
        DyProjection = DyFact
        Return True
    End Function
    ''' <summary>
    ''' Restores from the m_DXPrevious fields and sizes the view by rTarget2 instead of a picture
    ''' box. Unlike PerformZoomPrevious3D, it does not call RestorePreviousValues first.
    ''' </summary>
    Public Function PerformZoomPreviousOrtho() As Boolean
        Dim DxFact As Single
        Dim DyFact As Single
        Dim ZoomFact As Double
        Dim MatProj As Matrix
        ''=======================
        '' Performed: Apr 28,2015----
        Dim RTLim As Single
        Dim LTLim As Single
        Dim TpLim As Single
        Dim BMLim As Single
        Dim DistFocuseEye As Single
        Dim DistfocusFarPlane As Single
        DistfocusFarPlane = GetSuitableEyeDistanceFromFocus(DistFocuseEye)
        ZoomFact = m_DXPreviousZoomFactor
        DxFact = m_DXPreviousCurrentDX
        DyFact = m_DXPreviousCurrentDY
        Dim height As Single = m_DXPreviousHeight
        Dim width As Single = m_DXPreviousWidth
        RTLim = (-(width) / 2 - (DxFact * rTarget2.Width * ZoomFact))
        LTLim = ((width) / 2 - (DxFact * rTarget2.Width * ZoomFact))
        TpLim = ((height) / 2 + (DyFact * rTarget2.Height * ZoomFact))
        BMLim = ((-(height)) / 2 + (DyFact * rTarget2.Height * ZoomFact))
        MatProj = Matrix.OrthoOffCenterRH(RTLim, LTLim, BMLim, TpLim, 0.1!, DistfocusFarPlane)
        ''=============In Ortho Model This method not so good

        ChangeProjection(MatProj)
        DXZoomHeight = height
        DXZoomWidth = width
        ZoomFactorX = width / rTarget2.Width
        DXProjection = DxFact
        DyProjection = DyFact
        Return True
    End Function
    ''' <summary>
    ''' This is the perspective counterpart of the ByRef PerformZoomPreviousOrtho, using the same
    ''' limits but with the eye distance as the near plane.
    ''' </summary>
    Public Function PerformZoomPrevious3D(ByVal picDx As System.Windows.Forms.PictureBox, ByRef DXPreviousHeight As Single, ByRef DXPreviousWidth As Single, ByRef DxPreviousZoomFactor As Single, ByRef DXPreviousCurrentDX As Single, ByRef DXPreviousCurrentDY As Single) As Boolean
        Dim DxFact As Single
        Dim DyFact As Single
        Dim ZoomFact As Double
        Dim MatProj As Matrix
        ''=======================
        '' Performed: Apr 28,2015----
        Dim RTLim As Single
        Dim LTLim As Single
        Dim TpLim As Single
        Dim BMLim As Single
        Dim DistFocuseEye As Single
        Dim DistfocusFarPlane As Single
        DistfocusFarPlane = GetSuitableEyeDistanceFromFocus(DistFocuseEye)
        ZoomFact = DxPreviousZoomFactor
        DxFact = DXPreviousCurrentDX
        DyFact = DXPreviousCurrentDY
        Dim height As Single = DXPreviousHeight
        Dim width As Single = DXPreviousWidth
        RTLim = (-(width) / 2 - (DxFact * picDx.Width * ZoomFact))
        LTLim = ((width) / 2 - (DxFact * picDx.Width * ZoomFact))
        TpLim = ((height) / 2 + (DyFact * picDx.Height * ZoomFact))
        BMLim = ((-(height)) / 2 + (DyFact * picDx.Height * ZoomFact))
        MatProj = Matrix.PerspectiveOffCenterRH(RTLim, LTLim, BMLim, TpLim, DistFocuseEye, DistfocusFarPlane)

        ChangeProjection(MatProj)
        DXZoomHeight = height
        DXZoomWidth = width
        ZoomFactorX = width / picDx.Width
        DXProjection = DxFact
        DyProjection = DyFact
        Return True
    End Function
    Public Function PerformZoomPrevious3D() As Boolean
        Dim DxFact As Single
        Dim DyFact As Single
        Dim ZoomFact As Double
        Dim MatProj As Matrix
        ''=======================
        '' Performed: Apr 28,2015----
        Dim RTLim As Single
        Dim LTLim As Single
        Dim TpLim As Single
        Dim BMLim As Single
        Dim DistFocuseEye As Single
        Dim DistfocusFarPlane As Single
        DistfocusFarPlane = GetSuitableEyeDistanceFromFocus(DistFocuseEye)
        ' RestorePreviousValues runs before the fields are read, so the values used are the ones
        ' it leaves in m_DXPrevious.
        RestorePreviousValues()
        ZoomFact = m_DXPreviousZoomFactor
        DxFact = m_DXPreviousCurrentDX
        DyFact = m_DXPreviousCurrentDY
        Dim height As Single = m_DXPreviousHeight
        Dim width As Single = m_DXPreviousWidth
        RTLim = (-(width) / 2 - (DxFact * rTarget2.Width * ZoomFact))
        LTLim = ((width) / 2 - (DxFact * rTarget2.Width * ZoomFact))
        TpLim = ((height) / 2 + (DyFact * rTarget2.Height * ZoomFact))
        BMLim = ((-(height)) / 2 + (DyFact * rTarget2.Height * ZoomFact))
        MatProj = Matrix.PerspectiveOffCenterRH(RTLim, LTLim, BMLim, TpLim, DistFocuseEye, DistfocusFarPlane)

        ChangeProjection(MatProj)
        DXZoomHeight = height
        DXZoomWidth = width
        ZoomFactorX = width / rTarget2.Width
        DXProjection = DxFact
        DyProjection = DyFact
        Return True
    End Function
    ''' <summary>
    ''' Scales the visible extent by fact while keeping the world point under the cursor (EX, EY)
    ''' fixed on screen. A fact below 1 zooms in and a fact above 1 zooms out. No previous state is
    ''' saved here.
    ''' </summary>
    Public Function PerformZoomWheelInOrthoMode(ByVal fact As Double, ByVal EX As Double, ByVal EY As Double) As Boolean
        Dim ZoomFact As Double
        Dim CW2 As Double
        Dim CH2 As Double
        Dim DistFocusEye As Single
        Dim DistFocusFarPlane As Single
        ZoomFact = ZoomFactorX
        CW2 = rTarget2.Width / 2
        CH2 = rTarget2.Height / 2
        DistFocusFarPlane = GetSuitableEyeDistanceFromFocus(DistFocusEye)
        ''=------ Build Projection
        Dim DxFact As Double
        ' The width cancels, so DxFact is just the stored DXProjection. DyFact likewise equals
        ' DyProjection.
        DxFact = (DXProjection * rTarget2.Width) / rTarget2.Width
        Dim DyFact As Double
        DyFact = (DyProjection * rTarget2.Height) / rTarget2.Height
        Dim NewW As Double
        NewW = rTarget2.Width * fact
        Dim NewH As Double
        NewH = rTarget2.Height * fact
        Dim DxZ As Double
        Dim DyZ As Double
        ' DxZ is how far the centre must move so that the point under the cursor stays put, equal
        ' to (EX - centre) × ZoomFactorX × (fact - 1). With a width of 800, EX = 600, a zoom of 1
        ' and fact = 0.5, it is 200 × -0.5 = -100, which shifts the window 100 units toward the
        ' cursor.
        DxZ = ((EX - rTarget2.Width / 2) * fact * ZoomFact) - ((EX - rTarget2.Width / 2) * (ZoomFact))
        DyZ = ((EY - rTarget2.Height / 2) * fact * ZoomFact) - ((EY - rTarget2.Height / 2) * (ZoomFact))
        Dim RtLim As Single
        Dim LtLim As Single
        Dim BmLim As Single
        Dim TpLim As Single
        '' 16) Update DxFact & DyFact
        RtLim = ((-NewW / 2 * ZoomFact) - (DxFact * rTarget2.Width * ZoomFact)) - DxZ
        LtLim = ((NewW / 2 * ZoomFact) - (DxFact * rTarget2.Width * ZoomFact)) - DxZ
        TpLim = ((NewH / 2 * ZoomFact) + (DyFact * rTarget2.Height * ZoomFact)) + DyZ
        BmLim = ((-NewH / 2 * ZoomFact) + (DyFact * rTarget2.Height * ZoomFact)) + DyZ
        Dim MatProj As Matrix
        MatProj = Matrix.OrthoOffCenterRH(RtLim, LtLim, BmLim, TpLim, 0.1!, DistFocusFarPlane)
        DxFact = DxFact
        DyFact = DyFact
        ChangeProjection(MatProj)
        DXZoomHeight = NewH * ZoomFact
        DXZoomWidth = NewW * ZoomFact
        ZoomFactorX = NewW * ZoomFact / rTarget2.Width
        ' The stored offset is set so that DXProjection × width × new zoom equals the old world
        ' offset plus DxZ. The next zoom or pan therefore starts from the shifted centre.
        DXProjection = DxFact * ZoomFact / ZoomFactorX + (DxZ / rTarget2.Width) / ZoomFactorX
        DyProjection = DyFact * ZoomFact / ZoomFactorX + (DyZ / rTarget2.Height) / ZoomFactorX
        DxFact = DxFact * ZoomFact / ZoomFactorX
        DyFact = DyFact * ZoomFact / ZoomFactorX
        ZoomFact = ZoomFactorX
        Return True
    End Function

    ''=========================
    Public Function PerformZoomWheelIn3D(ByVal fact As Double, ByVal EX As Double, ByVal EY As Double) As Boolean
        Dim ZoomFact As Double
        Dim CW2 As Double
        Dim CH2 As Double
        Dim DistFocusEye As Single
        Dim DistFocusFarPlane As Single
        '' Save Previous Stack Values
        Call StorePreviousValues()
        ''=========================================
        ZoomFact = ZoomFactorX
        CW2 = rTarget2.Width / 2
        CH2 = rTarget2.Height / 2
        DistFocusFarPlane = GetSuitableEyeDistanceFromFocus(DistFocusEye)
        ''=------ Build Projection
        Dim DxFact As Double
        DxFact = (DXProjection * rTarget2.Width) / rTarget2.Width
        Dim DyFact As Double
        DyFact = (DyProjection * rTarget2.Height) / rTarget2.Height
        Dim NewW As Double
        NewW = rTarget2.Width * fact
        Dim NewH As Double
        NewH = rTarget2.Height * fact
        Dim DxZ As Double

        Dim DyZ As Double
        DxZ = ((EX - rTarget2.Width / 2) * fact * ZoomFact) - ((EX - rTarget2.Width / 2) * (ZoomFact))
        DyZ = ((EY - rTarget2.Height / 2) * fact * ZoomFact) - ((EY - rTarget2.Height / 2) * (ZoomFact))
        Dim RtLim As Single
        Dim LtLim As Single
        Dim BmLim As Single
        Dim TpLim As Single
        '' 16) Update DxFact & DyFact
        RtLim = ((-NewW / 2 * ZoomFact) - (DxFact * rTarget2.Width * ZoomFact)) - DxZ
        LtLim = ((NewW / 2 * ZoomFact) - (DxFact * rTarget2.Width * ZoomFact)) - DxZ
        TpLim = ((NewH / 2 * ZoomFact) + (DyFact * rTarget2.Height * ZoomFact)) + DyZ
        BmLim = ((-NewH / 2 * ZoomFact) + (DyFact * rTarget2.Height * ZoomFact)) + DyZ
        Dim MatProj As Matrix
        MatProj = Matrix.PerspectiveOffCenterRH(RtLim, LtLim, BmLim, TpLim, DistFocusEye, DistFocusFarPlane)
        DxFact = DxFact
        DyFact = DyFact
        ChangeProjection(MatProj)
        DXZoomHeight = NewH * ZoomFact
        DXZoomWidth = NewW * ZoomFact
        ZoomFactorX = NewW * ZoomFact / rTarget2.Width
        DXProjection = DxFact * ZoomFact / ZoomFactorX + (DxZ / rTarget2.Width) / ZoomFactorX
        DyProjection = DyFact * ZoomFact / ZoomFactorX + (DyZ / rTarget2.Height) / ZoomFactorX
        DxFact = DxFact * ZoomFact / ZoomFactorX
        DyFact = DyFact * ZoomFact / ZoomFactorX
        ZoomFact = ZoomFactorX
        Return True
    End Function

#End Region
End Class
End Namespace
