' Configures a Direct3D device: it creates the device, picks a multisample type, loads
' texture-stage state for metallic or plain surfaces, sets the fixed-function lights, builds world
' and projection matrices, and renders one frame through an edge-detection effect. The class
' fields are the shared state: m_D3DDev, m_Eye and m_Focus, m_OrthoView, MainLights, the render
' targets target1 to target3 with depth surface TargetZ, and the saved back buffer, depth surface
' and viewport. createDevice must run before any other member, because all of them write to
' m_D3DDev. In OneFrameRenderPostEffect, Render draws the scene and DoLighting then resets the
' lights, and each effect pass reads the targets the pass before it wrote.
Option Explicit On
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX
Imports System.Drawing


Namespace DX
Partial Public Class cGraphicsDX

#Region " D3D Support "

    ''' <summary>
    ''' Sets texture stage 0 so the texture reads like a reflection map. Coordinates come from the
    ''' camera-space reflection vector, and SelectArg1 on the texture colour ignores the vertex
    ''' diffuse colour.
    ''' </summary>
    Public Sub SetMetallicTextureParameters()
        Dim vOffset As Vector4

        'Textures
        m_D3DDev.SetTextureStageState(0, TextureStageStates.TextureTransform, TextureTransform.Count2)
        ' The SetTextureStageState values for TextureTransform and ColorArgument1 are overwritten
        ' by the TextureState assignments below. The values set later are the ones in effect.
        m_D3DDev.SetTextureStageState(0, TextureStageStates.TextureCoordinateIndex, CInt(TextureCoordinateIndex.CameraSpaceReflectionVector))
        m_D3DDev.SetTextureStageState(0, TextureStageStates.ColorArgument1, TextureArgument.Diffuse)
        'Texture address modes

        m_D3DDev.SamplerState(0).MinFilter = TextureFilter.Linear
        m_D3DDev.SamplerState(0).MagFilter = TextureFilter.Linear
        ' U and W clamp so the reflection lookup does not repeat across the texture edge, while V
        ' wraps.
        m_D3DDev.SamplerState(0).AddressU = TextureAddress.Clamp
        m_D3DDev.SamplerState(0).AddressV = TextureAddress.Wrap
        m_D3DDev.SamplerState(0).AddressW = TextureAddress.Clamp
        m_D3DDev.TextureState(0).ColorOperation = TextureOperation.SelectArg1
        m_D3DDev.TextureState(0).ColorArgument1 = TextureArgument.TextureColor
        m_D3DDev.TextureState(0).TextureCoordinateIndex = TextureCoordinateIndex.CameraSpaceReflectionVector
        m_D3DDev.TextureState(0).TextureTransform = TextureTransform.Disable

        vOffset.X = 0
        vOffset.Y = 0
        vOffset.Z = 0
        vOffset.W = 0
        ' Zeroes vertex shader constant register 20. The non-metallic setup writes the same zero,
        ' so changing between the two modes leaves that register unchanged.
        m_D3DDev.SetVertexShaderConstant(20, vOffset)


    End Sub

    ''' <summary>
    ''' Sets texture stage 0 for ordinary surfaces. The vertex's own texture coordinates are used
    ''' unchanged, every address mode wraps, and the output is the diffuse colour plus the texture
    ''' colour.
    ''' </summary>
    Public Sub SetNonMetallicTexturePamateters()
        Dim vOffset As Vector4

        'Textures
        m_D3DDev.SetTextureStageState(0, TextureStageStates.TextureTransform, TextureTransform.Count2)
        m_D3DDev.SetTextureStageState(0, TextureStageStates.TextureCoordinateIndex, TextureCoordinateIndex.CameraSpaceReflectionVector)
        m_D3DDev.SetTextureStageState(0, TextureStageStates.ColorArgument1, TextureArgument.Diffuse)
        'Texture address modes

        m_D3DDev.SamplerState(0).MinFilter = TextureFilter.Linear
        m_D3DDev.SamplerState(0).MagFilter = TextureFilter.Linear
        m_D3DDev.SamplerState(0).AddressU = TextureAddress.Wrap
        m_D3DDev.SamplerState(0).AddressV = TextureAddress.Wrap
        m_D3DDev.SamplerState(0).AddressW = TextureAddress.Wrap
        m_D3DDev.TextureState(0).ColorArgument1 = TextureArgument.Diffuse
        m_D3DDev.TextureState(0).ColorArgument2 = TextureArgument.TextureColor
        ' Add sums the two arguments per channel, so a white diffuse colour saturates the result
        ' to white.
        m_D3DDev.TextureState(0).ColorOperation = TextureOperation.Add
        m_D3DDev.TextureState(0).TextureCoordinateIndex = TextureCoordinateIndex.PassThru
        m_D3DDev.TextureState(0).TextureTransform = TextureTransform.Disable

        vOffset.X = 0
        vOffset.Y = 0
        vOffset.Z = 0
        vOffset.W = 0
        m_D3DDev.SetVertexShaderConstant(20, vOffset)
    End Sub


    ''' <summary>
    ''' Rebuilds lights 0 to 4 from MainLights and the camera. One directional light points from the
    ''' eye toward the focus. A point light at the eye is optional, and a pair of opposite lights
    ''' along Z is added in the 3D theta view. The world matrix is reset to identity as a side
    ''' effect.
    ''' </summary>
    Public Sub DoLighting()

        Dim myMat As Matrix

        myMat = Matrix.Identity

        'force focus for spotlight

        Dim v1 As New Vector3(-(m_Eye.X - m_Focus.X), -(m_Eye.Y - m_Focus.Y), -(m_Eye.Z - m_Focus.Z))
        Dim leng As Single = v1.Length
        ' v1 runs from eye to focus. Its length is stored in leng before normalising. Example: eye
        ' (0,0,10) and focus (0,0,0) give v1 (0,0,-1) with leng 10.
        v1.Normalize()

        m_D3DDev.Transform.World = myMat

        'direction is set inside the program
        m_D3DDev.RenderState.Lighting = True

        'set light properties


        Dim l As Int32 = 0

        ' Lights 0-3 are first disabled and reloaded from MainLights, and light 4 is disabled.
        ' The blocks below then re-enable only the ones the current view needs.
        l = 0
        ' Each light is disabled before being reloaded, so a light the blocks below do not turn
        ' back on stays off. Light 0 is reloaded here but is never re-enabled in this method.
        m_D3DDev.Lights(l).Enabled = False
        m_D3DDev.Lights(l).Type = MainLights(l).LightType
        m_D3DDev.Lights(l).Ambient = MainLights(l).Ambient
        m_D3DDev.Lights(l).Diffuse = MainLights(l).Diffuse
        m_D3DDev.Lights(l).Specular = MainLights(l).Specular
        m_D3DDev.Lights(l).Direction = MainLights(l).Direction

        l = 1
        m_D3DDev.Lights(l).Enabled = False
        m_D3DDev.Lights(l).Type = MainLights(l).LightType
        m_D3DDev.Lights(l).Ambient = MainLights(l).Ambient
        m_D3DDev.Lights(l).Diffuse = MainLights(l).Diffuse
        m_D3DDev.Lights(l).Specular = MainLights(l).Specular
        m_D3DDev.Lights(l).Direction = MainLights(l).Direction

        ' Lights 2 and 3 take position, range, cone and attenuation values from MainLights,
        ' whereas lights 0 and 1 take only a direction.
        l = 2
        m_D3DDev.Lights(l).Enabled = False
        m_D3DDev.Lights(l).Type = MainLights(l).LightType
        m_D3DDev.Lights(l).Diffuse = MainLights(l).Diffuse
        m_D3DDev.Lights(l).Specular = MainLights(l).Specular
        m_D3DDev.Lights(l).Ambient = MainLights(l).Ambient
        m_D3DDev.Lights(l).Position = MainLights(l).Position
        m_D3DDev.Lights(l).Range = MainLights(l).Range
        m_D3DDev.Lights(l).InnerConeAngle = MainLights(l).InnerConeAngle
        m_D3DDev.Lights(l).OuterConeAngle = MainLights(l).OuterConeAngle
        m_D3DDev.Lights(l).Falloff = MainLights(l).Falloff
        m_D3DDev.Lights(l).Attenuation0 = MainLights(l).Attenuation0

        l = 3
        m_D3DDev.Lights(l).Enabled = False
        m_D3DDev.Lights(l).Type = MainLights(l).LightType
        m_D3DDev.Lights(l).Diffuse = MainLights(l).Diffuse
        m_D3DDev.Lights(l).Specular = MainLights(l).Specular
        m_D3DDev.Lights(l).Ambient = MainLights(l).Ambient
        m_D3DDev.Lights(l).Position = MainLights(l).Position
        m_D3DDev.Lights(l).Range = MainLights(l).Range
        m_D3DDev.Lights(l).InnerConeAngle = MainLights(l).InnerConeAngle
        m_D3DDev.Lights(l).OuterConeAngle = MainLights(l).OuterConeAngle
        m_D3DDev.Lights(l).Falloff = MainLights(l).Falloff
        m_D3DDev.Lights(l).Attenuation0 = MainLights(l).Attenuation0

        l = 4
        m_D3DDev.Lights(l).Enabled = False

        ' Light 1 is always on. It is a directional light shining along the view direction, so the
        ' faces toward the camera are lit.
        l = 1
        m_D3DDev.Lights(l).Enabled = True
        m_D3DDev.Lights(l).Type = LightType.Directional
        If m_OrthoView <> 0 Then
            ' 50*255/100 is 127.5, which becomes 128 when converted to an Integer, giving
            ' mid-grey. This branch runs whenever m_OrthoView is not zero.
            m_D3DDev.Lights(l).Ambient = Color.FromArgb(255, 50 * 255 / 100, 50 * 255 / 100, 50 * 255 / 100)
            m_D3DDev.Lights(l).Diffuse = Color.FromArgb(255, 50 * 255 / 100, 50 * 255 / 100, 50 * 255 / 100)
            m_D3DDev.Lights(l).Specular = Color.FromArgb(255, 50 * 255 / 100, 50 * 255 / 100, 50 * 255 / 100)
            m_D3DDev.Lights(l).Direction = v1

        Else
            ' When m_OrthoView is zero, the ambient term is 25*255/100 = 63.75, rounded to 64, for
            ' red and green and 128 for blue, which gives a bluish ambient light.
            m_D3DDev.Lights(l).Ambient = Color.FromArgb(255, 25 * 255 / 100, 25 * 255 / 100, 50 * 255 / 100)
            m_D3DDev.Lights(l).Diffuse = Color.FromArgb(255, 50 * 255 / 100, 50 * 255 / 100, 50 * 255 / 100)
            m_D3DDev.Lights(l).Specular = Color.FromArgb(255, 50 * 255 / 100, 50 * 255 / 100, 50 * 255 / 100)
            m_D3DDev.Lights(l).Direction = v1
        End If

        If AddLightBetweenEyeAndFocus Then

            'l= 2 second light
            l = 2
            m_D3DDev.Lights(l).Enabled = True
            m_D3DDev.Lights(l).Type = LightType.Point
            m_D3DDev.Lights(l).Position = New Vector3(m_Eye.X, m_Eye.Y, m_Eye.Z)
            ' The range is twice the structure's diagonal. Example: a diagonal of 10 gives a range
            ' of 20.
            m_D3DDev.Lights(l).Range = m_StructureSize.GetDiagonal * 2
            m_D3DDev.Lights(l).Direction = v1
            m_D3DDev.Lights(l).InnerConeAngle = CSng(Math.PI / 6)
            m_D3DDev.Lights(l).OuterConeAngle = CSng(Math.PI / 3)
            m_D3DDev.Lights(l).Falloff = (1)
            m_D3DDev.Lights(l).Attenuation0 = 1

            'force the minimum value of the light
            If m_D3DDev.Lights(l).Range < leng * 1.1 Then
                ' The range is kept at least 10% beyond the eye-to-focus distance so the light
                ' still reaches the focus. Example: leng 25 raises a range of 20 to 27.5.
                m_D3DDev.Lights(l).Range = leng * 1.1
            End If
        End If

        ' Only in the 3D theta view are lights 3 and 4 enabled. They shine in opposite directions
        ' along Z, so both sides of the structure are lit.
        If m_OrthoView = viewEnum.eViewTheta3DView Then
            'l= 3
            l = 3
            m_D3DDev.Lights(l).Enabled = True
            m_D3DDev.Lights(l).Type = LightType.Directional
            m_D3DDev.Lights(l).Ambient = Color.FromArgb(255, 25 * 255 / 100, 25 * 255 / 100, 50 * 255 / 100)
            m_D3DDev.Lights(l).Diffuse = Color.FromArgb(255, 50 * 255 / 100, 50 * 255 / 100, 50 * 255 / 100)
            m_D3DDev.Lights(l).Specular = Color.FromArgb(255, 50 * 255 / 100, 50 * 255 / 100, 50 * 255 / 100)
            m_D3DDev.Lights(l).Direction = New Vector3(0, 0, 1)

            l = 4
            m_D3DDev.Lights(l).Enabled = True
            m_D3DDev.Lights(l).Type = LightType.Directional
            m_D3DDev.Lights(l).Ambient = Color.FromArgb(255, 25 * 255 / 100, 25 * 255 / 100, 50 * 255 / 100)
            m_D3DDev.Lights(l).Diffuse = Color.FromArgb(255, 50 * 255 / 100, 50 * 255 / 100, 50 * 255 / 100)
            m_D3DDev.Lights(l).Specular = Color.FromArgb(255, 50 * 255 / 100, 50 * 255 / 100, 50 * 255 / 100)
            m_D3DDev.Lights(l).Direction = New Vector3(0, 0, -1)

        End If

    End Sub

    ''' <summary>
    ''' Sends the combined world-view-projection matrix and the world matrix to the effect, and
    ''' returns True. Returns False without touching the effect unless both edge detection and pixel
    ''' shader support are on.
    ''' </summary>
    Private Function MyEffectSettings() As Boolean


        If DXEdgeDetection And PixelShaderSupported Then
            Dim myMat As Matrix
            myMat = Matrix.Identity

            ' myMat ends up as a copy of the device's current world matrix. The identity assigned
            ' above is overwritten.
            myMat = m_D3DDev.Transform.World

            'Transformation matrix
            myEffect.SetValue(h_transformH, m_D3DDev.Transform.World * _
                                            m_D3DDev.Transform.View * _
                                            m_D3DDev.Transform.Projection)

            'World matrix
            myEffect.SetValue(h_worldH, myMat)

            ' CommitChanges sends the values set above to the effect even while a pass is already
            ' active.
            myEffect.CommitChanges()

            Return True
        Else

            Return False

        End If


    End Function
    ''' <summary>
    ''' Renders one frame in four effect passes. Pass 0 draws the scene into target1 for colour and
    ''' target2 for depth. Pass 1 runs over target1 into target3, then over target2 into target1.
    ''' Pass 2 merges target3 and target1 onto the back buffer, and the frame is presented.
    ''' </summary>
    Public Sub OneFrameRenderPostEffect()

        Dim myMat As Matrix
        myMat = Matrix.Identity

        'For the AA
        oldBackBuffer = m_D3DDev.GetBackBuffer(0, 0, BackBufferType.Mono)
        'For the depth
        oldDepthBuffer = m_D3DDev.DepthStencilSurface
        'for the viewport
        oldViewport = m_D3DDev.Viewport

        m_D3DDev.RenderState.AntiAliasedLineEnable = True
        ' Begin is matched by the single End after the last pass, so every pass below runs inside
        ' one effect session.
        myEffect.Begin(0)

        'Set render target and depth-stencil
        oldViewport = m_D3DDev.Viewport
        m_D3DDev.SetRenderTarget(0, target1.GetSurfaceLevel(0))
        ' With several render targets bound, the shader writes colour to slot 0 and depth data to
        ' slot 1 in the same draw. Slots 2 and 3 are explicitly unbound.
        m_D3DDev.SetRenderTarget(1, target2.GetSurfaceLevel(0)) 'for the depth
        m_D3DDev.SetRenderTarget(2, Nothing)
        m_D3DDev.SetRenderTarget(3, Nothing)
        m_D3DDev.DepthStencilSurface = TargetZ
        ' myViewport is sized to the target control in InitializeDevicePostEffect. It is applied
        ' here so the offscreen targets are drawn at that size.
        m_D3DDev.Viewport = myViewport

        m_D3DDev.BeginScene()
        ' The scene targets are cleared to white so empty space reads as background during the
        ' edge test. The later passes clear to black.
        m_D3DDev.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Color.White.ToArgb(), 1, 0)


        'Get World matrix
        Dim worldMatrix As Matrix = m_D3DDev.Transform.World
        Dim cameraPosition As Vector4
        cameraPosition.X = (m_Eye.X)
        cameraPosition.Y = (m_Eye.Y)
        cameraPosition.Z = (m_Eye.Z)
        ' W = 1 marks the camera vector as a position, not a direction, when the shader uses it.
        cameraPosition.w = (1.0)
        'Pass the radial distance to the shader:
        Dim distanceFromCamera As Single
        ' This is the straight-line eye-to-focus distance. Example: eye (3,4,0) and focus (0,0,0)
        ' give 5.
        distanceFromCamera = CSng(System.Math.Sqrt((m_Eye.X - m_Focus.X) ^ 2 + (m_Eye.Y - m_Focus.Y) ^ 2 + (m_Eye.Z - m_Focus.Z) ^ 2))
        'Draw scene to assign buffer

        'Send transformation matrcs
        myEffect.SetValue(h_transformH, m_D3DDev.Transform.World * _
                                        m_D3DDev.Transform.View * _
                                        m_D3DDev.Transform.Projection)
        myEffect.SetValue(h_worldH, worldMatrix)
        myEffect.SetValue(h_cameraH, cameraPosition)
        myEffect.SetValue(h_distanceH, distanceFromCamera)
        myEffect.CommitChanges()

        'Always begin pass 1 for building the render targets
        myEffect.BeginPass(0)

        Dim MatScale As Matrix
        MatScale = Matrix.Identity


        ' The scene vertices carry a position, a normal and a diffuse colour, matching the vertex
        ' format set next.
        m_D3DDev.SetStreamSource(0, vbSAFETriangle, 0)

        m_D3DDev.VertexFormat = VertexFormats.Position Or VertexFormats.Normal Or VertexFormats.Diffuse

        '--- light up the volumes
        m_D3DDev.Transform.World = MatScale

        m_D3DDev.SetTexture(0, Nothing)

        m_D3DDev.RenderState.AlphaBlendEnable = True
        ' Alpha blending is enabled only while the volumes are drawn and is turned off straight
        ' after, so the screen-space passes are drawn without blending.
        Render() '+ render volumes
        m_D3DDev.RenderState.AlphaBlendEnable = False

        'Restore Light Definitions not for lines or points
        DoLighting()

        myEffect.EndPass()
        m_D3DDev.EndScene()

        'Restore previous render and depth target
        m_D3DDev.Viewport = oldViewport
        ' Every pass ends by rebinding the saved back buffer and depth surface and clearing slots
        ' 1 to 3, so the next pass starts from a known binding.
        m_D3DDev.SetRenderTarget(0, oldBackBuffer)
        m_D3DDev.SetRenderTarget(1, Nothing)
        m_D3DDev.SetRenderTarget(2, Nothing)
        m_D3DDev.SetRenderTarget(3, Nothing)
        m_D3DDev.DepthStencilSurface = oldDepthBuffer

        'When doing faked A2C on 2xAA or higher: Neighbor test both depth and orientation 
        oldViewport = m_D3DDev.Viewport

        ' target3 receives the discontinuity result from target1. It is kept until the final pass
        ' combines it with the second result.
        m_D3DDev.SetRenderTarget(0, target3.GetSurfaceLevel(0))
        m_D3DDev.SetRenderTarget(1, Nothing)
        m_D3DDev.SetRenderTarget(2, Nothing)
        m_D3DDev.SetRenderTarget(3, Nothing)
        m_D3DDev.DepthStencilSurface = TargetZ
        m_D3DDev.Viewport = myViewport


        m_D3DDev.BeginScene()

        m_D3DDev.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Color.Black.ToArgb, 1, 0)

        'Input Render target1, output render target3

        'Set textures and draw screen-to-screen to perform the smoothing techniques
        'Perform neighbor test'

        myEffect.SetValue(h_texture1H, target1)
        myEffect.CommitChanges()
        'Detects Discontinuities (EDGE_LINES)
        myEffect.BeginPass(1)
        ' quad is drawn with the current pass; its geometry comes from LoadGeometry.
        quad.DrawSubset(0)
        myEffect.EndPass()

        m_D3DDev.EndScene()

        'Restore previous render and depth target
        m_D3DDev.Viewport = oldViewport
        m_D3DDev.SetRenderTarget(0, oldBackBuffer)
        m_D3DDev.SetRenderTarget(1, Nothing)
        m_D3DDev.SetRenderTarget(2, Nothing)
        m_D3DDev.SetRenderTarget(3, Nothing)
        m_D3DDev.DepthStencilSurface = oldDepthBuffer

        'Input Render target2, output render target1
        oldViewport = m_D3DDev.Viewport

        ' target1 is reused as the output here. This is safe only because the previous pass has
        ' already read its scene colour into target3. Swapping these two steps would lose that
        ' data.
        m_D3DDev.SetRenderTarget(0, target1.GetSurfaceLevel(0))
        m_D3DDev.SetRenderTarget(1, Nothing)
        m_D3DDev.SetRenderTarget(2, Nothing)
        m_D3DDev.SetRenderTarget(3, Nothing)
        m_D3DDev.DepthStencilSurface = TargetZ
        m_D3DDev.Viewport = myViewport

        m_D3DDev.BeginScene()

        m_D3DDev.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Color.Black.ToArgb, 1, 0)

        myEffect.SetValue(h_texture1H, target2)
        myEffect.CommitChanges()
        myEffect.BeginPass(1)
        quad.DrawSubset(0)
        myEffect.EndPass()

        m_D3DDev.EndScene()

        'Restore previous render and depth target
        m_D3DDev.Viewport = oldViewport
        m_D3DDev.SetRenderTarget(0, oldBackBuffer)
        m_D3DDev.SetRenderTarget(1, Nothing)
        m_D3DDev.SetRenderTarget(2, Nothing)
        m_D3DDev.SetRenderTarget(3, Nothing)
        m_D3DDev.DepthStencilSurface = oldDepthBuffer

        ' Clear is called before BeginScene. It clears the back buffer to transparent black
        ' together with its depth buffer.
        m_D3DDev.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, 0, 1, 0)
        m_D3DDev.BeginScene()

        ' for the 'clean look' on the edges
        myEffect.SetValue(h_texture1H, target3)
        ' Values set before BeginPass are applied when the pass begins, so no CommitChanges is
        ' needed here.
        myEffect.SetValue(h_texture2H, target1) ' first neighbor
        myEffect.BeginPass(2)
        quad.DrawSubset(0)
        myEffect.EndPass()
        myEffect.End()



        m_D3DDev.EndScene()


        ' Presents the back buffer that pass 2 wrote.
        PresentDevice()

    End Sub

    ''' <summary>
    ''' Replaces the view matrix only. Projection and world are left as they are.
    ''' </summary>
    Public Sub ChangeView(ByVal inMatrix As Matrix)

        m_D3DDev.Transform.View = inMatrix


    End Sub


    ''' <summary>
    ''' Builds a world matrix in one step: each rotation row is scaled by the matching scale factor,
    ''' and the translation is placed in the fourth row. Angles are in radians. Example: all angles
    ''' 0 and scales (2,3,4) give a diagonal of 2, 3, 4 and a translation of (posX, posY, posZ).
    ''' </summary>
    Public Sub moveObj(ByVal scalaX As Single, ByVal scalaY As Single, ByVal scalaZ As Single, ByVal angleX As Single, ByVal angleY As Single, ByVal angleZ As Single, ByVal posX As Single, ByVal posY As Single, ByVal posZ As Single)
        Dim cosX As Single
        Dim cosY As Single
        Dim cosZ As Single
        Dim sinX As Single
        Dim sinY As Single
        Dim sinZ As Single

        cosX = Math.Cos(angleX)
        cosY = Math.Cos(angleY)
        cosZ = Math.Cos(angleZ)

        sinX = Math.Sin(angleX)

        sinY = Math.Sin(angleY)


        sinZ = Math.Sin(angleZ)
        ' A new Matrix starts as all zeros, so M14, M24 and M34 stay 0. M44 is set to 1 below,
        ' which keeps the transform affine.
        Dim mat As New Matrix

        ' The upper 3x3 block is the product of the X, Y and Z rotations, with row 1 multiplied by
        ' scalaX, row 2 by scalaY and row 3 by scalaZ.
        mat.M11 = scalaX * cosY * cosZ
        mat.M12 = scalaX * cosY * sinZ
        mat.M13 = -(scalaX * sinY)
        mat.M21 = -(scalaY * cosX * sinZ) + (scalaY * sinX * sinY * cosZ)
        mat.M22 = (scalaY * cosX * cosZ) + (scalaY * sinX * sinY * sinZ)
        mat.M23 = scalaY * sinX * cosY
        mat.M31 = scalaZ * sinX * sinZ + scalaZ * cosX * sinY * cosZ
        mat.M32 = -(scalaZ * sinX * cosZ) + scalaZ * cosX * sinY * sinZ
        mat.M33 = scalaZ * cosX * cosY
        mat.M41 = posX
        mat.M42 = posY
        mat.M43 = posZ
        mat.M44 = 1


        m_D3DDev.SetTransform(TransformType.World, mat)

    End Sub

    ''' <summary>
    ''' Requires pixel shader 2.0 or later and returns False before creating anything if the card
    ''' lacks it. Otherwise it creates the device, records the viewport and the default back buffer
    ''' and depth surface, and sets the view, perspective projection and an identity world. The win
    ''' argument is not read.
    ''' </summary>
    Private Function InitializeDevicePostEffect(ByVal Target As System.Windows.Forms.Control, ByRef win As PresentParameters) As Boolean
        'Reject if not at least version 2.0 
        If Manager.GetDeviceCaps(0, DeviceType.Hardware).PixelShaderVersion.Major < 2 Then
            MsgBox("Graphics card does not support pixel shader version 2.0.")
            Return False
        End If

        ' createDevice receives 0 for width and height together with the control handle.
        createDevice(0, 0, 32, Target.Handle(), True)

        myViewport.MaxZ = 1.0

        myViewport.Width = Target.Width
        myViewport.Height = Target.Height

        'Save old back and depth buffer
        oldBackBuffer = m_D3DDev.GetBackBuffer(0, 0, BackBufferType.Mono)
        ' These saved surfaces are what OneFrameRenderPostEffect rebinds between passes.
        oldDepthBuffer = m_D3DDev.DepthStencilSurface

        'Create fx
        CreateEffect()

        'Create and initialize geometry
        LoadGeometry()

        'Setup the View and Projection matricies
        m_D3DDev.Transform.View = LookAt(m_Eye, m_Focus)
        Dim mFov As Double = Math.PI / 4

        'perspective for mPartitions
        Dim myh As Single
        Dim mzoom2 As Single
        ' With a 45° field of view, 1/tan(22.5°) gives a zoom of about 2.414.
        mzoom2 = CSng(1 / Math.Tan(mFov / 2))
        ' myh scales the zoom by the height-to-width ratio. Example: 800x600 gives myh of about
        ' 1.811. The next line multiplies by the inverse ratio, so mzoom2 returns to about 2.414.
        myh = mzoom2 * Target.Height / Target.Width
        mzoom2 = CSng(myh * Target.Width / Target.Height)

        'With frustrum = 2*width and height
        Dim frustumLeft As Single
        Dim frustumRight As Single
        Dim frustumTop As Single
        Dim frustumBottom As Single


        ' Example for 800x600: left/right ±0.552 and top/bottom ±0.414. Their ratio is 4:3,
        ' matching the control's aspect.
        frustumLeft = CSng(-1.0 / myh)
        frustumRight = CSng(1.0 / myh)
        frustumTop = CSng(1.0 / mzoom2)
        frustumBottom = -CSng(1.0 / mzoom2)

        Dim nearDist As Single
        Dim farDist As Single
        ' nearDist is handed to GetSuitableEyeDistanceFromFocus and then used as the near plane,
        ' while the returned value becomes the far plane.
        farDist = GetSuitableEyeDistanceFromFocus(nearDist)

        m_D3DDev.Transform.Projection = Matrix.PerspectiveOffCenterRH(frustumLeft, frustumRight, frustumBottom, frustumTop, nearDist, farDist)

        'Set to identity matrix
        m_D3DDev.Transform.World = Matrix.Identity

        Dim myStringFormat As Drawing.StringFormat = New Drawing.StringFormat()
        myStringFormat.Alignment = StringAlignment.Center
        myStringFormat.LineAlignment = StringAlignment.Center

        ' Stores the tick count as the starting time for frame timing.
        lastFrameUpdate = Environment.TickCount


        Return True
    End Function

    Private Sub CreateEffect()
        'No effects for static geometry


    End Sub

    Private Sub CreateEffect2()
        'No effects for static geometry

    End Sub



    ''' <summary>
    ''' Creates a windowed hardware device on adapter 0 with software vertex processing. The size,
    ''' depth and windowed arguments are not read. Lighting starts off, and the initial left-handed
    ''' view and projection are placeholders that later projection code replaces.
    ''' </summary>
    Public Sub createDevice(ByVal width As Integer, _
                            ByVal heigth As Integer, _
                            ByVal bpp As Integer, _
                            ByVal fhWnd As IntPtr, _
                            ByVal windowed As Boolean)


        deviceSetting.BackBufferCount = 1
        deviceSetting.Windowed = True
        deviceSetting.BackBufferFormat = Format.A8R8G8B8 'D3DFORMAT_A8R8G8B8
        deviceSetting.EnableAutoDepthStencil = True
        ' D24S8 gives 24 bits of depth and 8 bits of stencil for the automatic depth buffer.
        deviceSetting.AutoDepthStencilFormat = DepthFormat.D24S8
        ' Interval One waits for vertical retrace on each Present. Discard leaves back buffer
        ' contents undefined after presenting.
        deviceSetting.PresentationInterval = PresentInterval.One
        deviceSetting.SwapEffect = SwapEffect.Discard

        'Create a new D3D device
        m_D3DDev = New Device(0, DeviceType.Hardware, fhWnd, CreateFlags.SoftwareVertexProcessing, deviceSetting)

        m_D3DDev.RenderState.Lighting = False
        m_D3DDev.RenderState.ZBufferEnable = True
        m_D3DDev.Transform.World = Matrix.Identity
        m_D3DDev.Transform.View = Matrix.LookAtLH(New Vector3(0, 0, -30), New Vector3(0, 0, 0), New Vector3(0, 1, 0))

        m_D3DDev.Transform.Projection = Matrix.PerspectiveFovLH(CSng(Math.PI / 3), 1, 1, 1000)
        m_D3DDev.SamplerState(0).MagFilter = TextureFilter.Point
        m_D3DDev.SamplerState(0).MinFilter = TextureFilter.Point

        ' DrawWin is cleared after each new device.
        DrawWin = False

    End Sub


    ''' <summary>
    ''' Tries multisample types from thirteen samples down to two samples and keeps the first one
    ''' the adapter reports as supported. Only on success does it write the depth format, back
    ''' buffer format, swap effect and chosen type into win, with quality 0.
    ''' </summary>
    Private Function TryMultiSampling(ByVal Target As System.Windows.Forms.Control, ByRef win As PresentParameters) As Boolean

        Dim success As Boolean = False
        Dim qual As Int32 = 0
        Dim res As Int32 = 0
        ' Index 0 is left unused, so the loop runs from 1 to 12 in descending sample count.
        Dim multiArray(12) As MultiSampleType
        multiArray(1) = MultiSampleType.ThirteenSamples
        multiArray(2) = MultiSampleType.TwelveSamples
        multiArray(3) = MultiSampleType.ElevenSamples
        multiArray(4) = MultiSampleType.TenSamples
        multiArray(5) = MultiSampleType.NineSamples
        multiArray(6) = MultiSampleType.EightSamples
        multiArray(7) = MultiSampleType.SevenSamples
        multiArray(8) = MultiSampleType.SixSamples
        multiArray(9) = MultiSampleType.FiveSamples
        multiArray(10) = MultiSampleType.FourSamples
        multiArray(11) = MultiSampleType.ThreeSamples
        multiArray(12) = MultiSampleType.TwoSamples

        Dim mySelected As MultiSampleType

        For i As Int32 = 1 To 12
            ' The check reads win.BackBufferFormat as it was on entry. Win is changed only after a
            ' type has been chosen.
            success = CheckMultiSample(multiArray(i), win, res, qual)
            If success Then
                mySelected = multiArray(i)
                Exit For
            End If
        Next i

        If success Then
            win.AutoDepthStencilFormat = DepthFormat.D24S8
            win.BackBufferFormat = Format.A8R8G8B8
            win.SwapEffect = SwapEffect.Discard
            win.MultiSample = mySelected
            win.MultiSampleQuality = 0
        End If
        ' When no type is supported, win is unchanged and False is returned.
        Return success
    End Function

    Private Function CheckMultiSample(ByVal sampleType As MultiSampleType, _
                            ByRef win As PresentParameters, _
                            ByRef res As Int32, _
                            ByRef qual As Int32) As Boolean

        ' Checks one multisample type for windowed mode on hardware adapter 0. The ByRef res and
        ' qual arguments receive the result code and the number of quality levels.
        Return Manager.CheckDeviceMultiSampleType(0, DeviceType.Hardware, win.BackBufferFormat, True, sampleType, res, qual)

    End Function

    ''' <summary>
    ''' Creates a hardware device. When mul is False there is a single attempt, and a failure
    ''' returns Nothing. When mul is True it tries the given depth format, then D24S8, then D16,
    ''' changing win each time, and throws if all three fail.
    ''' </summary>
    Private Function CreateDeviceWithConditions(ByVal Target As System.Windows.Forms.Control, _
                            ByRef mul As Boolean, _
                            ByRef win As PresentParameters, _
                            ByRef DevCreate As CreateFlags) As Device


        Dim d3dDevice As Device
        Try
            If mul = False Then
                d3dDevice = New Device(0, DeviceType.Hardware, Target, DevCreate, win)
                Return d3dDevice
            End If

        Catch ex As Exception
            Return Nothing
        End Try


        Try
            d3dDevice = New Device(0, DeviceType.Hardware, Target, DevCreate, win)
        Catch ex As Exception
            GoTo attemptDepth24
        End Try
        Return d3dDevice

attemptDepth24:
        ' Win is ByRef, so the caller sees the depth format that finally succeeded.
        win.AutoDepthStencilFormat = DepthFormat.D24S8
        Try

            d3dDevice = New Device(0, DeviceType.Hardware, Target, DevCreate, win)
        Catch ex As Exception
            GoTo attemptDepth16
        End Try
        Return d3dDevice
attemptDepth16:
        win.AutoDepthStencilFormat = DepthFormat.D16

        Try
            d3dDevice = New Device(0, DeviceType.Hardware, Target, DevCreate, win)
        Catch ex As Exception
            GoTo failure
        End Try
        Return d3dDevice
failure:
        ' Reached only after the D16 attempt also fails.
        Throw New Exception("Direct3D Adapter does not support 16bit depth buffers. " & _
                            "This sample requires a depth buffer with at least 16bits " & _
                            "of precision")
    End Function




    ''' <summary>
    ''' Recomputes the projection from the current view mode and eye distance, updates the
    ''' world-per-pixel zoom values, and resets the view with LookAt. It always returns True.
    ''' </summary>
    Public Function ChangeProjectAndViewMatrix() As Boolean

        ' The eye-to-focus distance is used as the far plane, so geometry beyond the focus at that
        ' distance is clipped.
        Dim eyeDist As Single = CSng(Math.Sqrt((m_Eye.X - m_Focus.X) ^ 2 + (m_Eye.Y - m_Focus.Y) ^ 2 + (m_Eye.Z - m_Focus.Z) ^ 2))

        Dim nearDist As Single = 1.0
        If eyeDist = 0 Then
            ' If the eye is exactly at the focus, the far distance falls back to
            ' GetSuitableEyeDistanceFromFocus, which also receives nearDist.
            eyeDist = GetSuitableEyeDistanceFromFocus(nearDist)
        End If

        'check
        Dim leftRect As Single
        Dim rightRect As Single
        Dim topRect As Single
        Dim bottomRect As Single

        ' Soft top view, soft bottom view and a zero aperture angle all use an orthographic
        ' projection. Every other case uses a perspective projection.
        If m_OrthoView = viewEnum.eViewThetaSoftTopView Or m_OrthoView = viewEnum.eViewThetaSoftBottomView Or m_AperAngle = 0 Then
            ' The structure's extent is enlarged by 20% as a margin. Example: x from -5 to 5 gives
            ' myX = 12, so the view spans -6 to 6.
            Dim myX As Double = (-m_StructureSize.xMin + m_StructureSize.xMax) * 1.2
            Dim myY As Double = (-m_StructureSize.yMin + m_StructureSize.yMax) * 1.2
            ' If the structure has no width or no height, the target's size in pixels is used
            ' instead, so the projection never gets zero size.
            If myX = 0 Or myY = 0 Then
                leftRect = CSng(-rTarget2.Width / 2)
                rightRect = CSng(rTarget2.Width / 2)
                topRect = CSng(rTarget2.Height / 2)
                bottomRect = CSng(-rTarget2.Height / 2)
            Else
                'center the view of the structure to the screen


                leftRect = CSng(-myX / 2)
                rightRect = CSng(myX / 2)
                topRect = CSng(myY / 2)
                bottomRect = CSng(-myY / 2)
            End If
            ' The ortho near plane is fixed at 0.1, whatever nearDist is.
            m_D3DDev.Transform.Projection = Matrix.OrthoOffCenterRH(leftRect, rightRect, bottomRect, topRect, 0.1, eyeDist)
        Else
            GetProjectionMatrixValuesFor3D(rTarget2.Height, rTarget2.Width, leftRect, rightRect, topRect, bottomRect, nearDist)

            m_D3DDev.Transform.Projection = Matrix.PerspectiveOffCenterRH(leftRect, rightRect, bottomRect, topRect, nearDist, eyeDist)
        End If
        ' m_ZoomFactor is the number of world units per pixel. Example: a span of 12 on a
        ' 600-pixel-wide target gives 0.02, and a 400-pixel height then gives m_ZoomHeight = 8.
        m_ZoomFactor = (-leftRect + rightRect) / rTarget2.Width
        m_ZoomHeight = rTarget2.Height * m_ZoomFactor
        m_ZoomWidth = rTarget2.Width * m_ZoomFactor

        m_D3DDev.Transform.View = LookAt(m_Eye, m_Focus)
        Return True
    End Function

    ''' <summary>
    ''' Returns, through l, r, t and b, the extents at the near plane for a 45° perspective frustum
    ''' corrected for aspect ratio. They are scaled by the near distance, so the viewing angle does
    ''' not change when nearDist changes.
    ''' </summary>
    Public Sub GetProjectionMatrixValuesFor3D(ByVal inHeight As Double, ByVal inwidth As Double, ByRef l As Single, ByRef r As Single, ByRef t As Single, ByRef b As Single, ByVal nearDist As Single)

        Dim swFov As Double = Math.PI / 4
        'horizontal
        Dim zoom As Double = 1 / (Math.Tan(swFov / 2))
        ' As in InitializeDevicePostEffect, h scales the zoom by the aspect ratio, and the next
        ' line brings the zoom back to its starting value.
        Dim h As Double = zoom * inHeight / inwidth
        zoom = h * inwidth / inHeight

        ' Example: nearDist 1 at 800x600 gives nearClip 1.44, so l and r are ±0.795 and t and b
        ' are ±0.596.
        Dim nearClip As Double = 1.44 * nearDist
        l = CSng(-1 / h * nearClip)
        r = CSng(1 / h * nearClip)
        t = CSng(1 / zoom * nearClip)
        b = CSng(-1 / zoom * nearClip)

    End Sub

#End Region

End Class
End Namespace
