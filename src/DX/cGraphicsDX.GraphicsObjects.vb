' Draws three kinds of content on the shared Direct3D device m_D3DDev: a screen-space X/Y/Z axes
' gizmo, a batch of temporary triangles read from the DXTempTriangles array, and trees of
' cGraphicsModel objects made of lines, meshes and triangles. Models are walked recursively, and
' each child receives the same world matrix a1 as its parent. A grey variant of that walk serves
' mouse hover, and text and symbols are drawn in a separate pass. Every vertex buffer filled or
' drawn here starts at vertex 1, leaving slot 0 unused. Each routine changes render states such as
' alpha blending and lighting around its draw and then sets them back to fixed values.
#Region "Imports Statements"
Imports System

Imports System.Xml.Serialization

Imports Microsoft.VisualBasic
Imports System.Math
Imports Microsoft.Win32


Imports SAP2000v18

Imports System.Drawing
Imports Drawing2D = System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Imports System.Windows.Forms

Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D


Imports ZENLELIX.ZENLELIXCommon
Imports System.Threading

#End Region ' Imports Statements

Namespace DX

    Partial Public Class cGraphicsDX

        ''' <summary>
        ''' Builds the axes gizmo from scratch on every call and draws it as 15 screen-space lines:
        ''' one shaft and four arrowhead barbs for each axis. The anchor and tip fields AxesCenter,
        ''' AxesCenterX, AxesCenterY and AxesCenterZ are left holding screen coordinates. The
        ''' function always returns True.
        ''' </summary>
        Private Function DrawScreenAxes() As Boolean
            'preserve
            Dim ncount As Integer = 0
            ' lineCount is passed to DrawPrimitives. The buffer gets lineCount * 2 + 1 vertices
            ' because index 0 is left unused and drawing starts at vertex 1.
            Dim lineCount As Integer = 15
            ' A new buffer is created on each call, so the one from the previous call is disposed
            ' first.
            If vbAxesLines IsNot Nothing Then vbAxesLines.Dispose()
            ' With the Transformed format, positions are already in screen pixels and carry an rhw
            ' value, so the device applies no world, view or projection transform to these
            ' vertices.
            vbAxesLines = New Direct3D.VertexBuffer(GetType(CustomVertex.TransformedColored), (lineCount * 2) + 1, m_D3DDev, Direct3D.Usage.None, Direct3D.VertexFormats.Diffuse Or Direct3D.VertexFormats.Transformed, Direct3D.Pool.Managed)
            ' Lock(0, 0) locks the whole buffer and returns an array that stays writable until
            ' Unlock is called.
            Dim verts() As CustomVertex.TransformedColored = vbAxesLines.Lock(0, 0)
            Dim color1 As System.Drawing.Color
            Dim color_argb As Integer
            Dim alpha As Integer = 200

            ' The anchor is a screen point 100 pixels from the left edge and 100 pixels above the
            ' bottom, at depth 0.5. For example, a target 600 pixels high gives (100, 500).
            ' Unproject turns this point into world space so the axes can be built along the true
            ' world directions.
            AxesCenter = New Vector3(100.0F, rTarget2.Height - 100, 0.5F)
            AxesCenter.Unproject(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World) 'centerpoint

            ' This point lies 100 pixels to the right of the anchor at the same depth. The world
            ' distance between the two points, xx, is how far 100 screen pixels reach at that
            ' depth, so the axes keep about the same on-screen size at any zoom.
            Dim nextPoint As Vector3 = New Vector3(200.0F, rTarget2.Height - 100, 0.5F)
            nextPoint.Unproject(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World) 'next point to find out how much to multiply
            Dim xx As Double

            xx = (AxesCenter - nextPoint).Length
            ' Each axis tip lies xx world units from the anchor along one world axis.
            AxesCenterX = New Vector3(AxesCenter.X + xx, AxesCenter.Y, AxesCenter.Z)
            AxesCenterY = New Vector3(AxesCenter.X, (AxesCenter.Y + xx), AxesCenter.Z)
            AxesCenterZ = New Vector3(AxesCenter.X, (AxesCenter.Y), (AxesCenter.Z + xx))

            ' Arrowhead barbs sit two thirds of the way along each shaft and are pushed ±xx/12
            ' along the two perpendicular axes. For example, with xx = 12 a barb lies 8 units
            ' along the axis and 1 unit off it.
            Dim AxesCenterXext1 As New Vector3(AxesCenter.X + 2 * xx / 3, AxesCenter.Y, AxesCenter.Z + xx / 12)
            Dim AxesCenterXext2 As New Vector3(AxesCenter.X + 2 * xx / 3, AxesCenter.Y, AxesCenter.Z - xx / 12)
            Dim AxesCenterXext3 As New Vector3(AxesCenter.X + 2 * xx / 3, AxesCenter.Y + xx / 12, AxesCenter.Z)
            Dim AxesCenterXext4 As New Vector3(AxesCenter.X + 2 * xx / 3, AxesCenter.Y - xx / 12, AxesCenter.Z)

            Dim AxesCenterYext1 As New Vector3(AxesCenter.X, AxesCenter.Y + 2 * xx / 3, AxesCenter.Z + xx / 12)
            Dim AxesCenterYext2 As New Vector3(AxesCenter.X, AxesCenter.Y + 2 * xx / 3, AxesCenter.Z - xx / 12)
            Dim AxesCenterYext3 As New Vector3(AxesCenter.X + xx / 12, AxesCenter.Y + 2 * xx / 3, AxesCenter.Z)
            Dim AxesCenterYext4 As New Vector3(AxesCenter.X - xx / 12, AxesCenter.Y + 2 * xx / 3, AxesCenter.Z)

            Dim AxesCenterZext1 As New Vector3(AxesCenter.X + xx / 12, AxesCenter.Y, AxesCenter.Z + 2 * xx / 3)
            Dim AxesCenterZext2 As New Vector3(AxesCenter.X - xx / 12, AxesCenter.Y, AxesCenter.Z + 2 * xx / 3)
            Dim AxesCenterZext3 As New Vector3(AxesCenter.X, AxesCenter.Y + xx / 12, AxesCenter.Z + 2 * xx / 3)
            Dim AxesCenterZext4 As New Vector3(AxesCenter.X, AxesCenter.Y - xx / 12, AxesCenter.Z + 2 * xx / 3)

            ' Tips and barbs are projected back to screen pixels so they can be stored as
            ' transformed vertices. Their on-screen directions show how the current view is
            ' turned.
            AxesCenterX.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            AxesCenterY.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            AxesCenterZ.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)

            AxesCenterXext1.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            AxesCenterXext2.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            AxesCenterXext3.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            AxesCenterXext4.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)

            AxesCenterYext1.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            AxesCenterYext2.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            AxesCenterYext3.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            AxesCenterYext4.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)

            AxesCenterZext1.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            AxesCenterZext2.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            AxesCenterZext3.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            AxesCenterZext4.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)


            ' Unproject overwrote AxesCenter with world coordinates, so it is reset to the screen
            ' anchor. This makes every shaft start exactly at that pixel.
            AxesCenter = New Vector3(100.0F, rTarget2.Height - 100, 0.5F)

            ncount = 0
            color1 = ConvertIntegerToColor(RGB(255, 0, 0), alpha)
            ' Red, Green and Blue from System.Drawing are fully opaque. color_argb is the value
            ' written into the vertices.
            color_argb = System.Drawing.Color.Red.ToArgb

            ' Each axis writes ten vertices that LineList reads as five pairs: anchor to tip, then
            ' each of the four barbs to tip. X fills indices 1–10, Y fills 11–20 and Z fills
            ' 21–30. Together they fill every slot of the 31-vertex buffer except index 0.
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenter.X, AxesCenter.Y, AxesCenter.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterX.X, AxesCenterX.Y, AxesCenterX.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterXext1.X, AxesCenterXext1.Y, AxesCenterXext1.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterX.X, AxesCenterX.Y, AxesCenterX.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterXext2.X, AxesCenterXext2.Y, AxesCenterXext2.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterX.X, AxesCenterX.Y, AxesCenterX.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterXext3.X, AxesCenterXext3.Y, AxesCenterXext3.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterX.X, AxesCenterX.Y, AxesCenterX.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterXext4.X, AxesCenterXext4.Y, AxesCenterXext4.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterX.X, AxesCenterX.Y, AxesCenterX.Z, 1.0F, color_argb)

            color1 = ConvertIntegerToColor(RGB(0, 255, 0), alpha)
            color_argb = System.Drawing.Color.Green.ToArgb
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenter.X, AxesCenter.Y, AxesCenter.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterY.X, AxesCenterY.Y, AxesCenterY.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterYext1.X, AxesCenterYext1.Y, AxesCenterYext1.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterY.X, AxesCenterY.Y, AxesCenterY.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterYext2.X, AxesCenterYext2.Y, AxesCenterYext2.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterY.X, AxesCenterY.Y, AxesCenterY.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterYext3.X, AxesCenterYext3.Y, AxesCenterYext3.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterY.X, AxesCenterY.Y, AxesCenterY.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterYext4.X, AxesCenterYext4.Y, AxesCenterYext4.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterY.X, AxesCenterY.Y, AxesCenterY.Z, 1.0F, color_argb)

            color1 = ConvertIntegerToColor(RGB(0, 0, 255), alpha)
            color_argb = System.Drawing.Color.Blue.ToArgb
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenter.X, AxesCenter.Y, AxesCenter.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterZ.X, AxesCenterZ.Y, AxesCenterZ.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterZext1.X, AxesCenterZext1.Y, AxesCenterZext1.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterZ.X, AxesCenterZ.Y, AxesCenterZ.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterZext2.X, AxesCenterZext2.Y, AxesCenterZext2.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterZ.X, AxesCenterZ.Y, AxesCenterZ.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterZext3.X, AxesCenterZext3.Y, AxesCenterZext3.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterZ.X, AxesCenterZ.Y, AxesCenterZ.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterZext4.X, AxesCenterZext4.Y, AxesCenterZext4.Z, 1.0F, color_argb)
            ncount += 1
            verts(ncount) = New CustomVertex.TransformedColored(AxesCenterZ.X, AxesCenterZ.Y, AxesCenterZ.Z, 1.0F, color_argb)

            ' The buffer must be unlocked before it is bound as a stream source and drawn.
            vbAxesLines.Unlock()

            'draw
            m_D3DDev.RenderState.Lighting = False

            m_D3DDev.SetStreamSource(0, vbAxesLines, 0)
            m_D3DDev.VertexFormat = Direct3D.VertexFormats.Diffuse Or Direct3D.VertexFormats.Transformed
            m_D3DDev.SetTexture(0, Nothing)
            m_D3DDev.RenderState.AlphaBlendEnable = True
            m_D3DDev.RenderState.AntiAliasedLineEnable = True
            ' Drawing starts at vertex 1, and 15 lines read 30 vertices, which matches the buffer
            ' size.
            m_D3DDev.DrawPrimitives(PrimitiveType.LineList, 1, lineCount)
            m_D3DDev.RenderState.AlphaBlendEnable = False
            m_D3DDev.RenderState.AntiAliasedLineEnable = False

            ' Lighting is set back to on rather than to whatever it was before, so code that runs
            ' afterwards finds it on.
            m_D3DDev.RenderState.Lighting = True

            Return True
        End Function
        ''' <summary>
        ''' Copies DXNumberTempTriangles triangles from the 2-D array DXTempTriangles into a new
        ''' vertex buffer and draws them with alpha blending. Returns False without drawing when the
        ''' count is zero, and True after drawing.
        ''' </summary>
        Private Function DrawTempTriangles() As Boolean
            'preserve
            Dim I As Integer
            Dim color1 As System.Drawing.Color
            Dim color2 As System.Drawing.Color
            Dim color3 As System.Drawing.Color
            Dim color_argb As Integer
            Dim color_argb2 As Integer
            Dim color_argb3 As Integer
            Dim i3DTrianglesUpdated As Integer
            Dim icount As Integer
            Dim alpha1 As Integer = 200

            Dim alpha2 As Integer = 200

            Dim alpha3 As Integer = 200
            i3DTrianglesUpdated = DXNumberTempTriangles

            ' With zero triangles, neither the buffer nor the device is touched.
            If i3DTrianglesUpdated = 0 Then
                DrawTempTriangles = False
                Return False
            End If

            ' The buffer holds three vertices per triangle plus the unused slot 0. For example, 4
            ' triangles need 13 vertices.
            vbTempTriangles = New Direct3D.VertexBuffer(GetType(CustomVertex.PositionNormalColored), (i3DTrianglesUpdated * 3) + 1, m_D3DDev, Direct3D.Usage.None, Direct3D.VertexFormats.Diffuse Or Direct3D.VertexFormats.Normal Or Direct3D.VertexFormats.Position, Direct3D.Pool.Managed)
            Dim verts() As CustomVertex.PositionNormalColored = vbTempTriangles.Lock(0, 0)

            icount = 0
            For I = 1 To i3DTrianglesUpdated
                ' a(0) is left unused so that a(j) matches row j of DXTempTriangles.
                Dim a(18) As Single

                For j As Integer = 1 To 18
                    a(j) = CSng(DXTempTriangles(j, I))
                Next j

                ' Each corner colour gets alpha 200 from ConvertIntegerToColor, so the triangles
                ' show partly transparent while blending is enabled.
                color1 = ConvertIntegerToColor(DXTempTriangles(19, I), alpha1)
                color_argb = color1.ToArgb

                color2 = ConvertIntegerToColor(DXTempTriangles(20, I), alpha2)
                color_argb2 = color2.ToArgb

                color3 = ConvertIntegerToColor(DXTempTriangles(21, I), alpha3)
                color_argb3 = color3.ToArgb

                ' Corners are written in order to slots 3I−2, 3I−1 and 3I, so icount ends at 3 ×
                ' the triangle count.
                icount = icount + 1
                verts(icount) = New CustomVertex.PositionNormalColored(a(1), a(2), a(3), a(10), a(11), a(12), color_argb)
                icount = icount + 1
                verts(icount) = New CustomVertex.PositionNormalColored(a(4), a(5), a(6), a(13), a(14), a(15), color_argb2)
                icount = icount + 1
                verts(icount) = New CustomVertex.PositionNormalColored(a(7), a(8), a(9), a(16), a(17), a(18), color_argb3)

            Next I

            vbTempTriangles.Unlock()

            'draw
            m_D3DDev.SetStreamSource(0, vbTempTriangles, 0)
            ' No world transform is set here, so the positions are placed by whatever world matrix
            ' the device currently holds.
            m_D3DDev.VertexFormat = Direct3D.VertexFormats.Diffuse Or Direct3D.VertexFormats.Normal Or Direct3D.VertexFormats.Position

            m_D3DDev.SetTexture(0, Nothing) 'texture

            m_D3DDev.RenderState.AlphaBlendEnable = True 'whether to obey alpha
            ' Draws all triangles starting at vertex 1, skipping slot 0.
            m_D3DDev.DrawPrimitives(PrimitiveType.TriangleList, 1, i3DTrianglesUpdated)
            m_D3DDev.RenderState.AlphaBlendEnable = False 'whether to obey alpha

            DrawTempTriangles = True

            Return DrawTempTriangles

        End Function

        Private Sub OneFramePlaneGridsRender(ByVal a1 As Matrix)
        End Sub

#Region "Graphics Objects"
        ''' <summary>
        ''' This subroutine gets all "alive" model iteratively and calls OneFrameOneGraphicsObjectRender each time
        ''' </summary>
        Private Sub OneFrameGraphicsObjectsRender(ByVal a1 As Matrix)
            ' Alive is checked only for top-level models. The recursion reaches the children of an
            ' alive model without checking their Alive flag.
            For Each gm As cGraphicsModel In m_GraphicsObjects.Models
                If gm.Alive Then
                    OneFrameOneGraphicsObjectRender(gm, a1)
                End If
            Next gm
        End Sub

        ''' <summary>
        ''' This subroutine draws in order of (Lines,Meshes,Triangles) system objects. Then calls itself passing the next graphics object as parameter.
        ''' </summary>
        ''' <param name="m">The graphics model (cGraphicsModel class)</param>
        Private Sub OneFrameOneGraphicsObjectRender(ByVal m As cGraphicsModel, ByVal a1 As Matrix)
            '===============================
            ' LINES
            '===============================
            If m_Effect1PassActive = False Then 'cEffect1 is made to render only Meshes and Triangles (and not lines)
                ' Lines are drawn with lighting off because their vertex format has no normal.
                ' They use the caller's world matrix a1.
                If m.Lines.Vertices.Count > 0 Then
                    m_D3DDev.RenderState.Lighting = False
                    m_D3DDev.SetStreamSource(0, m.Lines.VBLines, 0)
                    m_D3DDev.VertexFormat = Direct3D.VertexFormats.Diffuse Or Direct3D.VertexFormats.Position
                    m_D3DDev.Transform.World = a1
                    m_D3DDev.SetTexture(0, Nothing) 'texture
                    m_D3DDev.RenderState.AlphaBlendEnable = True
                    m_D3DDev.RenderState.PointSize = 1.0!
                    ' Every two vertices make one line. For example, 8 vertices give 4 lines.
                    ' Drawing starts at vertex 1, so VBLines is expected to leave slot 0 unused.
                    m_D3DDev.DrawPrimitives(PrimitiveType.LineList, 1, m.Lines.Vertices.Count / 2)

                    m_D3DDev.RenderState.AlphaBlendEnable = False
                    m_D3DDev.RenderState.Lighting = True
                End If
            End If

            '===============================
            ' MESHES
            '===============================
            If m.Meshes.Count > 0 Then

                ' With culling off, both faces of each mesh triangle are visible. This state stays
                ' set after the loop.
                m_D3DDev.RenderState.CullMode = Direct3D.Cull.None
                Dim aa As Integer
                Dim mesh As Direct3D.Mesh
                For aa = 0 To m.Meshes.Count - 1
                    mesh = m.Meshes(aa)

                    ' Meshes use the collection's own Matrix instead of a1, so every mesh in one
                    ' model shares that transform. The line and triangle branches set a1 again
                    ' before they draw.
                    m_D3DDev.Transform.World = m.Meshes.Matrix
                    MyEffectSettings()
                    m_D3DDev.SetTexture(0, Nothing)
                    m_D3DDev.Material = m.Meshes.Material

                    m_D3DDev.RenderState.AlphaBlendEnable = True
                    m_D3DDev.RenderState.AntiAliasedLineEnable = True
                    ' Standard alpha blending: the result is source × source alpha + destination ×
                    ' (1 − source alpha).
                    m_D3DDev.RenderState.SourceBlend = Blend.SourceAlpha
                    m_D3DDev.RenderState.DestinationBlend = Blend.InvSourceAlpha

                    ' The order of precedence is Effect1, then Shader2, then Shader1, then a plain
                    ' draw. When Effect1 is active but m_Effect1PassActive is off, no mesh is
                    ' drawn in this call.
                    If m_Effect1Active Then
                        If m_Effect1PassActive Then 'cEffect1 is made to render ONLY Meshes (and not lines and triangles)
                            Effect1.SetParameters(m_meshes.Material(aa), m_D3DDev, m_D3DDev.Transform.View, m_D3DDev.Transform.World, m_D3DDev.Transform.Projection, New Microsoft.DirectX.Vector3(1.0!, 1.0!, 1.0!), EyePosition)
                            Effect1.DrawMesh(m_D3DDev, mesh)
                        End If
                    ElseIf m_Shader2Active Then
                        ' The direction runs from the focus point to the eye. For example, eye
                        ' (10, 5, 0) and focus (0, 5, 0) give (10, 0, 0).
                        Dim v_Direction21 As Vector3 = New Vector3(m_Eye.X - m_Focus.X, m_Eye.Y - m_Focus.Y, m_Eye.Z - m_Focus.Z)

                        Shader2.ShaderInEffect(m_D3DDev, m_D3DDev.Transform.View, m_D3DDev.Transform.World, m_D3DDev.Transform.Projection, v_Direction21, m_Shader2Color)
                        ' Only subset 0 of each mesh is drawn. On the Shader2 path,
                        ' ShaderinEffect2 is called after this draw and receives the mesh itself.
                        mesh.DrawSubset(0)
                        Shader2.ShaderinEffect2(mesh, m_D3DDev, m_D3DDev.Transform.View, m_D3DDev.Transform.World, m_D3DDev.Transform.Projection, v_Direction21, m_Shader2Color)
                    ElseIf m_Shader1Active Then
                        Dim v_Direction2 As Vector3 = New Vector3(m_Eye.X - m_Focus.X, m_Eye.Y - m_Focus.Y, m_Eye.Z - m_Focus.Z)
                        Shader1.ShaderInEffect(m_D3DDev, m_D3DDev.Transform.View, m_D3DDev.Transform.World, m_D3DDev.Transform.Projection, v_Direction2, m_Shader1Color)
                        mesh.DrawSubset(0)
                    Else
                        mesh.DrawSubset(0)
                    End If 'm_Effect1Active

                    m_D3DDev.RenderState.AlphaBlendEnable = False
                    m_D3DDev.RenderState.AntiAliasedLineEnable = False
                Next aa
            End If

            '===============================
            ' TRIANGLES
            '===============================
            If m_Effect1PassActive = False AndAlso m.Triangles.Vertices.Count > 0 Then 'cEffect1 is made to render only Meshes and Triangles (and not lines)

                ' The textured path needs both the UseTexture flag and a texture object. Otherwise
                ' control falls through to the ordered or the plain untextured path.
                If m.Triangles.UseTexture And Not m.Triangles.Texture Is Nothing Then

                    ' Metallic parameters are set just before this draw and switched back just
                    ' after it, so later draws are not affected.
                    If m.Triangles.UseTextureMetalicEfect Then
                        SetMetallicTextureParameters()
                    End If

                    m_D3DDev.SetStreamSource(0, m.Triangles.VBTriangles, 0)
                    ' This format has a position, a normal and one texture coordinate but no
                    ' diffuse colour. VBTriangles must use this layout whenever UseTexture is set.
                    m_D3DDev.VertexFormat = Direct3D.VertexFormats.Position Or Direct3D.VertexFormats.Normal Or Direct3D.VertexFormats.Texture1
                    m_D3DDev.Transform.World = a1

                    m_D3DDev.SetTexture(0, m.Triangles.Texture)

                    If m_Shader2Active Then
                        Dim v_Direction21 As Vector3 = New Vector3(m_Eye.X - m_Focus.X, m_Eye.Y - m_Focus.Y, m_Eye.Z - m_Focus.Z)
                        Shader2.ShaderInEffect(m_D3DDev, m_D3DDev.Transform.View, m_D3DDev.Transform.World, m_D3DDev.Transform.Projection, v_Direction21, m_Shader2Color)
                    ElseIf m_Shader1Active Then
                        Dim v_Direction2 As Vector3 = New Vector3(m_Eye.X - m_Focus.X, m_Eye.Y - m_Focus.Y, m_Eye.Z - m_Focus.Z)
                        Shader1.ShaderInEffect(m_D3DDev, m_D3DDev.Transform.View, m_D3DDev.Transform.World, m_D3DDev.Transform.Projection, v_Direction2, m_Shader1Color)
                    End If

                    m_D3DDev.RenderState.AlphaBlendEnable = True
                    ' Every three vertices make one triangle, drawn in a single call from vertex
                    ' 1.
                    m_D3DDev.DrawPrimitives(PrimitiveType.TriangleList, 1, m.Triangles.Vertices.Count / 3)
                    m_D3DDev.RenderState.AlphaBlendEnable = False

                    If m.Triangles.UseTextureMetalicEfect Then
                        SetNonMetallicTexturePamateters()
                    End If

                ElseIf m.Triangles.OrderTriangles Then
                    Dim II As Integer
                    Dim nrT As Integer = m.Triangles.Vertices.Count / 3
                    ' SetTriangleOrder takes the eye position and returns 1-based triangle
                    ' numbers. Each triangle is then drawn in its own call in that order, so
                    ' blended triangles are combined in that sequence. No shader is applied on
                    ' this path.
                    Dim OrderedTriangles() As Integer = m.Triangles.SetTriangleOrder(m_Eye)

                    m_D3DDev.SetStreamSource(0, m.Triangles.VBTriangles, 0)
                    m_D3DDev.VertexFormat = Direct3D.VertexFormats.Diffuse Or Direct3D.VertexFormats.Normal Or Direct3D.VertexFormats.Position
                    m_D3DDev.Transform.World = a1
                    m_D3DDev.SetTexture(0, Nothing)

                    m_D3DDev.RenderState.AlphaBlendEnable = True
                    For II = 1 To nrT
                        ' Triangle k takes vertices (k−1)×3+1 through (k−1)×3+3. For example, k =
                        ' 4 starts at vertex 10.
                        m_D3DDev.DrawPrimitives(PrimitiveType.TriangleList, (OrderedTriangles(II) - 1) * 3 + 1, 1)
                    Next II

                    ' Both depth-bias states are set to zero once the ordered draw finishes.
                    m_D3DDev.RenderState.SlopeScaleDepthBias = 0.0F
                    m_D3DDev.RenderState.DepthBias = 0.0F
                    m_D3DDev.RenderState.AlphaBlendEnable = False
                Else
                    ' The default path draws all triangles with per-vertex colours and normals in
                    ' one call, using the active shader if any.
                    m_D3DDev.SetStreamSource(0, m.Triangles.VBTriangles, 0)

                    m_D3DDev.VertexFormat = Direct3D.VertexFormats.Diffuse Or Direct3D.VertexFormats.Normal Or Direct3D.VertexFormats.Position
                    m_D3DDev.Transform.World = a1

                    m_D3DDev.SetTexture(0, Nothing) 'texture

                    If m_Shader2Active Then
                        Dim v_Direction21 As Vector3 = New Vector3(m_Eye.X - m_Focus.X, m_Eye.Y - m_Focus.Y, m_Eye.Z - m_Focus.Z)
                        Shader2.ShaderInEffect(m_D3DDev, m_D3DDev.Transform.View, m_D3DDev.Transform.World, m_D3DDev.Transform.Projection, v_Direction21, m_Shader2Color)
                    ElseIf m_Shader1Active Then
                        Dim v_Direction2 As Vector3 = New Vector3(m_Eye.X - m_Focus.X, m_Eye.Y - m_Focus.Y, m_Eye.Z - m_Focus.Z)
                        Shader1.ShaderInEffect(m_D3DDev, m_D3DDev.Transform.View, m_D3DDev.Transform.World, m_D3DDev.Transform.Projection, v_Direction2, m_Shader1Color)
                    End If

                    m_D3DDev.RenderState.AlphaBlendEnable = True 'whether to obey alpha
                    m_D3DDev.DrawPrimitives(PrimitiveType.TriangleList, 1, m.Triangles.Vertices.Count / 3)
                    m_D3DDev.RenderState.AlphaBlendEnable = False 'whether to obey alpha
                End If
            End If

            '======================================
            ' DRAW CHILDREN GRAPHICS OBJECTS
            '======================================
            For Each gm As cGraphicsModel In m.GraphicsObjects.Models
                ' Each child is drawn after its parent's own geometry and receives the same a1.
                ' Alive is not checked here, so the whole subtree is drawn.
                OneFrameOneGraphicsObjectRender(gm, a1)
            Next gm
        End Sub

        ''' <summary>
        ''' This subroutine draws each gm.Triangles. It is similar to OneFrameOneGraphicsObjectRender but first sets a new Grey Colored Material for D3DDev.
        ''' Doesn't draw any text (labels, frame element axes).
        ''' </summary>
        ''' <param name="m">The graphics model (cGraphicsModel class)</param>
        Private Sub OneFrameOneGraphicsObjectRenderMouseHover(ByVal m As cGraphicsModel, ByVal a1 As Matrix)

            ' An opaque mid-grey (128, 128, 128) is used for ambient, diffuse, specular and
            ' emissive alike. It is set once at the top and again for each mesh.
            Dim GreyMaterial As New Direct3D.Material
            GreyMaterial.Ambient = System.Drawing.Color.FromArgb(255, 128, 128, 128)
            GreyMaterial.Diffuse = System.Drawing.Color.FromArgb(255, 128, 128, 128)
            GreyMaterial.Specular = System.Drawing.Color.FromArgb(255, 128, 128, 128)
            GreyMaterial.Emissive = System.Drawing.Color.FromArgb(255, 128, 128, 128)
            m_D3DDev.Material = GreyMaterial


            '===============================
            ' LINES
            '===============================
            If m.Lines.Vertices.Count > 0 Then
                m_D3DDev.RenderState.Lighting = False
                m_D3DDev.SetStreamSource(0, m.Lines.VBLines, 0)
                m_D3DDev.VertexFormat = Direct3D.VertexFormats.Diffuse Or Direct3D.VertexFormats.Position
                m_D3DDev.Transform.World = a1
                m_D3DDev.SetTexture(0, Nothing) 'texture
                ' Hover lines are drawn without switching alpha blending on, and lighting is
                ' switched back on afterwards.
                m_D3DDev.DrawPrimitives(PrimitiveType.LineList, 1, m.Lines.Vertices.Count / 2)

                m_D3DDev.RenderState.Lighting = True
            End If

            '===============================
            ' MESHES
            '===============================
            If m.Meshes.Count > 0 Then
                ' Meshes are drawn without culling and with the grey material. No effect or shader
                ' is applied, only a plain subset-0 draw.
                m_D3DDev.RenderState.CullMode = Direct3D.Cull.None
                Dim aa As Integer
                For aa = 0 To m.Meshes.Count - 1
                    Dim mesh As Mesh = m.Meshes(aa)

                    m_D3DDev.Transform.World = m.Meshes.Matrix
                    m_D3DDev.SetTexture(0, Nothing)
                    m_D3DDev.Material = GreyMaterial

                    m_D3DDev.RenderState.AntiAliasedLineEnable = True
                    mesh.DrawSubset(0)

                    m_D3DDev.RenderState.AlphaBlendEnable = False
                Next aa
            End If

            '===============================
            ' TRIANGLES
            '===============================
            If m.Triangles.Vertices.Count > 0 Then
                m_D3DDev.SetStreamSource(0, m.Triangles.VBTriangles, 0)

                m_D3DDev.VertexFormat = Direct3D.VertexFormats.Diffuse Or Direct3D.VertexFormats.Normal Or Direct3D.VertexFormats.Position
                m_D3DDev.Transform.World = a1

                m_D3DDev.SetTexture(0, Nothing) 'texture

                ' Hover triangles always take the plain colour-and-normal path. No texture,
                ' ordering or shader is used.
                m_D3DDev.DrawPrimitives(PrimitiveType.TriangleList, 1, m.Triangles.Vertices.Count / 3)
            End If

            '======================================
            ' DRAW CHILDREN GRAPHICS OBJECTS
            '======================================
            For Each gm As cGraphicsModel In m.GraphicsObjects.Models
                ' Children are drawn with the same grey treatment and the same a1.
                OneFrameOneGraphicsObjectRenderMouseHover(gm, a1)
            Next gm

            ' The mesh branch, in this model or any child, leaves the mesh Matrix on the device,
            ' so a1 is set back on it at the end.
            m_D3DDev.Transform.World = a1
        End Sub

        ''' <summary>
        ''' Iterates through current graphics objects and draws their texts, then their symbols.
        ''' </summary>
        Private Sub DrawGraphicsObjectsText()
            '===============================
            ' TEXT (ALL)
            '===============================
            'draw system objects
            For Each gm As cGraphicsModel In m_GraphicsObjects.Models
                ' Two separate loops make all models' text draw before any model's symbol, so
                ' symbols end up on top. Neither loop checks Alive.
                DrawOneGraphicsObjectText(gm)
            Next gm
            For Each gm As cGraphicsModel In m_GraphicsObjects.Models
                DrawOneGraphicsObjectSymbol(gm)
            Next gm

        End Sub
#End Region ' Graphics Objects

    End Class

End Namespace
