Option Strict Off
Option Explicit On

Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Math
Namespace DX
Partial Public Class cGraphicsDX

    'stereoscopic 3d variables

    ' meshes data, used to store imported meshes

    'when it is false, graphics engine is ready for initialization
    ' when it is true, graphics engine will not add any 3d object to  buffer
    ' or change any of created graphics data
    'vertex shader
    ' if it is chosen, this flag must be true
    ' diffuse color for toon shader


    ' if it is chosen, this flag must be true


    'pixel shader

    ''' <summary>
    ''' TestCooperativeLevel throws DeviceLostException while the device cannot yet be reset, and
    ''' DeviceNotResetException once it can.
    ''' </summary>
    Private Sub AttemptRecovery()
        Try
            m_D3DDev.TestCooperativeLevel()
        Catch e As DeviceLostException
            ' if the device is lost and cannot be reset yet, then
            ' return and try again later
            Exit Sub
        Catch e As DeviceNotResetException
            ' if the device was lost and now we can reset it then
            ' do so and carry on'
            Try
                ' Reset reuses the device's current presentation parameters.
                Call m_D3DDev. _
                            Reset(New Direct3D. _
                            PresentParameters() { _
                            m_D3DDev.PresentationParameters})
                ' deviceLost is cleared only after Reset succeeds. If Reset fails again, the flag
                ' stays set and the next call retries.
                deviceLost = False
            Catch e2 As DeviceLostException
                ' this must be handled
                ' if it does not suceed the first time
            End Try
        End Try
    End Sub
    Private Sub OneFrameRenderStereo()
        Dim dist As Double
        Dim wd2 As Double
        Dim aspect As Double
        Dim fov As Double
        Dim nearplane As Double
        Dim farplane As Double
        Dim ndfl As Double
        Dim ratio As Double
        Dim eyesep As Double
        Dim focallength As Double

        ' Clear the back buffer.
        m_D3DDev.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Color.White, 1.0F, 0)

        dist = Math.Sqrt(Math.Pow(m_Eye.X - m_Focus.X, 2) + Math.Pow(m_Eye.Y - m_Focus.Y, 2) + Math.Pow(m_Eye.Z - m_Focus.Z, 2))

        ' Keeping the distance at least 1 keeps ndfl = nearplane / dist at most 1 and avoids
        ' division by zero when the eye sits on the focus.
        dist = Math.Max(1.0, dist)
        dist = dist

        'Get aspect of the graphics area
        aspect = rTarget2.Width / rTarget2.Height
        ' Half of a 75 degree field of view, in radians. With nearplane 1, wd2 = tan(37.5°) ≈
        ' 0.767.
        fov = (75 / 2) * Math.PI / 180 ' Field of View
        nearplane = 1
        farplane = Math.Max(1000000, m_StructureSize.GetDiagonal)

        wd2 = nearplane * Math.Tan(fov)
        ndfl = nearplane / dist
        ratio = 0.1
        eyesep = 0.1
        focallength = (dist)

        m_D3DDev.RenderState.AlphaBlendEnable = True
        m_D3DDev.RenderState.AlphaBlendOperation = BlendOperation.Add
        m_D3DDev.RenderState.AlphaDestinationBlend = Blend.InvSourceAlpha
        m_D3DDev.RenderState.AlphaSourceBlend = Blend.SourceColor
        m_D3DDev.RenderState.BlendOperation = BlendOperation.Add
        m_D3DDev.RenderState.AlphaTestEnable = True
        m_D3DDev.RenderState.SourceBlend = Blend.SourceAlpha
        m_D3DDev.RenderState.DestinationBlend = Blend.InvSourceAlpha
        m_D3DDev.RenderState.ZBufferEnable = True
        m_D3DDev.RenderState.ZBufferFunction = Compare.LessEqual
        m_D3DDev.RenderState.ZBufferWriteEnable = True

        'begin scene
        m_D3DDev.BeginScene()
        'now this part will be called to set proper rendering state
        m_D3DDev.RenderState.SourceBlend = Blend.SourceAlpha
        m_D3DDev.RenderState.DestinationBlend = Blend.InvSourceAlpha

        ' aspect is passed as ChangeViewForOneEye's ratio argument, so the frustum width follows
        ' the window shape.
        ChangeViewForOneEye("CENTER", aspect, wd2, ndfl, eyesep, nearplane, farplane)

        'Now We have matrix, we can render
        OneFrameRenderLayer()
        ' Lighting is set up after the center pass, and light 1 is switched off for both eye
        ' passes.
        DoLighting()
        m_D3DDev.Lights(1).Enabled = False
        m_D3DDev.RenderState.AlphaBlendEnable = True
        m_D3DDev.RenderState.BlendOperation = BlendOperation.Add
        ' The result is source × factor + destination × (1 − factor), so each eye pass adds half
        ' its colour only into the channels its blend factor selects.
        m_D3DDev.RenderState.SourceBlend = Blend.BlendFactor
        m_D3DDev.RenderState.DestinationBlend = Blend.InvBlendFactor

        ChangeViewForOneEye("RIGHT", aspect, wd2, ndfl, eyesep, nearplane, farplane)
        OneFrameRenderLayer()

        ChangeViewForOneEye("LEFT", aspect, wd2, ndfl, eyesep, nearplane, farplane)
        OneFrameRenderLayer()

        m_D3DDev.RenderState.ZBufferFunction = Compare.LessEqual
        Dim mat As New Direct3D.Material()
        mat.Ambient = Color.FromArgb(255, 128, 128, 128)
        mat.Diffuse = Color.FromArgb(255, 128, 128, 128)
        mat.Specular = Color.FromArgb(255, 128, 128, 128)

        Dim id As Microsoft.DirectX.Matrix
        id = Matrix.Identity

        m_D3DDev.Material = mat

        m_D3DDev.Transform.World = id
        ' These copies are taken after the LEFT pass, the last one to set the view and projection.
        matw = m_D3DDev.Transform.World
        matv = m_D3DDev.Transform.View
        matp = m_D3DDev.Transform.Projection

        m_D3DDev.RenderState.AlphaBlendEnable = False
        m_D3DDev.EndScene()
        PresentDevice()
    End Sub
    Private Sub ChangeViewForOneEye(ByVal LeftOrRight As String, ByVal ratio As Double, ByVal wd2 As Double, ByVal ndfl As Double, ByVal eyesep As Double, ByVal near As Double, ByVal far As Double)
        Dim left As Double
        Dim right As Double
        Dim topp As Double
        Dim bottom As Double

        Dim Right2 As Microsoft.DirectX.Vector3
        Dim lookdir As Microsoft.DirectX.Vector3
        Dim zAxis As Microsoft.DirectX.Vector3

        Dim viewMatrix As Microsoft.DirectX.Matrix
        Dim projectionMatrix As Microsoft.DirectX.Matrix


        ' Calculate the appropriate viewing frustum
        lookdir = New Microsoft.DirectX.Vector3(m_Focus.X - m_Eye.X, m_Focus.Y - m_Eye.Y, m_Focus.Z - m_Eye.Z)
        zAxis = New Microsoft.DirectX.Vector3(0, 0, 1)
        ' The right vector is perpendicular to the view direction and the Z axis. When the view
        ' direction is parallel to Z, that cross product is zero, so the Y axis is used instead,
        ' as GetCameraVector does for the views that look down Z.
        Right2 = Microsoft.DirectX.Vector3.Cross(lookdir, zAxis)
        If Right2.Length = 0 Then Right2 = Microsoft.DirectX.Vector3.Cross(lookdir, New Microsoft.DirectX.Vector3(0, 1, 0))
        'calculate the unit Right vector
        Right2.Normalize()

        ' Each eye is offset by half the separation, 0.05 with eyesep 0.1. Eye and focus move
        ' together, so both view directions stay parallel.
        Right2.X = Right2.X * eyesep / 2
        Right2.Y = Right2.Y * eyesep / 2
        Right2.Z = Right2.Z * eyesep / 2

        ' Comparison is exact; any string other than "RIGHT" or "LEFT" gives the center view.
        If (LeftOrRight = "RIGHT") Then          'right
            m_D3DDev.RenderState.BlendFactor = Color.FromArgb(255, 0, 128, 128)
            ' Convergence comes from shifting the frustum instead. With dist 10, ndfl is 0.1 and
            ' the shift is 0.5 × 0.1 × 0.1 = 0.005 at the near plane. With aspect 1.5, left ≈
            ' −1.151 before the shift.
            left = -ratio * wd2 - 0.5 * eyesep * ndfl - m_DX
            right = ratio * wd2 - 0.5 * eyesep * ndfl - m_DX
            topp = wd2 + m_DY
            bottom = -wd2 + m_DY
            viewMatrix = LookAt(m_Eye.X + Right2.X, m_Eye.Y + Right2.Y, m_Eye.Z + Right2.Z, m_Focus.X + Right2.X, m_Focus.Y + Right2.Y, m_Focus.Z + Right2.Z)
        ElseIf (LeftOrRight = "LEFT") Then    'left
            m_D3DDev.RenderState.BlendFactor = Color.FromArgb(255, 128, 0, 0)
            left = -ratio * wd2 + 0.5 * eyesep * ndfl - m_DX
            right = ratio * wd2 + 0.5 * eyesep * ndfl - m_DX
            topp = wd2 + m_DY
            bottom = -wd2 + m_DY
            viewMatrix = LookAt(m_Eye.X - Right2.X, m_Eye.Y - Right2.Y, m_Eye.Z - Right2.Z, m_Focus.X - Right2.X, m_Focus.Y - Right2.Y, m_Focus.Z - Right2.Z)
        Else    ' center (mono)
            m_D3DDev.RenderState.BlendFactor = Color.FromArgb(255, 0, 0, 0)
            ' does not seem to work
            m_D3DDev.RenderState.AmbientColor = Color.FromArgb(255, 128, 128, 128).ToArgb
            left = -ratio * wd2 - m_DX
            right = ratio * wd2 - m_DX
            topp = wd2 + m_DY
            bottom = -wd2 + m_DY
            viewMatrix = LookAt(m_Eye.X, m_Eye.Y, m_Eye.Z, m_Focus.X, m_Focus.Y, m_Focus.Z)
        End If

        ' Set the projection matrix

        If (m_OrthoView = ViewType.Tplane) Then
            ' Orthographic view uses the same off-center bounds, so the m_DX and m_DY pan applies
            ' in both modes.
            projectionMatrix = Matrix.OrthoOffCenterRH(left, right, bottom, topp, CSng(near), CSng(far))
        Else
            projectionMatrix = Matrix.PerspectiveOffCenterRH(left, right, bottom, topp, CSng(near), CSng(far))
        End If
        ChangeProjection(projectionMatrix)

        ' Set the view matrix
        ChangeView(viewMatrix)

    End Sub
    Private Sub OneFrameRenderLayer()

        Dim id As Microsoft.DirectX.Matrix
        id = Matrix.Identity()
        If (DxShowRebarTexture = True) Then
            If (DXShowRebarMetallicTexture = True) Then SetMetallicTextureParameters()
            ' The rebar arrays are 1-based. vbRebarTriangle and NumberRebarTriangles must reach at
            ' least UBound(Rebar).
            For i = 1 To UBound(Rebar)
                m_D3DDev.SetStreamSource(0, vbRebarTriangle(i), 0)
                m_D3DDev.VertexFormat = Direct3D.VertexFormats.Normal Or Direct3D.VertexFormats.Position Or Direct3D.VertexFormats.Texture1
                m_D3DDev.Transform.World = id
                m_D3DDev.SetTexture(0, texRebar)
                ' Blending is enabled for each draw and disabled after it, so later drawing starts
                ' with blending off.
                m_D3DDev.RenderState.AlphaBlendEnable = True
                ' Start vertex 1 means vertex 0 of each buffer is never drawn.
                m_D3DDev.DrawPrimitives(Direct3D.PrimitiveType.TriangleList, 1, NumberRebarTriangles(i))
                m_D3DDev.RenderState.AlphaBlendEnable = False
            Next
            ' This restores the texture parameters changed above, so the concrete pass starts from
            ' non-metallic settings.
            If (DXShowRebarMetallicTexture = True) Then SetNonMetallicTexturePamateters()
        Else
            For i = 1 To UBound(Rebar)
                m_D3DDev.SetStreamSource(0, vbRebarTriangle(i), 0)
                m_D3DDev.VertexFormat = Direct3D.VertexFormats.Normal Or Direct3D.VertexFormats.Position Or Direct3D.VertexFormats.Diffuse
                m_D3DDev.Transform.World = id
                m_D3DDev.SetTexture(0, Nothing)
                m_D3DDev.RenderState.AlphaBlendEnable = True
                m_D3DDev.DrawPrimitives(Direct3D.PrimitiveType.TriangleList, 1, NumberRebarTriangles(i))
                m_D3DDev.RenderState.AlphaBlendEnable = False
            Next
        End If

        If (DxShowConcreteTexture = True) Then
            If (DXShowConcreteMetallicTexture = True) Then
                SetMetallicTextureParameters()
            End If
            'draw safe Traiangles
            m_D3DDev.SetStreamSource(0, vbSAFETriangle, 0)
            m_D3DDev.VertexFormat = Direct3D.VertexFormats.Normal Or Direct3D.VertexFormats.Position Or Direct3D.VertexFormats.Texture1
            m_D3DDev.Transform.World = id
            m_D3DDev.SetTexture(0, texConcrete)
            m_D3DDev.RenderState.AlphaBlendEnable = True
            ' NumberSafeTriangles is treated as a vertex count. The division yields a Double that
            ' is rounded on conversion, for example 10 / 3 → 3.
            m_D3DDev.DrawPrimitives(Direct3D.PrimitiveType.TriangleList, 1, NumberSafeTriangles / 3)
            m_D3DDev.RenderState.AlphaBlendEnable = False
            If (DXShowConcreteMetallicTexture = True) Then SetNonMetallicTexturePamateters()
        Else
            'draw safe Traiangles
            m_D3DDev.SetStreamSource(0, vbSAFETriangle, 0)
            m_D3DDev.VertexFormat = Direct3D.VertexFormats.Normal Or Direct3D.VertexFormats.Position Or Direct3D.VertexFormats.Diffuse
            m_D3DDev.Transform.World = id
            m_D3DDev.SetTexture(0, Nothing)
            m_D3DDev.RenderState.AlphaBlendEnable = True
            m_D3DDev.DrawPrimitives(Direct3D.PrimitiveType.TriangleList, 1, NumberSafeTriangles / 3)
            m_D3DDev.RenderState.AlphaBlendEnable = False
        End If
    End Sub
    Private Sub OneFrameMeshesRender()
        ' depending on the effect, various drawing technique is used
        m_D3DDev.RenderState.CullMode = Cull.None
        Dim i = 0

        For Each mesh As Direct3D.Mesh In m_meshes.Data
            m_D3DDev.Transform.World = m_meshes.Matrix(i)

            MyEffectSettings()

            ' Effect1 takes priority over both vertex shaders. Meshes are only drawn while pass 0
            ' is open in oneFrameRender, so the second Render call leaves effect meshes undrawn.
            If m_Effect1Active Then
                If m_Effect1PassActive Then
                    ' The light shines from the focus back toward the eye, so lit faces are the
                    ' ones facing the viewer.
                    Dim dirToLight As New Microsoft.DirectX.Vector3(m_Eye.X - m_Focus.X, m_Eye.Y - m_Focus.Y, m_Eye.Z - m_Focus.Z)
                    Effect1.SetParameters(m_meshes.Material(i), m_D3DDev, m_D3DDev.Transform.View, m_D3DDev.Transform.World, m_D3DDev.Transform.Projection, dirToLight, m_Eye)
                    Effect1.DrawMesh(m_D3DDev, mesh)
                End If
                ' Every branch advances i, keeping it aligned with m_meshes.Matrix and
                ' m_meshes.Material, which are indexed in the same order as m_meshes.Data.
                i = i + 1


            ElseIf m_Shader2Active Then
                Dim dirToLight As New Microsoft.DirectX.Vector3(m_Eye.X - m_Focus.X, m_Eye.Y - m_Focus.Y, m_Eye.Z - m_Focus.Z)
                ' Diffuse is a System.Drawing.Color, so these components are bytes from 0 to 255,
                ' not 0 to 1. W is 0.
                Dim LigColor As New Microsoft.DirectX.Vector4(m_meshes.Material(i).Diffuse.R, m_meshes.Material(i).Diffuse.G, m_meshes.Material(i).Diffuse.B, 0.0F)
                Shader2.ShaderInEffect(m_D3DDev, m_D3DDev.Transform.View, m_D3DDev.Transform.World, m_D3DDev.Transform.Projection, dirToLight, LigColor)
                m_D3DDev.Material = m_meshes.Material(i)
                ' Only subset 0 of each mesh is drawn. ShaderinEffect2 runs after this draw.
                mesh.DrawSubset(0)
                Shader2.ShaderinEffect2(mesh, m_D3DDev, m_D3DDev.Transform.View, m_D3DDev.Transform.World, m_D3DDev.Transform.Projection, dirToLight, LigColor)
                i = i + 1
            ElseIf m_Shader1Active Then
                ' uses 3 pass technique
                Dim dirToLight As New Microsoft.DirectX.Vector3(m_Eye.X - m_Focus.X, m_Eye.Y - m_Focus.Y, m_Eye.Z - m_Focus.Z)
                Dim LigColor As New Microsoft.DirectX.Vector4(m_meshes.Material(i).Diffuse.R, m_meshes.Material(i).Diffuse.G, m_meshes.Material(i).Diffuse.B, 0.0F)
                Shader1.ShaderInEffect(m_D3DDev, m_D3DDev.Transform.View, m_D3DDev.Transform.World, m_D3DDev.Transform.Projection, dirToLight, m_Shader1Color)
                m_D3DDev.Material = m_meshes.Material(i)
                mesh.DrawSubset(0)
                i = i + 1
            Else
                m_D3DDev.Material = m_meshes.Material(i)
                mesh.DrawSubset(0)
                i = i + 1
            End If

        Next

    End Sub
    Public Sub oneFrameRender()

        ' A disabled engine returns before the initialization check, so it never throws here.
        If (m_Enabled = False) Then Exit Sub

        If (m_InitOkay = False) Then
            Throw New System.Exception("cannot render frame: engine was not properly initialized")
        End If

        If m_D3DDev Is Nothing Then Exit Sub

        If DxStereoScene = True Then
            Call OneFrameRenderStereo()
            Exit Sub
        End If

        ' Stereo takes precedence over edge detection, and edge detection needs pixel shader
        ' support.
        If PixelShaderSupported And DXEdgeDetection Then
            Call OneFrameRenderPostEffect()
            Exit Sub
        End If
        ' Clear the back buffer.
        If DoVolumeShadowMap = True Then
            ' The stencil is cleared only when shadow volumes will write to it.
            m_D3DDev.Clear(ClearFlags.Target Or ClearFlags.ZBuffer Or ClearFlags.Stencil, m_BackGroundColor, 1.0F, 0)
        Else
            m_D3DDev.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, m_BackGroundColor, 1.0F, 0)
        End If
        ' Begin the scene.
        m_D3DDev.BeginScene()

        If m_Effect1Active Then
            'effect can uses several pass
            'figure 1 pass at this stage
            m_Effect1PassActive = True
            Effect1.BeginPass(0)
            Render()
            Effect1.EndPass()
            Effect1.[End]()
            m_Effect1PassActive = False
        End If

        Render()

        If DoVolumeShadowMap = True Then
            RenderShadow()
            m_D3DDev.RenderState.CullMode = Cull.None
            DrawShadow()
        End If

        'End the scene.
        m_D3DDev.EndScene()

        ' Render to the screen.
        'This is using 3d graphics and rastire sources not GDI
        PresentDevice()
    End Sub
    Private Function Render() As Boolean
        'this Render function will only render the 3d objects
        Dim i As Integer

        'reset the world transform
        Dim id As Microsoft.DirectX.Matrix
        id = Matrix.Identity
        'Matrix encapsulates a 4 x 4 matrix used for transformations.
        'the matrix(4x4) used to transform vertices and represents a translation, rotation, or sacling effect
        'has its own constructors and proerties such as identity matrix(itentity matrix)
        'Its a 4x4 matrix where all the elements in the diagonal are ones and all the other elements are zeros 
        'The identity matrix plays the same role as 1 when you multiply numbers, which means that when it's used in a multiplication,
        'the result is an identical matrix. Whatever input you give it, you get back.

        m_D3DDev.Transform.World = id

        DoLighting()

        m_D3DDev.Material = MainMaterial

        m_D3DDev.RenderState.ZBufferWriteEnable = True

        If (m_GraphicsObjects.Models.Count > 0) Then
            OneFrameGraphicsObjectsRender(id)
        End If

        If (MouseHoverEnabled = True) Then
            ' The hover index is 1-based and 0 means nothing is hovered. A stale index raises an
            ' exception, which is swallowed so the frame still completes.
            If (MouseHoverModelIndex > 0) Then
                Try
                    Dim model As cGraphicsModel
                    model = m_GraphicsObjects.Models(MouseHoverModelIndex - 1)
                    OneFrameOneGraphicsObjectRenderMouseHover(model, id)
                Catch e As Exception

                End Try

            End If

        End If

        m_D3DDev.Material = MainMaterial
        m_D3DDev.Transform.World = id


        ' set world transformation to identity matrix, because matrices
        ' read from file includes transformation data
        OneFrameMeshesRender()

        ' Meshes leave the last mesh's world matrix set, so identity is restored before the grids.
        m_D3DDev.Transform.World = id
        'draw plane grids
        OneFramePlaneGridsRender(id)

        DrawTempTriangles()
        If (Me.DrawWin = True) Then
            ' draw a window box line
            Dim MAXLINES = 4
            Dim XX1(MAXLINES) As Double
            Dim YY1(MAXLINES) As Double
            Dim ZZ1(MAXLINES) As Double

            Dim XX2(MAXLINES) As Double
            Dim YY2(MAXLINES) As Double
            Dim ZZ2(MAXLINES) As Double

            Dim Br(MAXLINES) As Integer

            ' The four edges trace the rectangle (X1,Y1) → (X1,Y2) → (X2,Y2) → (X2,Y1) → (X1,Y1)
            ' at Z = 0. The box is drawn opaque, while selection lines use alpha 128.
            XX1(1) = WinX1
            YY1(1) = WinY1
            ZZ1(1) = 0
            XX2(1) = WinX1
            YY2(1) = WinY2
            ZZ2(1) = 0

            XX1(2) = WinX1
            YY1(2) = WinY2
            ZZ1(2) = 0
            XX2(2) = WinX2
            YY2(2) = WinY2
            ZZ2(2) = 0

            XX1(3) = WinX2
            YY1(3) = WinY2
            ZZ1(3) = 0
            XX2(3) = WinX2
            YY2(3) = WinY1
            ZZ2(3) = 0

            XX1(4) = WinX2
            YY1(4) = WinY1
            ZZ1(4) = 0
            XX2(4) = WinX1
            YY2(4) = WinY1
            ZZ2(4) = 0
            DrawWindowBoxLine(MAXLINES, XX1, YY1, ZZ1, XX2, YY2, ZZ2, WinClr, 255)
            Br(1) = WindowClr
        ElseIf (Me.DrawLineSelection = True) Then
            ' draw a selection line
            Dim MAXLINES = 1
            Dim XX1(MAXLINES) As Double
            Dim YY1(MAXLINES) As Double
            Dim ZZ1(MAXLINES) As Double

            Dim XX2(MAXLINES) As Double
            Dim YY2(MAXLINES) As Double
            Dim ZZ2(MAXLINES) As Double

            Dim Br(MAXLINES) As Integer

            XX1(1) = WinX1
            YY1(1) = WinY1
            ZZ1(1) = 0
            XX2(1) = WinX2
            YY2(1) = WinY2
            ZZ2(1) = 0
            DrawWindowBoxLine(MAXLINES, XX1, YY1, ZZ1, XX2, YY2, ZZ2, WinClr, 128)
        ElseIf (Me.DrawPolyLineSelection = True) Then
            ' draw a selection polyline up to the current point
            If MouseDownList.Count <> 0 Then
                Dim MAXLINES = MouseDownList.Count + 1
                Dim XX1(MAXLINES) As Double
                Dim YY1(MAXLINES) As Double
                Dim ZZ1(MAXLINES) As Double

                Dim XX2(MAXLINES) As Double
                Dim YY2(MAXLINES) As Double
                Dim ZZ2(MAXLINES) As Double

                Dim Br(MAXLINES) As Integer

                ' Segments are stored 1-based, each joining click i-1 to click i. With a single
                ' click this loop does not run and only the cursor segments are filled.
                For i = 1 To MouseDownList.Count - 1
                    XX1(i) = MouseDownList(i - 1).X
                    YY1(i) = MouseDownList(i - 1).Y
                    ZZ1(i) = 0
                    XX2(i) = MouseDownList(i).X
                    YY2(i) = MouseDownList(i).Y
                    ZZ2(i) = 0
                Next

                ' MouseDownList(MAXLINES - 2) is the last click, and this final slot is the
                ' rubber-band segment from it to the cursor (WinX2, WinY2). With 3 clicks,
                ' MAXLINES is 4: slots 1 and 2 join the clicks and slot 4 reaches the cursor.
                XX1(MAXLINES) = MouseDownList(MAXLINES - 2).X
                YY1(MAXLINES) = MouseDownList(MAXLINES - 2).Y
                ZZ1(MAXLINES) = 0
                XX2(MAXLINES) = WinX2
                YY2(MAXLINES) = WinY2
                ZZ2(MAXLINES) = 0
                DrawWindowBoxLine(MAXLINES, XX1, YY1, ZZ1, XX2, YY2, ZZ2, WinClr, 128)
            End If
        ElseIf (Me.DrawPolygonSelection = True) Then
            ' draw a selection polygon closed through the current point
            If MouseDownList.Count <> 0 Then
                Dim MAXLINES = MouseDownList.Count + 2
                Dim XX1(MAXLINES) As Double
                Dim YY1(MAXLINES) As Double
                Dim ZZ1(MAXLINES) As Double

                Dim XX2(MAXLINES) As Double
                Dim YY2(MAXLINES) As Double
                Dim ZZ2(MAXLINES) As Double

                Dim Br(MAXLINES) As Integer

                For i = 1 To MouseDownList.Count - 1
                    XX1(i) = MouseDownList(i - 1).X
                    YY1(i) = MouseDownList(i - 1).Y
                    ZZ1(i) = 0
                    XX2(i) = MouseDownList(i).X
                    YY2(i) = MouseDownList(i).Y
                    ZZ2(i) = 0
                Next

                ' MouseDownList(MAXLINES - 3) is the last click. With 3 clicks, MAXLINES is 5:
                ' slot 4 runs from click 2 to the cursor and slot 5 runs from click 0 to the
                ' cursor, which closes the polygon.
                XX1(MAXLINES - 1) = MouseDownList(MAXLINES - 3).X
                YY1(MAXLINES - 1) = MouseDownList(MAXLINES - 3).Y
                ZZ1(MAXLINES - 1) = 0
                XX2(MAXLINES - 1) = WinX2
                YY2(MAXLINES - 1) = WinY2
                ZZ2(MAXLINES - 1) = 0

                XX1(MAXLINES) = MouseDownList(0).X
                YY1(MAXLINES) = MouseDownList(0).Y
                ZZ1(MAXLINES) = 0
                XX2(MAXLINES) = WinX2
                YY2(MAXLINES) = WinY2
                ZZ2(MAXLINES) = 0
                DrawWindowBoxLine(MAXLINES, XX1, YY1, ZZ1, XX2, YY2, ZZ2, WinClr, 128)
            End If
        End If

        DrawBlinkerLines()
        DrawTempLines()
        DrawSelection()
        DrawSnapLines()
        If m_ShowScreenAxes = True Then DrawScreenAxes()
        ' Text is drawn inside the sprite batch after all line overlays, so labels sit on top.
        StartSprite()
        TSprite.Flush()
        DrawTempTexts()
        If m_ShowScreenAxes = True Then DrawScreenAxesTexts()
        DrawGraphicsObjectsText()
        EndSprite()

        m_D3DDev.RenderState.ZBufferFunction = Compare.LessEqual
        m_D3DDev.VertexFormat = Direct3D.VertexFormats.Diffuse Or Direct3D.VertexFormats.Position

        id = Matrix.Identity

        ' World is left at identity so the stored matw matches what later callers see.
        m_D3DDev.Transform.World = id
        matw = m_D3DDev.Transform.World
        matv = m_D3DDev.Transform.View
        matp = m_D3DDev.Transform.Projection
        Return True
    End Function
End Class
End Namespace
