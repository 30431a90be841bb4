' Sets up toon-style shading on a Direct3D device. The constructor compiles two vs_1_1 vertex
' shaders from toon.txt and outline.txt, resolves their named constants, and loads the
' toonshade.bmp texture. Before drawing, ShaderInEffect makes the toon shader current, binds the
' texture, and uploads matrices, light direction and color. Dispose releases the device resources
' afterwards.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports ZENLELIX.ZENLELIXCommon

Namespace DX

<cClassIDAttribute("2dd314a0-31ac-494b-92db-fa7cd54ad085")> _
Public Class cVertexShader2

    Private toonShader As VertexShader
    Private code As GraphicsStream
    Private errMsg As String 'errors gets placed here
    Private toonConstTable As ConstantTable
    ''' <summary>
    ''' Handles into the toon constant table, resolved once by name so each draw only sets values.
    ''' </summary>
    Private WorldViewHandle As EffectHandle
    Private WorldViewProjHandle As EffectHandle
    Private ColorHandle As EffectHandle
    Private LightDirHandle As EffectHandle
    Private ShadeTex As Texture
    Private MeshOutlines() As cSilhouetteEdges 'not being used, leftover from the earlier code
    Private OutlineShader As VertexShader
    Private OutlineConstTable As ConstantTable
    Private OutlineWorldViewHandle As EffectHandle
    Private OutlineProjHandle As EffectHandle

    ''' <summary>
    ''' File names are relative to the working directory, and the constant names looked up below
    ''' must match the globals declared in the shader sources.
    ''' </summary>
    Public Sub New(ByVal dev As Device)
        'compile the toon shader
        code = ShaderLoader.CompileShaderFromFile("toon.txt", "Main", Nothing, Nothing, "vs_1_1", ShaderFlags.None, errMsg, toonConstTable)
        ' The compiled bytecode becomes the toon vertex shader object used in ShaderInEffect.
        toonShader = New VertexShader(dev, code)

        'create the constantTable and handles
        WorldViewHandle = toonConstTable.GetConstant(Nothing, "WorldViewMatrix")
        WorldViewProjHandle = toonConstTable.GetConstant(Nothing, "WorldViewProjMatrix")
        ColorHandle = toonConstTable.GetConstant(Nothing, "Color")
        LightDirHandle = toonConstTable.GetConstant(Nothing, "LightDirection")

        'Load the toonshading texture
        ShadeTex = TextureLoader.FromFile(dev, "toonshade.bmp")

        'Now compile the outline effect shader
        code = ShaderLoader.CompileShaderFromFile("outline.txt", "Main", Nothing, Nothing, "vs_1_1", ShaderFlags.Debug, errMsg, OutlineConstTable)

        'create the constantTable and handles
        OutlineWorldViewHandle = OutlineConstTable.GetConstant(Nothing, "WorldViewMatrix")
        ' The outline program is compiled with debug information, and its constant table supplies
        ' these two handles.
        OutlineProjHandle = OutlineConstTable.GetConstant(Nothing, "ProjMatrix")

        'set state
        toonConstTable.SetDefaults(dev)
        ' SetDefaults writes each constant's default value from the shader source to the device,
        ' so constants start defined before ShaderInEffect sets them.
        OutlineConstTable.SetDefaults(dev)

    End Sub
    ''' <summary>
    ''' Call before drawing each object: it binds the shade texture to stage 0 with linear magnify
    ''' and minify and point mip filtering, then uploads this object's constants.
    ''' </summary>
    Public Sub ShaderInEffect(ByVal dev As Device, _
                              ByVal view As Matrix, _
                              ByVal world As Matrix, _
                              ByVal projection As Matrix, _
                              ByVal light As Vector3, _
                              ByVal Color As Vector4)
        'to shade the model you need to set this texture

        'the toonshader
        dev.VertexShader = toonShader
        dev.SetSamplerState(0, SamplerStageStates.MagFilter, TextureFilter.Linear)
        dev.SetSamplerState(0, SamplerStageStates.MinFilter, TextureFilter.Linear)
        dev.SetSamplerState(0, SamplerStageStates.MipFilter, TextureFilter.Point)
        dev.SetTexture(0, ShadeTex)

        'set combined worldviewproj matrices
        Dim wvMatrix As Matrix
        Dim wvpMatrix As Matrix

        ' Row-vector order: world applies first, then view, then projection; the shader receives
        ' both world-view and the full world-view-projection.
        wvMatrix = world * view
        wvpMatrix = world * view * projection

        toonConstTable.SetValue(dev, WorldViewHandle, wvMatrix)
        toonConstTable.SetValue(dev, WorldViewProjHandle, wvpMatrix)

        'normalize the light direction
        Dim objectSpaceLight As Vector3 = New Vector3(light.X, light.Y, light.Z)

        ' Normalizing sends a light of (0,0,-2) as (0,0,-1,0); the w of 0 is the usual marker of a
        ' direction rather than a point.
        objectSpaceLight.Normalize()

        'now set the light direction
        toonConstTable.SetValue(dev, LightDirHandle, New Vector4(objectSpaceLight.X, objectSpaceLight.Y, objectSpaceLight.Z, 0))

        'Set the material's diffuse color
        toonConstTable.SetValue(dev, ColorHandle, Color)

    End Sub
    Public Sub ShaderinEffect2(ByVal msh As Mesh, _
                               ByVal dev As Device, _
                               ByVal view As Matrix, _
                               ByVal world As Matrix, _
                               ByVal projection As Matrix, _
                               ByVal light As Vector3, _
                               ByVal Color As Vector4)

    End Sub
    ''' <summary>
    ''' Releases each resource that is not Nothing; any exception is caught and discarded, so
    ''' Dispose does not throw.
    ''' </summary>
    Public Sub Dispose()
        Try
            If toonShader IsNot Nothing Then toonShader.Dispose()
            If ShadeTex IsNot Nothing Then ShadeTex.Dispose()
            If toonConstTable IsNot Nothing Then toonConstTable.Dispose()
            If OutlineConstTable IsNot Nothing Then OutlineConstTable.Dispose()
            If OutlineShader IsNot Nothing Then OutlineShader.Dispose()
            If code IsNot Nothing Then code.Dispose()
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
