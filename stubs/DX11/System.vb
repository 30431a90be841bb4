' Stands in for the maker's Direct3D 11 renderer: the system that owns the graphics, takes the
' mouse and renders frames (see Graphics.vb).
Namespace ZENLELIX.ZENLELIXCommon.DX11.System

    Public Class System
        Public Enabled As Boolean
        ''' <summary>"DynamicRotation" turns the eye about the focus on a drag, "Pan" moves both.</summary>
        Public CurrentMouseMode As String
        Public FixedMouseMode As Boolean
        Public ReadOnly Property Graphics As New DX11.Graphics.Graphics
        Public Configuration As Size
        ' Zoom factor and walk step are kept; the wireframe's wheel and drag do not use them.
        Private ScreenNear, ScreenDepth, ZoomFactor, WalkStep As Single
        Private LastMouse As MouseEventArgs

        Public Function InitializeConfiguration(title As String, width As Integer, height As Integer) As Boolean
            Configuration = New Size(width, height)
            Return True
        End Function
        Public Function InitializeWindows(picture As PictureBox) As Boolean
            Return True
        End Function
        Public Function InitializeInput() As Boolean
            Return True
        End Function
        Public Function InitializeGraphics(picture As PictureBox, errors As String()) As Boolean
            Return True
        End Function
        Public Sub Run(picture As PictureBox, errors As String())
        End Sub
        Public Sub SetScreenNear(value As Single)
            ScreenNear = value
        End Sub
        Public Sub SetScreendepth(value As Single)
            ScreenDepth = value
        End Sub
        Public Sub SetZoomFactor(value As Single)
            ZoomFactor = value
        End Sub
        Public Sub SetWalkStep(value As Single)
            WalkStep = value
        End Sub
        Public Sub Shutdown()
            Enabled = False
        End Sub

        Public Sub RenderFrame()
            If Enabled Then Graphics.Render(ScreenNear, ScreenDepth)
        End Sub

        ''' <summary>Each notch forward brings the eye a tenth nearer the focus; back undoes it.</summary>
        Public Sub FormMouseWheel(sender As Object, e As MouseEventArgs)
            Dim c As DX11.Graphics.Camera = Graphics.Camera
            c.Position = c.Focus + (c.Position - c.Focus) * If(e.Delta > 0, 0.9F, 1 / 0.9F)
        End Sub
        Public Sub FormMouseDown(sender As Object, e As MouseEventArgs)
            LastMouse = e
        End Sub
        Public Sub FormMouseUp(sender As Object, e As MouseEventArgs)
            LastMouse = Nothing
        End Sub
        ''' <summary>
        ''' Rotation: 0.01 radian per pixel, about the vertical (Z) axis for X moves and up or down
        ''' for Y moves, short of looking straight down or up. Pan: eye and focus move so the point
        ''' at the focus follows the mouse.
        ''' </summary>
        Public Sub FormMouseMove(sender As Object, e As MouseEventArgs)
            If LastMouse Is Nothing Then Return
            Dim dx As Single = e.X - LastMouse.X, dy As Single = e.Y - LastMouse.Y
            LastMouse = e
            Dim c As DX11.Graphics.Camera = Graphics.Camera
            Dim v As Vector3 = c.Position - c.Focus
            Select Case CurrentMouseMode
                Case "DynamicRotation"
                    Dim yaw As Double = Math.Atan2(v.Y, v.X) - dx * 0.01
                    Dim pitch As Double = Math.Max(-1.5, Math.Min(1.5, Math.Asin(v.Z / v.Length()) + dy * 0.01))
                    c.Position = c.Focus + v.Length() * New Vector3(CSng(Math.Cos(pitch) * Math.Cos(yaw)), CSng(Math.Cos(pitch) * Math.Sin(yaw)), CSng(Math.Sin(pitch)))
                Case "Pan"
                    Dim right As Vector3 = Vector3.Normalize(Vector3.Cross(Vector3.UnitZ, v))
                    Dim perPixel As Single = CSng(2 * v.Length() * Math.Tan(DX11.Graphics.Graphics.FieldOfView / 2) / Graphics.Target.ClientSize.Height)
                    Dim shift As Vector3 = (-dx * right + dy * Vector3.Normalize(Vector3.Cross(v, right))) * perPixel
                    c.Position += shift
                    c.Focus += shift
            End Select
        End Sub
    End Class

End Namespace
