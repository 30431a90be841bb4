' Stands in for the maker's Direct3D 11 renderer: keeps the scene and draws it as a wireframe with
' System.Drawing on the control whose handle it is given.
Namespace ZENLELIX.ZENLELIXCommon.DX11.Graphics

    Public Class Graphics
        Friend Const FieldOfView As Single = MathUtil.PiOverFour
        Public ReadOnly Property Camera As New Camera
        Friend Target As Control
        ''' <summary>Each part: vertices per primitive (2 lines, 3 triangles), positions, ARGB colours.</summary>
        Private ReadOnly Parts As New List(Of (Corners As Integer, Points As Vector3(), Colors As Integer()))

        Public Function InitializeD3D(config As Size, handle As IntPtr, errors As String()) As Boolean
            Target = Control.FromHandle(handle)
            Return Target IsNot Nothing
        End Function
        Public Function InitializeCamera(eyeX As Single, eyeY As Single, eyeZ As Single, focusX As Single, focusY As Single, focusZ As Single) As Boolean
            Camera.Position = New Vector3(eyeX, eyeY, eyeZ)
            Camera.Focus = New Vector3(focusX, focusY, focusZ)
            Return True
        End Function
        Public Function InitializeFrameLines(vertices As Lines.ModelFormat(), texture As Bitmap) As Boolean
            Parts.Add((2, vertices.Select(Function(v) New Vector3(v.x, v.y, v.z)).ToArray(), vertices.Select(Function(v) v.clr.ToBgra()).ToArray()))
            Return True
        End Function
        ''' <summary>The model takes the colour of its (solid) texture; the flag is of no use to a wireframe.</summary>
        Public Function InitializeOneModel(vertices As Model.ModelFormat(), flag As Boolean, texture As Bitmap) As Boolean
            Parts.Add((3, vertices.Select(Function(v) New Vector3(v.x, v.y, v.z)).ToArray(), vertices.Select(Function(v) texture.GetPixel(0, 0).ToArgb()).ToArray()))
            Return True
        End Function
        Public Function InitializeUnShaddedAreas(vertices As UnShaddedAreas.ModelFormat(), texture As Bitmap) As Boolean
            Parts.Add((3, vertices.Select(Function(v) New Vector3(v.x, v.y, v.z)).ToArray(), vertices.Select(Function(v) v.clr.ToBgra()).ToArray()))
            Return True
        End Function
        Public Function InitializeFloorModel(vertices As Model.ModelFormat(), texture As Bitmap) As Boolean
            Return InitializeOneModel(vertices, False, texture)
        End Function

        ' Lights, shaders and render textures: a wireframe needs none of them.
        Public Function InitializeLightShader(handle As IntPtr) As Boolean
            Return True
        End Function
        Public Function InitializeLight() As Boolean
            Return True
        End Function
        Public Function InitializeSpotLightShader(handle As IntPtr) As Boolean
            Return True
        End Function
        Public Function InitializeSpotLight() As Boolean
            Return True
        End Function
        Public Function InitializeTextureShader(handle As IntPtr) As Boolean
            Return True
        End Function
        Public Function InitializeReflectionShader(handle As IntPtr) As Boolean
            Return True
        End Function
        Public Function InitializeRenderTexture(handle As IntPtr, width As Integer, height As Integer) As Boolean
            Return True
        End Function
        Public Function InitializeDepthShader(handle As IntPtr) As Boolean
            Return True
        End Function
        Public Function InitializeShadowShader(handle As IntPtr) As Boolean
            Return True
        End Function
        Public Function InitializeColorShader(handle As IntPtr) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Draws every line and triangle edge whose two ends lie between the near and far planes,
        ''' into a buffer first so a drag does not flicker.
        ''' </summary>
        Friend Sub Render(near As Single, depth As Single)
            ' Drawn after the current message, so a double-buffered paint in progress cannot cover it.
            If Target IsNot Nothing AndAlso Target.IsHandleCreated Then Target.BeginInvoke(New Action(Of Single, Single)(AddressOf Draw), near, depth)
        End Sub

        Private Sub Draw(near As Single, depth As Single)
            Dim w As Integer = Target.ClientSize.Width, h As Integer = Target.ClientSize.Height
            If w = 0 OrElse h = 0 Then Return
            Dim viewProj As Matrix = Matrix.LookAtRH(Camera.Position, Camera.Focus, Vector3.UnitZ) * Matrix.PerspectiveFovRH(FieldOfView, CSng(w / h), near, depth)
            Using buffer As New Bitmap(w, h), g = Global.System.Drawing.Graphics.FromImage(buffer), screen = Target.CreateGraphics()
                g.Clear(Target.BackColor)
                For Each p In Parts
                    For i As Integer = 0 To p.Points.Length - p.Corners Step p.Corners
                        For k As Integer = 0 To If(p.Corners = 2, 0, 2)
                            Dim a As Vector3 = Vector3.Project(p.Points(i + k), 0, 0, w, h, 0, 1, viewProj)
                            Dim b As Vector3 = Vector3.Project(p.Points(i + (k + 1) Mod p.Corners), 0, 0, w, h, 0, 1, viewProj)
                            If a.Z < 0 OrElse a.Z > 1 OrElse b.Z < 0 OrElse b.Z > 1 Then Continue For
                            Using pen As New Pen(Global.System.Drawing.Color.FromArgb(p.Colors(i + k)))
                                g.DrawLine(pen, a.X, a.Y, b.X, b.Y)
                            End Using
                        Next
                    Next
                Next
                screen.DrawImage(buffer, 0, 0)
            End Using
        End Sub
    End Class

    Public Class Camera
        Friend Position, Focus As Vector3
        Public Function GetPosition() As Vector3
            Return Position
        End Function
        Public Function GetFocus() As Vector3
            Return Focus
        End Function
    End Class

    Public Class Model
        Public Structure ModelFormat
            Public x, y, z, nx, ny, nz, tu, tv As Single
        End Structure
    End Class

    Public Class Lines
        Public Structure ModelFormat
            Public x, y, z As Single
            Public clr As Color4
        End Structure
    End Class

    Public Class UnShaddedAreas
        Public Structure ModelFormat
            Public x, y, z As Single
            Public clr As Color4
        End Structure
    End Class

End Namespace
