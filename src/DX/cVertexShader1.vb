' Holds a vertex shader and a pixel shader compiled at construction from text files given by
' relative path, along with handles to their named constants. ShaderInEffect binds both shaders to
' the device and uploads the world-view-projection and world matrices, a normalized light
' direction and a colour. It needs a device the shaders were created on and should run before
' drawing. Dispose releases the shaders, the constant tables and the last compiled stream.
Imports ZENLELIX.ZENLELIXCommon
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX

Namespace DX
<cClassID("403411af-cd30-4174-a162-3e7766891d1f")>
Public Class cVertexShader1
    Private vShader As VertexShader
    Private pShader As PixelShader
    Private code As GraphicsStream
    Private errMsg As String
    Private vertexTable As ConstantTable
    Private pixelTable As ConstantTable


    Private h_WVP As Microsoft.DirectX.Direct3D.EffectHandle
    Private h_World As Microsoft.DirectX.Direct3D.EffectHandle
    Private h_lightDirection As Microsoft.DirectX.Direct3D.EffectHandle
    Private h_skinColor As Microsoft.DirectX.Direct3D.EffectHandle

    Public Sub New(ByVal dev As Microsoft.DirectX.Direct3D.Device)
        ' errMsg receives the compiler's messages, and vertexTable receives the constant table
        ' used to look up WVP, lightDirection and world.
        code = ShaderLoader.CompileShaderFromFile("vertexShader.txt", "VSMain", Nothing, Nothing, "vs_1_1", ShaderFlags.None, errMsg, vertexTable)
        vShader = New VertexShader(dev, code)
        h_WVP = vertexTable.GetConstant(Nothing, "WVP")

        h_lightDirection = vertexTable.GetConstant(Nothing, "lightDirection")
        h_World = vertexTable.GetConstant(Nothing, "world")
        ' The compiled stream is not needed once the shader object exists. code is then reused for
        ' the pixel shader, whose stream is released only in Dispose.
        code.Dispose()

        code = ShaderLoader.CompileShaderFromFile("pixelShader.txt", "PSMain", Nothing, Nothing, "ps_1_1", ShaderFlags.None, errMsg, pixelTable)
        pShader = New PixelShader(dev, code)
        h_skinColor = pixelTable.GetConstant(Nothing, "skinColor")
    End Sub

    Public Sub ShaderInEffect(ByVal dev As Microsoft.DirectX.Direct3D.Device, ByVal view As Microsoft.DirectX.Matrix, ByVal world As Microsoft.DirectX.Matrix, ByVal projection As Microsoft.DirectX.Matrix, ByVal light As Microsoft.DirectX.Vector3, ByVal Color As Microsoft.DirectX.Vector4)
        Dim WVP As Microsoft.DirectX.Matrix
        Dim lightDirection As Microsoft.DirectX.Vector3


        dev.VertexShader = vShader
        dev.PixelShader = pShader


        ' compute world view projection
        WVP = world * view * projection
        vertexTable.SetValue(dev, h_WVP, WVP)

        vertexTable.SetValue(dev, h_World, world)


        lightDirection = New Microsoft.DirectX.Vector3(light.X, light.Y, light.Z)
        lightDirection.Normalize()
        ' The light vector is normalized before upload, so its length has no effect, and the
        ' fourth component is set to 0.
        vertexTable.SetValue(dev, h_lightDirection, New Microsoft.DirectX.Vector4(lightDirection.X, lightDirection.Y, lightDirection.Z, 0.0F))

        ' send down skin color
        pixelTable.SetValue(dev, h_skinColor, Color)
    End Sub

    Public Sub Dispose()
        Try
            If vShader IsNot Nothing Then vShader.Dispose()
            If pShader IsNot Nothing Then pShader.Dispose()
            If vertexTable IsNot Nothing Then vertexTable.Dispose()
            If pixelTable IsNot Nothing Then pixelTable.Dispose()
            If code IsNot Nothing Then code.Dispose()
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
