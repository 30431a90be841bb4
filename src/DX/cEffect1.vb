' Wraps a Direct3D effect used for toon shading. The constructor obtains the effect, looks up its
' parameter handles by name and by semantic, loads the toon.dds texture and sets starting material
' colours. SetParameters writes the combined matrix, light, eye position and material colours and
' commits them. BeginPass, EndPass and [End] bracket the drawing, and DrawMesh draws subset 0 of a
' mesh. Dispose releases the effect and the texture.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Imports ZENLELIX.ZENLELIXCommon

Namespace DX

  <cClassID("0b5ae56b-94ee-4de1-b074-a4c89f3f285c")>
  Public Class cEffect1

    ''' <summary>
    ''' Public, so callers can reach the underlying effect directly. Every other member here depends
    ''' on it.
    ''' </summary>
    Public eff1 As Effect
    Private h_LightPosition As EffectHandle
    Private h_EyePosition As EffectHandle
    Private h_matView As EffectHandle
    Private h_matViewProjection As EffectHandle
    Private h_toonTex As EffectHandle
    Private decl As VertexDeclaration
    Private technique As EffectHandle
    Private mat As Material
    Private tex As Texture

    Private h_ambient As EffectHandle
    Private h_diffuse As EffectHandle
    Private h_specular As EffectHandle
    Private h_specularPower As EffectHandle
    Private h_emissive As EffectHandle

    Private Ambient As Vector4
    Private Diffuse As Vector4
    Private Specular As Vector4
    Private Emissive As Vector4
    Private specularPower As Single

    Public Sub New(ByRef dev As Device)

      Dim errmsg As String = ""
      eff1 = EffectDX(dev, "toon.fx", errmsg)

      'set handles
      h_LightPosition = eff1.GetParameter(Nothing, "LightPosition")
      h_EyePosition = eff1.GetParameter(Nothing, "EyePosition")
      h_matView = eff1.GetParameter(Nothing, "matView")
      h_matViewProjection = eff1.GetParameter(Nothing, "matViewProjection")
      h_toonTex = eff1.GetParameter(Nothing, "toon_Tex")

      tex = CreateTexture2D(dev, "toon.dds")

      'set initial material values
      mat.SpecularSharpness = 3.2
      ' Color.FromArgb takes alpha first. Ambient is alpha 26 with grey 26, diffuse is alpha 0
      ' with red 128, green 128, blue 255, and specular is alpha 178 with red 178, green 178, blue
      ' 255.
      mat.Ambient = Color.FromArgb(26, 26, 26, 26)
      mat.Specular = Color.FromArgb(178, 178, 178, 255)
      mat.Diffuse = Color.FromArgb(0, 128, 128, 255)

      h_ambient = eff1.GetParameterBySemantic(Nothing, "Ambient")
      h_diffuse = eff1.GetParameterBySemantic(Nothing, "Diffuse")
      h_specular = eff1.GetParameterBySemantic(Nothing, "Specular")
      h_specularPower = eff1.GetParameterBySemantic(Nothing, "Power")
      h_emissive = eff1.GetParameterBySemantic(Nothing, "Emissive")

      ' Byte channels are divided by 255 to get the 0 to 1 range shaders use, so 26 becomes about
      ' 0.102 and 128 about 0.502. Emissive is never set, so it comes from the Material default.
      Ambient = New Vector4(mat.Ambient.R / 255.0F, mat.Ambient.G / 255.0F, mat.Ambient.B / 255.0F, mat.Ambient.A / 255.0F)
      Diffuse = New Vector4(mat.Diffuse.R / 255.0F, mat.Diffuse.G / 255.0F, mat.Diffuse.B / 255.0F, mat.Diffuse.A / 255.0F)
      Specular = New Vector4(mat.Specular.R / 255.0F, mat.Specular.G / 255.0F, mat.Specular.B / 255.0F, mat.Specular.A / 255.0F)
      Emissive = New Vector4(mat.Emissive.R / 255.0F, mat.Emissive.G / 255.0F, mat.Emissive.B / 255.0F, mat.Emissive.A / 255.0F)
      specularPower = 3.2

    End Sub

    Public Sub SetParameters(ByVal mat As Material, ByRef dev As Device, ByVal view As Matrix, ByVal world As Matrix, ByVal projection As Matrix, ByVal light As Vector3, ByVal eyePosition As Vector3)
      'Set effect parameters.

      Dim matViewProjection As Matrix = world * view * projection

      'save parameters use to draw each object
      eff1.SetValue(h_matViewProjection, matViewProjection)
      ' The parameter looked up as matView receives the world matrix on its own, while
      ' matViewProjection gets the product world * view * projection.
      eff1.SetValue(h_matView, world)
      ' The light vector is scaled by 1000 and given w = 0. The eye position below gets w = 1.
      eff1.SetValue(h_LightPosition, New Vector4(1000 * light.X, 1000 * light.Y, 1000 * light.Z, 0.0))

      Dim position As New Vector4(eyePosition.X, eyePosition.Y, eyePosition.Z, 1)
      eff1.SetValue(h_EyePosition, position)

      eff1.SetValue(h_toonTex, tex)

      ' Ambient and Diffuse are read from the caller's material before the lines below overwrite
      ' it.
      Ambient = New Vector4(mat.Ambient.R / 255.0F, mat.Ambient.G / 255.0F, mat.Ambient.B / 255.0F, mat.Ambient.A / 255.0F)
      Diffuse = New Vector4(mat.Diffuse.R / 255.0F, mat.Diffuse.G / 255.0F, mat.Diffuse.B / 255.0F, mat.Diffuse.A / 255.0F)

      'set initial material values
      mat.SpecularSharpness = 3.2
      ' These lines change only this method's copy of the material parameter, which hides the
      ' field mat; DrawMesh still uses the field. Specular therefore always comes from these fixed
      ' values, while Emissive keeps the caller's value.
      mat.Ambient = Color.FromArgb(26, 26, 26, 26)
      mat.Specular = Color.FromArgb(178, 178, 178, 255)
      mat.Diffuse = Color.FromArgb(0, 128, 128, 255)

      Specular = New Vector4(mat.Specular.R / 255.0F, mat.Specular.G / 255.0F, mat.Specular.B / 255.0F, mat.Specular.A / 255.0F)
      Emissive = New Vector4(mat.Emissive.R / 255.0F, mat.Emissive.G / 255.0F, mat.Emissive.B / 255.0F, mat.Emissive.A / 255.0F)
      specularPower = 3.2

      ' The semantic lookups can find nothing when the effect has no such semantic, so each handle
      ' is checked before use.
      If (Not h_ambient Is Nothing) Then eff1.SetValue(h_ambient, Ambient)
      If (Not h_diffuse Is Nothing) Then eff1.SetValue(h_diffuse, Diffuse)
      If (Not h_specular Is Nothing) Then eff1.SetValue(h_specular, Specular)
      If (Not h_specularPower Is Nothing) Then eff1.SetValue(h_specularPower, specularPower)
      If (Not h_emissive Is Nothing) Then eff1.SetValue(h_emissive, Emissive)
      ' CommitChanges sends the changed values to the device, which is needed when parameters
      ' change while a pass is active.
      eff1.CommitChanges()
    End Sub

    Public Sub BeginPass(ByVal SelectedPass As Integer)
      ' Each call starts the effect with Begin(0) and then the chosen pass, so it must be matched
      ' by EndPass and then [End] before the next call.
      eff1.Begin(0)
      eff1.BeginPass(SelectedPass)
    End Sub

    Public Sub DrawMesh(ByRef dev As Device, ByVal msh As Mesh)
      ' Uses the material and texture set up in the constructor, and draws only subset 0.
      dev.Material = mat
      dev.SetTexture(0, tex)
      'Draw mesh
      msh.DrawSubset(0)
    End Sub

    Public Sub DrawMesh(ByRef dev As Device, ByVal msh As Mesh, ByVal mat As Material)
      ' The texture on stage 0 is left as it was, so the last texture bound stays in use.
      dev.Material = mat
      'Draw mesh
      msh.DrawSubset(0)
    End Sub

    Public Sub EndPass()
      eff1.EndPass()
    End Sub

    Public Sub [End]()
      eff1.End()
    End Sub

    Private Function CreateTexture2D(ByRef dev As Device, ByVal filename As String) As Texture
      'Load texture from file.
      Return TextureLoader.FromFile(dev, filename)
    End Function

    Private Function EffectDX(ByRef dev As Device, ByVal pathFile As String, ByRef errmsg As String) As Effect

      Return Nothing

    End Function

    Public Sub Dispose()
      ' Releases each resource that is present. Any error during cleanup is ignored.
      Try
        'Clean up resources, The short way.
        If Not eff1 Is Nothing Then
          eff1.Dispose()
        End If
        If Not tex Is Nothing Then
          tex.Dispose()
        End If
        If Not decl Is Nothing Then
          decl.Dispose()
        End If
      Catch ex As Exception

      End Try
    End Sub

  End Class

End Namespace
