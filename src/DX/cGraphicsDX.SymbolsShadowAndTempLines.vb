' Draws the overlay layer of the DirectX view: captions and symbols of a model tree, temporary
' lines and captions shown while a drawing tool is active, axis letters, a coloured bounding box
' of the structure, and a stencil shadow-volume pass. Captions are projected with
' TransformGlobal2Local2D and are drawn only when every point they need projects, with the angle
' folded toward left-to-right reading. Each line drawer disposes and rebuilds its vertex buffer
' field on every call, fills vertices from slot 1 and draws from start vertex 1. Each then
' switches lighting back on and blending and antialiasing back off. The symbol and text walkers
' recurse into sub-models after drawing the parent's own items.
Option Strict Off
Option Explicit On

Imports ZENLELIX.ZENLELIXCommon
Imports Microsoft.VisualBasic.ControlChars
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Namespace DX
    Partial Public Class cGraphicsDX

#Region "SYMBOL TEXT"
        ''' <summary>
        ''' Walks the symbols of one model and then, depth first, every sub-model. A symbol with
        ''' empty text is skipped entirely. Otherwise its two end points and their midpoint must all
        ''' transform to screen space before it is drawn, centred at the midpoint.
        ''' </summary>
        Private Sub DrawOneGraphicsObjectSymbol(ByVal m As cGraphicsModel)
            Dim ID As Integer
            Dim X1L As Double, Y1L As Double, Z1L As Double
            Dim X2L As Double, Y2L As Double, Z2L As Double
            Dim X3L As Double, Y3L As Double, Z3L As Double
            Dim DrawIt As Boolean
            Dim Angle As Double
            Dim Angle2 As Double

            For ID = 0 To m.Symbols.Size - 1
                DrawIt = False
                Dim aO = m.Symbols(ID)
                If aO.text <> "" Then
                    ' The three transforms are nested, so a failure on the first point skips the
                    ' other two and leaves DrawIt False.
                    If TransformGlobal2Local2D(aO.X1, aO.Y1, aO.Z1, X1L, Y1L, Z1L) Then
                        If TransformGlobal2Local2D(aO.X2, aO.Y2, aO.Z2, X2L, Y2L, Z2L) Then
                            If TransformGlobal2Local2D((aO.X1 + aO.X2) / 2, (aO.Y1 + aO.Y2) / 2, (aO.Z1 + aO.Z2) / 2,
                                                        X3L, Y3L, Z3L) Then
                                DrawIt = True
                            End If
                        End If
                    End If

                    If DrawIt Then
                        Dim xdif As Double = X2L - X1L
                        Dim ydif As Double = m_D3DDev.Viewport.Height - Y2L - (m_D3DDev.Viewport.Height - Y1L)
                        Angle = CalCulateAngle2(xdif, ydif)
                        Angle2 = CalCulateAngle2(X2L - X1L, Y2L - Y1L)
                        If Angle > 3.14159265358979 And (Angle <= (3.14159265358979 / 2 * 3)) Then
                            Angle2 = Angle2 + 3.14159265358979
                        Else
                            If Angle > (3.14159265358979 / 2) And (Angle < 3.14159265358979) Then
                                Angle2 = Angle2 - 3.14159265358979
                            End If
                        End If
                        Try
                            ' A NaN midpoint X stops the draw without clearing hit testing, unlike
                            ' a failed transform.
                            If Not Double.IsNaN(X3L) Then
                                ' The symbol object itself is handed over along with its text and
                                ' style, and the screen depth is fixed at 0.
                                DisplaySymbol(m.Symbols(ID), aO.text, aO.Style, X3L, Y3L, 0, "C")
                            End If
                        Catch
                        End Try
                    Else
                        ' A symbol whose points did not all transform is marked as not
                        ' hit-testable, so picking ignores it for this frame.
                        aO.SetHitTestParameter(False)
                    End If
                End If
                aO = Nothing
            Next

            'GO THROUGH SUB-MODELS
            For Each Model As cGraphicsModel In m.GraphicsObjects.Models
                ' Recursion has no depth guard, so the model tree is assumed to contain no cycles.
                DrawOneGraphicsObjectSymbol(Model)
            Next Model
        End Sub

        ''' <summary>
        ''' Draws the text items of one model and its sub-models. Each item needs its two end points
        ''' and their midpoint in screen space. A third point (X3,Y3,Z3) is optional; when it also
        ''' projects, the caption is sheared by the angle between the caption direction and the line
        ''' from the midpoint to that point.
        ''' </summary>
        Private Sub DrawOneGraphicsObjectText(ByVal m As cGraphicsModel)
            Dim ID As Integer
            Dim X1L As Double, Y1L As Double, Z1L As Double
            Dim X2L As Double, Y2L As Double, Z2L As Double
            Dim X3L As Double, Y3L As Double, Z3L As Double
            Dim X4L As Double, Y4L As Double, Z4L As Double
            Dim DrawIt As Boolean, DrawElementEnd As Boolean
            Dim Angle As Double
            Dim Angle2 As Double

            For ID = 0 To m.Texts.Size - 1
                DrawIt = False
                DrawElementEnd = False
                Dim aO = m.Texts(ID)
                If aO.text <> "" Then
                    If TransformGlobal2Local2D(aO.X1, aO.Y1, aO.Z1, X1L, Y1L, Z1L) Then
                        If TransformGlobal2Local2D(aO.X2, aO.Y2, aO.Z2, X2L, Y2L, Z2L) Then
                            If TransformGlobal2Local2D((aO.X1 + aO.X2) / 2, (aO.Y1 + aO.Y2) / 2, (aO.Z1 + aO.Z2) / 2,
                                                        X3L, Y3L, Z3L) Then
                                DrawIt = True
                                ' DrawElementEnd is only tried once the other three points have
                                ' projected, so it never turns True for a text that is not drawn.
                                If TransformGlobal2Local2D(aO.X3, aO.Y3, aO.Z3, X4L, Y4L, Z4L) Then
                                    DrawElementEnd = True
                                End If
                            End If
                        End If
                    End If

                    If DrawIt Then
                        Dim Angle3 As Double
                        Dim ElementTheta As Double
                        Dim Theta As Double
                        ' Screen Y grows downward, so the Y difference is flipped to Y1L - Y2L to
                        ' get a mathematical angle. Example: (0,100) to (100,0) gives
                        ' Atan2(100,100) = π/4, rising to the right.
                        Angle = Math.Atan2(m_D3DDev.Viewport.Height - Y2L - (m_D3DDev.Viewport.Height - Y1L), X2L - X1L)
                        If DrawElementEnd Then
                            Angle3 = Math.Atan2(m_D3DDev.Viewport.Height - Y4L - (m_D3DDev.Viewport.Height - Y3L),
                                                X4L - X3L)
                        End If
                        ' When DrawElementEnd is False, Angle3 stays 0 here, but ElementTheta is
                        ' then only read inside the DrawElementEnd branches.
                        ElementTheta = Angle3 - Angle

                        Theta = 0
                        If DrawElementEnd Then
                            ' Only the part of the angle difference beyond a right angle becomes
                            ' shear. Example: ElementTheta = 2π/3 gives Theta = π/6, and a
                            ' difference of π/3 gives Theta = 0.
                            If ElementTheta > Math.PI / 2 Then
                                Theta = ElementTheta - (Math.PI / 2)
                            Else
                                If ElementTheta < -Math.PI / 2 Then
                                    Theta = ElementTheta + Math.PI / 2
                                End If
                            End If
                            ' When the end line runs parallel to the caption, to six decimals, the
                            ' caption is drawn flat with no shear and at angle 0, even if it was
                            ' sloped.
                            If Math.Round(ElementTheta, 6) = 0 Then
                                Theta = 0
                                Angle = 0
                                Angle3 = 0
                            End If
                        End If

                        ' Atan2 returns values in (-π, π]. Leftward angles are turned half a turn:
                        ' 3π/4 becomes 7π/4, and -3π/4 becomes π/4, so the text is not drawn
                        ' backwards.
                        If Angle > Math.PI / 2 Then
                            Angle = Angle + Math.PI
                        End If
                        If Angle < -Math.PI / 2 Then
                            Angle = Angle + Math.PI
                        End If
                        Angle2 = Angle

                        Try
                            If Not Double.IsNaN(X3L) Then
                                Dim DD As Double = 0
                                If DrawElementEnd = True Then
                                    Try
                                        ' The shear factor is tan(Theta), clamped to [-1, 1], i.e.
                                        ' at most 45 degrees. Example: Theta = π/6 gives DD ≈
                                        ' 0.577.
                                        DD = Math.Tan(Theta)
                                        If DD > 1 Then DD = 1
                                        If DD < -1 Then DD = -1
                                    Catch EX As Exception
                                        DD = 0
                                    End Try
                                End If
                                ' Angles still negative after folding, those in [-π/2, 0) pointing
                                ' down to the right, are drawn horizontal and unsheared.
                                If Angle2 < 0 Then
                                    Angle2 = 0

                                    DD = 0
                                End If
                                ' Align -1 anchors the text left at the first point, 0 centres it
                                ' on the midpoint, and any other value anchors it right at the
                                ' second point.
                                Select Case aO.Align
                                    Case -1
                                        DisplayText(aO.text, X1L, Y1L, aO.color, Angle2, "L", DD)
                                    Case 0
                                        DisplayText(aO.text, X3L, Y3L, aO.color, Angle2, "C", DD)
                                    Case Else
                                        DisplayText(aO.text, X2L, Y2L, aO.color, Angle2, "R", DD)
                                End Select
                            End If
                        Catch
                        End Try
                    End If
                End If
                aO = Nothing
            Next

            'GO THROUGH SUB-MODELS
            For Each Model As cGraphicsModel In m.GraphicsObjects.Models
                DrawOneGraphicsObjectText(Model)
            Next Model
        End Sub
#End Region
#Region "SHADOW"
        ''' <summary>
        ''' Saves the device's current render target and depth-stencil surface, briefly sets the
        ''' depth-stencil surface to pTextureSurf, then restores both originals and disposes the
        ''' references it obtained, so the device ends with the targets it had on entry. It returns
        ''' early if either surface cannot be read.
        ''' </summary>
        Public Sub RenderTheShadowMap()
            Dim pTexture As Texture = Nothing
            Dim pTextureSurf As Surface = Nothing
            Dim oldSurface As Surface = Nothing

            Try
                oldSurface = m_D3DDev.GetRenderTarget(0)
            Catch ex As Exception
                Exit Sub
            End Try

            Try
                pTexture.GetSurfaceLevel(0).Dispose()
            Catch ex As Exception
            End Try

            Dim pDsurf As Surface = Nothing
            Try
                pDsurf = m_D3DDev.DepthStencilSurface
            Catch ex As Exception
                Exit Sub
            End Try

            ' The saved depth-stencil surface is put back straight after this assignment, before
            ' the retrieved reference is disposed.
            m_D3DDev.DepthStencilSurface = pTextureSurf
            If (pDsurf IsNot Nothing) Then
                m_D3DDev.DepthStencilSurface = pDsurf
                pDsurf.Dispose()
            End If

            ' The original render target is restored before its reference is disposed.
            m_D3DDev.SetRenderTarget(0, oldSurface)
            oldSurface.Dispose()
        End Sub


        ''' <summary>
        ''' Counts shadow-volume faces into the stencil buffer by the z-pass method. Faces that pass
        ''' the depth test increment the stencil value on one winding and decrement it on the other.
        ''' This leaves a nonzero count where the volume covers visible geometry, while depth and
        ''' colour stay unchanged.
        ''' </summary>
        Public Sub RenderShadow()
            ' Depth writes are off so the volume's faces do not occlude each other or the scene;
            ' depth testing still decides which faces count.
            m_D3DDev.RenderState.ZBufferWriteEnable = False
            m_D3DDev.RenderState.StencilEnable = True
            m_D3DDev.RenderState.ShadeMode = Direct3D.ShadeMode.Flat

            ' The stencil test always passes and failures keep the value, so only StencilPass or
            ' CounterClockwiseStencilPass changes the count.
            m_D3DDev.RenderState.StencilFunction = Direct3D.Compare.Always
            m_D3DDev.RenderState.StencilZBufferFail = Direct3D.StencilOperation.Keep
            m_D3DDev.RenderState.StencilFail = Direct3D.StencilOperation.Keep
            m_D3DDev.RenderState.ReferenceStencil = 1
            m_D3DDev.RenderState.StencilMask = -1
            m_D3DDev.RenderState.StencilWriteMask = -1

            m_D3DDev.RenderState.StencilPass = Direct3D.StencilOperation.Increment
            m_D3DDev.RenderState.AlphaBlendEnable = True
            ' Blending with source factor Zero and destination factor One leaves every colour
            ' pixel as it was, so the volume is invisible.
            m_D3DDev.RenderState.SourceBlend = Direct3D.Blend.Zero
            m_D3DDev.RenderState.DestinationBlend = Direct3D.Blend.One

            ' With two-sided stencil, a single unculled draw increments on clockwise faces and
            ' decrements on counter-clockwise ones.
            If (m_D3DDev.DeviceCaps.StencilCaps.SupportsTwoSided) Then
                m_D3DDev.RenderState.TwoSidedStencilMode = True
                m_D3DDev.RenderState.CounterClockwiseStencilFunction = Direct3D.Compare.Always
                m_D3DDev.RenderState.CounterClockwiseStencilZBufferFail = Direct3D.StencilOperation.Keep
                m_D3DDev.RenderState.CounterClockwiseStencilFail = Direct3D.StencilOperation.Keep
                m_D3DDev.RenderState.CounterClockwiseStencilPass = Direct3D.StencilOperation.Decrement
                m_D3DDev.RenderState.CullMode = Direct3D.Cull.None
                m_D3DDev.Transform.World = matw
                shadowVolume.Render(m_D3DDev)
                m_D3DDev.RenderState.TwoSidedStencilMode = False
            Else
                ' Without two-sided stencil, the volume is drawn twice. The first pass uses the
                ' cull mode already on the device with Increment; after an earlier call this is
                ' CounterClockwise, so clockwise faces count up. The second pass culls clockwise
                ' faces and decrements on the rest.
                m_D3DDev.Transform.World = matw
                shadowVolume.Render(m_D3DDev)
                m_D3DDev.RenderState.CullMode = Direct3D.Cull.Clockwise
                m_D3DDev.RenderState.StencilPass = Direct3D.StencilOperation.Decrement
                m_D3DDev.Transform.World = matw
                shadowVolume.Render(m_D3DDev)
            End If

            ' Enable writing to the z-buffer, and restore other states 
            m_D3DDev.RenderState.ShadeMode = Direct3D.ShadeMode.Gouraud
            ' Counter-clockwise culling is set on exit whichever branch ran, and the non-two-sided
            ' branch's first pass depends on it on the next call.
            m_D3DDev.RenderState.CullMode = Direct3D.Cull.CounterClockwise
            m_D3DDev.RenderState.ZBufferWriteEnable = True
            m_D3DDev.RenderState.StencilEnable = False
            m_D3DDev.RenderState.AlphaBlendEnable = False
        End Sub
#End Region

        ''' <summary>
        ''' Draws n screen-space line segments in one colour and alpha. Endpoints come from 1-based
        ''' arrays: segment i runs from (X1(i),Y1(i),Z1(i)) to (X2(i),Y2(i),Z2(i)). It always
        ''' returns True.
        ''' </summary>
        Public Function DrawWindowBoxLine(ByVal n As Integer, ByVal X1() As Double, ByVal Y1() As Double, ByVal Z1() As Double,
                                          ByVal X2() As Double, ByVal Y2() As Double, ByVal Z2() As Double, ByVal clr As Integer,
                                          ByVal alpha As Integer) As Boolean
            Dim index As Integer

            If vbCubeG IsNot Nothing Then vbCubeG.Dispose()
            ' The buffer holds 2n+1 vertices because slot 0 is left unused. Example: n = 2 gives 5
            ' vertices, with segments in slots 1-2 and 3-4.
            vbCubeG = New Direct3D.VertexBuffer(GetType(Direct3D.CustomVertex.TransformedColored), n * 2 + 1, m_D3DDev,
                                                Direct3D.Usage.None,
                                                Direct3D.CustomVertex.TransformedColored.Format, Direct3D.Pool.Managed)

            ' Lock(0,0) locks the whole buffer; it must be unlocked before the device can read it.
            Dim vbGData() As Direct3D.CustomVertex.TransformedColored = vbCubeG.Lock(0, 0)
            Dim c As System.Drawing.Color = ConvertIntegerToColor(clr, alpha)
            Dim clrL As Integer = c.ToArgb()
            index = 0
            For i = 1 To n
                index += 1
                ' TransformedColored vertices are already in screen pixels, so no world, view or
                ' projection transform is applied.
                vbGData(index) = New Direct3D.CustomVertex.TransformedColored(X1(i), Y1(i), Z1(i), 0, clrL)
                index += 1
                vbGData(index) = New Direct3D.CustomVertex.TransformedColored(X2(i), Y2(i), Z2(i), 0, clrL)
            Next i

            vbCubeG.Unlock()
            m_D3DDev.RenderState.Lighting = False
            m_D3DDev.SetStreamSource(0, vbCubeG, 0)
            m_D3DDev.VertexFormat = Direct3D.CustomVertex.TransformedColored.Format
            m_D3DDev.SetTexture(0, Nothing)
            m_D3DDev.RenderState.AlphaBlendEnable = True
            ' Only the source blend factor is set, so the destination factor is whatever the
            ' device already holds.
            m_D3DDev.RenderState.SourceBlend = Direct3D.Blend.SourceAlpha
            m_D3DDev.RenderState.AntiAliasedLineEnable = False
            ' Starting at vertex 1 skips the unused slot 0; a LineList of n primitives reads 2n
            ' vertices.
            m_D3DDev.DrawPrimitives(Direct3D.PrimitiveType.LineList, 1, n)

            m_D3DDev.RenderState.AlphaBlendEnable = False
            m_D3DDev.RenderState.AntiAliasedLineEnable = False
            m_D3DDev.RenderState.Lighting = True
            Return True
        End Function

        ''' <summary>
        ''' Draws the captions of the active drawing tool while a tool is drawing or the mouse is
        ''' moving with it, and returns False without drawing otherwise. DXTempTextsCoord holds, per
        ''' 1-based caption n, a start point in rows 1-3, an end point in rows 4-6, a value in row 7
        ''' passed to DisplayTextForSnap, and a flag in row 8.
        ''' </summary>
        Public Function DrawTempTexts() As Boolean
            Dim n As Integer
            Dim Angle As Double, Angle2 As Double
            Dim DrawIt As Boolean
            Dim X1L As Double, Y1L As Double, Z1L As Double
            Dim X2L As Double, Y2L As Double, Z2L As Double
            If ToolIsDrawing = True Or ToolDrawingMouseIsMoving = True Then
                For n = 1 To DXNumberTempTexts
                    DrawIt = False
                    ' A flag of -1 means rows 1-2 and 4-5 are already screen positions; they are
                    ' used directly at depth 0.1.
                    If DXTempTextsCoord(8, n) = -1 Then
                        'NOT MEASURE RELATED
                        X1L = DXTempTextsCoord(1, n)
                        Y1L = DXTempTextsCoord(2, n)
                        Z1L = 0.1

                        'NOT MEASURE RELATED
                        X2L = DXTempTextsCoord(4, n)
                        Y2L = DXTempTextsCoord(5, n)
                        Z2L = 0.1
                        DrawIt = True
                    Else
                        ' Any other flag means world coordinates, and both ends must transform or
                        ' the caption is skipped.
                        If TransformGlobal2Local2D(DXTempTextsCoord(1, n), DXTempTextsCoord(2, n),
                                               DXTempTextsCoord(3, n), X1L, Y1L, Z1L) = True Then
                            If TransformGlobal2Local2D(DXTempTextsCoord(4, n), DXTempTextsCoord(5, n),
                                                       DXTempTextsCoord(6, n), X2L, Y2L, Z2L) = True Then
                                DrawIt = True
                            End If
                        End If
                    End If

                    If DrawIt Then
                        ' Angle2 uses the flipped, upward Y difference, while Angle uses raw
                        ' screen Y; only Angle is passed on, after folding.
                        Angle2 = CalCulateAngle2(X2L - X1L, m_D3DDev.Viewport.Height - Y2L -
                                                     (m_D3DDev.Viewport.Height - Y1L))
                        Angle = CalCulateAngle2(X2L - X1L, Y2L - Y1L)
                        ' When the upward angle lies above π/2 and at most 3π/2, the text angle is
                        ' turned by half a turn so the caption does not read backwards. An angle
                        ' of exactly π is turned too, as 3.14159265358979 lies just below π.
                        If Angle2 > 3.14159265358979 And Angle2 <= (3.14159265358979 / 2 * 3) Then
                            Angle = Angle + 3.14159265358979
                        Else
                            If Angle2 > (3.14159265358979 / 2) And Angle2 < 3.14159265358979 Then
                                Angle = Angle - 3.14159265358979
                            End If
                        End If
                        ' The caption is centred on the screen midpoint of its two ends.
                        DisplayTextForSnap(DXTempTexts(n), (X1L + X2L) / 2, (Y1L + Y2L) / 2, DXTempTextsCoord(7, n),
                                               Angle, "C")
                    End If
                Next n
                ' True only reports that the tool was active, even if no caption projected.
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Places each axis letter a quarter of the axis length beyond its tip, along the line from
        ''' the axes centre. Example: centre (100,100) and X tip (150,100) put "X" at (162.5,100).
        ''' </summary>
        Public Sub DrawScreenAxesTexts()
            DisplayTextForSnapAxes("X", AxesCenterX.X + (AxesCenterX.X - AxesCenter.X) * 0.25,
                                   AxesCenterX.Y + (AxesCenterX.Y - AxesCenter.Y) * 0.25, Color.Red, 0, "C")
            DisplayTextForSnapAxes("Y", AxesCenterY.X + (AxesCenterY.X - AxesCenter.X) * 0.25,
                                   AxesCenterY.Y + (AxesCenterY.Y - AxesCenter.Y) * 0.25, Color.Green, 0, "C")
            DisplayTextForSnapAxes("Z", AxesCenterZ.X + (AxesCenterZ.X - AxesCenter.X) * 0.25,
                                   AxesCenterZ.Y + (AxesCenterZ.Y - AxesCenter.Y) * 0.25, Color.Blue, 0, "C")
        End Sub

        ''' <summary>
        ''' Draws the 12 edges of the axis-aligned box m_StructureSize in world space. The four
        ''' edges running in Z are drawn first, in the colour from integer 255. The four edges of
        ''' the zMin face follow in RGB(0,255,0), then the four of the zMax face in RGB(0,0,255),
        ''' all fully opaque.
        ''' </summary>
        Public Function DrawTempLinesBounding() As Boolean
            Dim TransparentLevel As Integer = 255

            Dim n1 As Integer = 12
            If n1 = 0 Then Return False

            'USE VERTEX BUFFER FOR DRAWING
            If vbTempLines IsNot Nothing Then vbTempLines.Dispose()
            ' 2 × 12 + 1 = 25 vertices; slots 1-24 hold the 12 edges, and slot 0 is unused.
            vbTempLines = New Direct3D.VertexBuffer(GetType(Direct3D.CustomVertex.PositionColored), n1 * 2 + 1,
                                                    m_D3DDev, Direct3D.Usage.None,
                                                    Direct3D.CustomVertex.PositionColored.Format, Direct3D.Pool.Managed)

            ' PositionColored vertices are in world units, so the device's current world, view and
            ' projection transforms place them.
            Dim vbGData() As Direct3D.CustomVertex.PositionColored = vbTempLines.Lock(0, 0)
            Dim c As System.Drawing.Color
            Dim clr As Integer
            Dim index As Integer = 0


            'THIS IS WHERE THE BOUNDING LINES GO

            c = ConvertIntegerToColor(255, TransparentLevel)
            clr = c.ToArgb()

            Dim x As Double = m_StructureSize.xMin
            Dim y As Double = m_StructureSize.yMin
            Dim z As Double = m_StructureSize.zMin

            Dim X1 As Double = m_StructureSize.xMin
            Dim Y1 As Double = m_StructureSize.yMin
            Dim Z1 As Double = m_StructureSize.zMax

            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(x, y, z, clr)
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(X1, Y1, Z1, clr)

            x = m_StructureSize.xMax
            y = m_StructureSize.yMin
            z = m_StructureSize.zMin

            X1 = m_StructureSize.xMax
            Y1 = m_StructureSize.yMin
            Z1 = m_StructureSize.zMax

            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(x, y, z, clr)
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(X1, Y1, Z1, clr)

            x = m_StructureSize.xMax
            y = m_StructureSize.yMax
            z = m_StructureSize.zMin

            X1 = m_StructureSize.xMax
            Y1 = m_StructureSize.yMax
            Z1 = m_StructureSize.zMax

            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(x, y, z, clr)
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(X1, Y1, Z1, clr)

            x = m_StructureSize.xMin
            y = m_StructureSize.yMax
            z = m_StructureSize.zMin

            X1 = m_StructureSize.xMin
            Y1 = m_StructureSize.yMax
            Z1 = m_StructureSize.zMax

            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(x, y, z, clr)
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(X1, Y1, Z1, clr)

            'NEXT COLOR
            c = ConvertIntegerToColor(RGB(0, 255, 0), TransparentLevel)
            clr = c.ToArgb()

            x = m_StructureSize.xMin
            y = m_StructureSize.yMin
            z = m_StructureSize.zMin

            X1 = m_StructureSize.xMin
            Y1 = m_StructureSize.yMax
            Z1 = m_StructureSize.zMin

            'BOTTOM SQUARE
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(x, y, z, clr)
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(X1, Y1, Z1, clr)

            x = m_StructureSize.xMin
            y = m_StructureSize.yMax
            z = m_StructureSize.zMin

            X1 = m_StructureSize.xMax
            Y1 = m_StructureSize.yMax
            Z1 = m_StructureSize.zMin

            'BOTTOM SQUARE
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(x, y, z, clr)
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(X1, Y1, Z1, clr)

            x = m_StructureSize.xMax
            y = m_StructureSize.yMax
            z = m_StructureSize.zMin

            X1 = m_StructureSize.xMax
            Y1 = m_StructureSize.yMin
            Z1 = m_StructureSize.zMin

            'BOTTOM SQUARE
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(x, y, z, clr)
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(X1, Y1, Z1, clr)

            x = m_StructureSize.xMax
            y = m_StructureSize.yMin
            z = m_StructureSize.zMin

            X1 = m_StructureSize.xMin
            Y1 = m_StructureSize.yMin
            Z1 = m_StructureSize.zMin

            'BOTTOM SQUARE
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(x, y, z, clr)
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(X1, Y1, Z1, clr)

            'NEXT COLOR
            c = ConvertIntegerToColor(RGB(0, 0, 255), TransparentLevel)
            clr = c.ToArgb()

            x = m_StructureSize.xMin
            y = m_StructureSize.yMin
            z = m_StructureSize.zMax

            X1 = m_StructureSize.xMin
            Y1 = m_StructureSize.yMax
            Z1 = m_StructureSize.zMax

            'TOP FACE
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(x, y, z, clr)
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(X1, Y1, Z1, clr)

            x = m_StructureSize.xMin
            y = m_StructureSize.yMax
            z = m_StructureSize.zMax

            X1 = m_StructureSize.xMax
            Y1 = m_StructureSize.yMax
            Z1 = m_StructureSize.zMax

            'TOP FACE
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(x, y, z, clr)
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(X1, Y1, Z1, clr)

            x = m_StructureSize.xMax
            y = m_StructureSize.yMax
            z = m_StructureSize.zMax

            X1 = m_StructureSize.xMax
            Y1 = m_StructureSize.yMin
            Z1 = m_StructureSize.zMax

            'TOP FACE
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(x, y, z, clr)
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(X1, Y1, Z1, clr)

            x = m_StructureSize.xMax
            y = m_StructureSize.yMin
            z = m_StructureSize.zMax

            X1 = m_StructureSize.xMin
            Y1 = m_StructureSize.yMin
            Z1 = m_StructureSize.zMax
            'TOP FACE
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(x, y, z, clr)
            index += 1
            vbGData(index) = New Direct3D.CustomVertex.PositionColored(X1, Y1, Z1, clr)

            ' Index is now 24, matching the 12 edges drawn from start vertex 1.
            vbTempLines.Unlock()
            m_D3DDev.RenderState.Lighting = False

            m_D3DDev.SetStreamSource(0, vbTempLines, 0)
            m_D3DDev.VertexFormat = Direct3D.CustomVertex.PositionColored.Format
            m_D3DDev.SetTexture(0, Nothing)
            m_D3DDev.RenderState.AlphaBlendEnable = True
            m_D3DDev.RenderState.AntiAliasedLineEnable = True
            ' This reuses the vbTempLines field that DrawTempLines also disposes and rebuilds, so
            ' each call replaces the other's buffer.
            m_D3DDev.DrawPrimitives(Direct3D.PrimitiveType.LineList, 1, n1)
            m_D3DDev.RenderState.AlphaBlendEnable = False
            m_D3DDev.RenderState.AntiAliasedLineEnable = False
            m_D3DDev.RenderState.Lighting = True
            Return True
        End Function

        ''' <summary>
        ''' Draws the tool's temporary line segments in one vertex buffer and returns False when
        ''' there are none. DXTempLines holds, per 1-based line n, one endpoint in rows 1-3, the
        ''' other in rows 4-6, a colour in row 7 and a flag in row 8. Every line is drawn at alpha
        ''' 200.
        ''' </summary>
        Public Function DrawTempLines() As Boolean
            Dim n As Integer
            Dim n1 As Integer = DXNumberTempLines
            If n1 = 0 Then Return False
            Dim Coord() As Direct3D.CustomVertex.TransformedColored

            'USE VERTEX BUFFER FOR DRAWING
            If vbTempLines IsNot Nothing Then vbTempLines.Dispose()
            ' One vertex for each endpoint plus an unused slot 0: 2 × DXNumberTempLines + 1.
            vbTempLines = New Direct3D.VertexBuffer(GetType(Direct3D.CustomVertex.TransformedColored), n1 * 2 + 1,
                                                    m_D3DDev, Direct3D.Usage.None,
                                                    Direct3D.CustomVertex.TransformedColored.Format, Direct3D.Pool.Managed)

            Coord = vbTempLines.Lock(0, 0)

            Dim c As System.Drawing.Color
            Dim clr As Integer
            Dim index As Integer = 0
            Dim alpha As Integer = 200
            Dim x As Double, y As Double, z As Double
            Dim X1 As Double, Y1 As Double, Z1 As Double
            For n = 1 To DXNumberTempLines
                c = ConvertIntegerToColor(DXTempLines(7, n), alpha)
                clr = c.ToArgb()
                ' Flag 0 means world coordinates, converted to screen pixels by
                ' TransformRealToScreen; any other flag means rows 1-2 and 4-5 are already pixels,
                ' drawn at depth 0.1.
                If DXTempLines(8, n) = 0 Then

                    TransformRealToScreen(DXTempLines(1, n), DXTempLines(2, n), DXTempLines(3, n), x, y, z)
                    TransformRealToScreen(DXTempLines(4, n), DXTempLines(5, n), DXTempLines(6, n), X1, Y1, Z1)

                    index += 1
                    ' Pre-transformed vertices here carry a reciprocal-W of 1.
                    Coord(index) = New Direct3D.CustomVertex.TransformedColored(x, y, z, 1, clr)
                    index += 1
                    Coord(index) = New Direct3D.CustomVertex.TransformedColored(X1, Y1, Z1, 1, clr)
                Else
                    'NOT MEASURE RELATED
                    x = DXTempLines(1, n)
                    y = DXTempLines(2, n)
                    z = 0.1

                    'NOT MEASURE RELATED
                    X1 = DXTempLines(4, n)
                    Y1 = DXTempLines(5, n)
                    Z1 = 0.1
                    index += 1
                    Coord(index) = New Direct3D.CustomVertex.TransformedColored(x, y, z, 1, clr)
                    index += 1
                    Coord(index) = New Direct3D.CustomVertex.TransformedColored(X1, Y1, Z1, 1, clr)
                End If
            Next n

            vbTempLines.Unlock()
            m_D3DDev.RenderState.Lighting = False

            m_D3DDev.SetStreamSource(0, vbTempLines, 0)
            m_D3DDev.VertexFormat = Direct3D.CustomVertex.TransformedColored.Format
            m_D3DDev.SetTexture(0, Nothing)
            m_D3DDev.RenderState.AlphaBlendEnable = True
            m_D3DDev.RenderState.AntiAliasedLineEnable = True
            ' n1 is the line count, so n1 segments are read from vertices 1 through 2·n1.
            m_D3DDev.DrawPrimitives(Direct3D.PrimitiveType.LineList, 1, n1)
            m_D3DDev.RenderState.AlphaBlendEnable = False
            m_D3DDev.RenderState.AntiAliasedLineEnable = False
            m_D3DDev.RenderState.Lighting = True
            Return True
        End Function


    End Class

End Namespace
