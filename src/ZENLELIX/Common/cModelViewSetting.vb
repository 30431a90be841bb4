Imports ZENLELIX.NAUtil.Gr3D

Namespace Global.ZENLELIX.ZENLELIXCommon

    ''' <summary>
    ''' The camera of a model view: focus, eye, projection and clipping planes.
    ''' </summary>
    Public Class cModelViewSetting

        Public Enum eViewProjectionTypes
            Orthographic
            Perspective
        End Enum

        Public Enum eMainViewTypes
            View2D
            View3D
        End Enum

        Public Enum eView2DTypes
            GridXY
            GridYZ
            GridZX
        End Enum

        Public Property Focus As sPoint3D
        Public Property Eye As sPoint3D
        ''' <summary>3 is the isometric view (cGraphicsDX.eOrtho.ISO).</summary>
        Public Property OrthoCode As Integer = 3
        ''' <summary>Field of view in degrees.</summary>
        Public Property Apperture As Double = 45
        Public Property ViewProjection As eViewProjectionTypes = eViewProjectionTypes.Perspective
        Public Property ViewType As eMainViewTypes = eMainViewTypes.View3D
        Public Property View2DType As eView2DTypes = eView2DTypes.GridXY
        Public Property NearPlane As Double = 0.1
        Public Property FarPlane As Double = 1000

        ''' <summary>
        ''' Looks at the centre of the box from the isometric direction (+X, -Y, +Z), far enough
        ''' back that the sphere around the box fits in the field of view.
        ''' </summary>
        Public Sub SetView(ByVal b As sBounds3D)
            Focus = New sPoint3D((b.MinX + b.MaxX) / 2, (b.MinY + b.MaxY) / 2, (b.MinZ + b.MaxZ) / 2)
            Dim radius As Double = Math.Max(b.DiagonalLength / 2, 0.001)
            Dim dist As Double = radius / Math.Sin(Apperture * Math.PI / 360)
            Dim d As Double = dist / Math.Sqrt(3)
            Eye = New sPoint3D(Focus.X + d, Focus.Y - d, Focus.Z + d)
            NearPlane = Math.Max(dist - radius, dist / 100)
            FarPlane = dist + 2 * radius
        End Sub

        Public Sub SetView3D(ByVal p As eViewProjectionTypes)
            ViewType = eMainViewTypes.View3D
            ViewProjection = p
        End Sub

        Public Function GetEyeVector() As Microsoft.DirectX.Vector3
            Return New Microsoft.DirectX.Vector3(CSng(Eye.X), CSng(Eye.Y), CSng(Eye.Z))
        End Function

        Public Function GetFocusVector() As Microsoft.DirectX.Vector3
            Return New Microsoft.DirectX.Vector3(CSng(Focus.X), CSng(Focus.Y), CSng(Focus.Z))
        End Function
    End Class

End Namespace
