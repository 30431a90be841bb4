' Stands in for Managed DirectX 1.1: the math types of Microsoft.DirectX (row vectors, as in D3D).
Imports System.Math

Namespace Global.Microsoft.DirectX

    Public Structure Matrix
        Public M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44 As Single

        Public Shared ReadOnly Property Identity As Matrix
            Get
                Return New Matrix With {.M11 = 1, .M22 = 1, .M33 = 1, .M44 = 1}
            End Get
        End Property

        Public Shared Function Translation(offsetX As Single, offsetY As Single, offsetZ As Single) As Matrix
            Return FromRows(1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, offsetX, offsetY, offsetZ, 1)
        End Function

        Public Shared Function RotationAxis(axisRotation As Vector3, angle As Single) As Matrix
            Dim a As Vector3 = Vector3.Normalize(axisRotation)
            Dim c As Single = CSng(Cos(angle)), s As Single = CSng(Sin(angle)), t As Single = 1 - c
            Return FromRows(t * a.X * a.X + c, t * a.X * a.Y + s * a.Z, t * a.X * a.Z - s * a.Y, 0,
                            t * a.X * a.Y - s * a.Z, t * a.Y * a.Y + c, t * a.Y * a.Z + s * a.X, 0,
                            t * a.X * a.Z + s * a.Y, t * a.Y * a.Z - s * a.X, t * a.Z * a.Z + c, 0, 0, 0, 0, 1)
        End Function

        Public Shared Function LookAtLH(cameraPosition As Vector3, cameraTarget As Vector3, cameraUpVector As Vector3) As Matrix
            Return LookAt(cameraPosition, cameraTarget - cameraPosition, cameraUpVector)
        End Function

        Public Shared Function LookAtRH(cameraPosition As Vector3, cameraTarget As Vector3, cameraUpVector As Vector3) As Matrix
            Return LookAt(cameraPosition, cameraPosition - cameraTarget, cameraUpVector)
        End Function

        Private Shared Function LookAt(eye As Vector3, zAxis As Vector3, up As Vector3) As Matrix
            Dim z As Vector3 = Vector3.Normalize(zAxis), x As Vector3 = Vector3.Normalize(Vector3.Cross(up, z))
            Dim y As Vector3 = Vector3.Cross(z, x)
            Return FromRows(x.X, y.X, z.X, 0, x.Y, y.Y, z.Y, 0, x.Z, y.Z, z.Z, 0,
                            -Vector3.Dot(x, eye), -Vector3.Dot(y, eye), -Vector3.Dot(z, eye), 1)
        End Function

        Public Shared Function PerspectiveFovLH(fieldOfViewY As Single, aspectRatio As Single, znearPlane As Single, zfarPlane As Single) As Matrix
            Dim ys As Single = CSng(1 / Tan(fieldOfViewY / 2)), q As Single = zfarPlane / (zfarPlane - znearPlane)
            Return FromRows(ys / aspectRatio, 0, 0, 0, 0, ys, 0, 0, 0, 0, q, 1, 0, 0, -znearPlane * q, 0)
        End Function

        Public Shared Function PerspectiveOffCenterRH(left As Single, right As Single, bottom As Single,
                top As Single, znearPlane As Single, zfarPlane As Single) As Matrix
            Dim q As Single = zfarPlane / (znearPlane - zfarPlane)
            Return FromRows(2 * znearPlane / (right - left), 0, 0, 0, 0, 2 * znearPlane / (top - bottom), 0, 0,
                            (left + right) / (right - left), (top + bottom) / (top - bottom), q, -1, 0, 0, znearPlane * q, 0)
        End Function

        Public Shared Function OrthoOffCenterRH(left As Single, right As Single, bottom As Single, top As Single,
                znearPlane As Single, zfarPlane As Single) As Matrix
            Return FromRows(2 / (right - left), 0, 0, 0, 0, 2 / (top - bottom), 0, 0, 0, 0, 1 / (znearPlane - zfarPlane), 0,
                            (left + right) / (left - right), (top + bottom) / (bottom - top), znearPlane / (znearPlane - zfarPlane), 1)
        End Function

        ' Scales about scalingCenter along axes turned by scalingRotation, turns about rotationCenter, then moves by offset.
        Public Shared Function Transformation2D(scalingCenter As Vector2, scalingRotation As Single,
                scaling As Vector2, rotationCenter As Vector2, rotation As Single, offset As Vector2) As Matrix
            Return Translation(-scalingCenter.X, -scalingCenter.Y, 0) * RotationZ(-scalingRotation) *
                   FromRows(scaling.X, 0, 0, 0, 0, scaling.Y, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1) * RotationZ(scalingRotation) *
                   Translation(scalingCenter.X - rotationCenter.X, scalingCenter.Y - rotationCenter.Y, 0) * RotationZ(rotation) *
                   Translation(rotationCenter.X + offset.X, rotationCenter.Y + offset.Y, 0)
        End Function

        ''' <summary>
        ''' RotationZ is private in this stub, while the library's Matrix.RotationZ is public.
        ''' </summary>
        Private Shared Function RotationZ(angle As Single) As Matrix
            Dim c As Single = CSng(Cos(angle)), s As Single = CSng(Sin(angle))
            Return FromRows(c, s, 0, 0, -s, c, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1)
        End Function

        Public Shared Operator *(left As Matrix, right As Matrix) As Matrix
            Dim a As Single() = left.Rows(), b As Single() = right.Rows(), p(15) As Single
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    For k As Integer = 0 To 3
                        p(i * 4 + j) += a(i * 4 + k) * b(k * 4 + j)
                    Next
                Next
            Next
            Return FromRows(p)
        End Operator

        ' Gauss-Jordan elimination with partial pivoting.
        Friend Shared Function Invert(m As Matrix) As Matrix
            Dim a As Single() = m.Rows(), r As Single() = Identity.Rows()
            For c As Integer = 0 To 3
                Dim p As Integer = c
                For i As Integer = c + 1 To 3
                    If Abs(a(i * 4 + c)) > Abs(a(p * 4 + c)) Then p = i
                Next
                For j As Integer = 0 To 3
                    Dim t As Single = a(c * 4 + j) : a(c * 4 + j) = a(p * 4 + j) : a(p * 4 + j) = t
                    t = r(c * 4 + j) : r(c * 4 + j) = r(p * 4 + j) : r(p * 4 + j) = t
                Next
                Dim d As Single = a(c * 4 + c)
                For j As Integer = 0 To 3
                    a(c * 4 + j) /= d : r(c * 4 + j) /= d
                Next
                For i As Integer = 0 To 3
                    Dim f As Single = a(i * 4 + c)
                    If i = c Then Continue For
                    For j As Integer = 0 To 3
                        a(i * 4 + j) -= f * a(c * 4 + j) : r(i * 4 + j) -= f * r(c * 4 + j)
                    Next
                Next
            Next
            Return FromRows(r)
        End Function

        Private Function Rows() As Single()
            Return {M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44}
        End Function

        Private Shared Function FromRows(ParamArray v As Single()) As Matrix
            Return New Matrix With {.M11 = v(0), .M12 = v(1), .M13 = v(2), .M14 = v(3), .M21 = v(4), .M22 = v(5), .M23 = v(6), .M24 = v(7),
                                    .M31 = v(8), .M32 = v(9), .M33 = v(10), .M34 = v(11), .M41 = v(12), .M42 = v(13), .M43 = v(14), .M44 = v(15)}
        End Function
    End Structure

    Public Structure Vector2
        Public X, Y As Single

        Public Sub New(valueX As Single, valueY As Single)
            X = valueX : Y = valueY
        End Sub
    End Structure

    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(valueX As Single, valueY As Single, valueZ As Single)
            X = valueX : Y = valueY : Z = valueZ
        End Sub

        Public Function Length() As Single
            Return CSng(Sqrt(X * X + Y * Y + Z * Z))
        End Function

        Public Sub Normalize()
            Dim n As Vector3 = Normalize(Me)
            X = n.X : Y = n.Y : Z = n.Z
        End Sub

        Public Shared Function Normalize(source As Vector3) As Vector3
            Dim l As Single = source.Length()
            Return If(l = 0, source, Multiply(source, 1 / l))
        End Function

        Public Shared Function Subtract(left As Vector3, right As Vector3) As Vector3
            Return New Vector3(left.X - right.X, left.Y - right.Y, left.Z - right.Z)
        End Function

        Public Shared Function Multiply(source As Vector3, f As Single) As Vector3
            Return New Vector3(source.X * f, source.Y * f, source.Z * f)
        End Function

        Public Shared Function Cross(left As Vector3, right As Vector3) As Vector3
            Return New Vector3(left.Y * right.Z - left.Z * right.Y, left.Z * right.X - left.X * right.Z, left.X * right.Y - left.Y * right.X)
        End Function

        Public Shared Function Dot(left As Vector3, right As Vector3) As Single
            Return left.X * right.X + left.Y * right.Y + left.Z * right.Z
        End Function

        ' Object space to screen: x, y in viewport pixels (y down), z in 0..MaxZ.
        Public Sub Project(viewport As Object, projection As Matrix, view As Matrix, world As Matrix)
            Dim vp As Direct3D.Viewport = CType(viewport, Direct3D.Viewport)
            Dim p As Vector3 = TransformCoordinate(Me, world * view * projection)
            ' Z is p.Z scaled by MaxZ alone, as if MinZ were 0, while D3DX gives MinZ + p.Z ×
            ' (MaxZ − MinZ). For example, p.Z = 0.5 with MinZ 0.2 and MaxZ 1 gives 0.5 here but
            ' 0.6 in the library.
            X = vp.X + (1 + p.X) * vp.Width / 2 : Y = vp.Y + (1 - p.Y) * vp.Height / 2 : Z = p.Z * vp.MaxZ
        End Sub

        Public Sub Unproject(viewport As Object, projection As Matrix, view As Matrix, world As Matrix)
            Dim vp As Direct3D.Viewport = CType(viewport, Direct3D.Viewport)
            ' The depth is undone as Z / MaxZ, ignoring MinZ, so this inverts Project in this stub
            ' but not the library's mapping with a nonzero MinZ.
            Dim p As New Vector3((X - vp.X) * 2 / vp.Width - 1, 1 - (Y - vp.Y) * 2 / vp.Height, Z / vp.MaxZ)
            p = TransformCoordinate(p, Matrix.Invert(world * view * projection))
            X = p.X : Y = p.Y : Z = p.Z
        End Sub

        ''' <summary>
        ''' TransformCoordinate is private in this stub, while the library offers
        ''' Vector3.TransformCoordinate publicly.
        ''' </summary>
        Private Shared Function TransformCoordinate(v As Vector3, m As Matrix) As Vector3
            Dim w As Single = v.X * m.M14 + v.Y * m.M24 + v.Z * m.M34 + m.M44
            Return New Vector3((v.X * m.M11 + v.Y * m.M21 + v.Z * m.M31 + m.M41) / w, (v.X * m.M12 + v.Y * m.M22 + v.Z * m.M32 + m.M42) / w,
                               (v.X * m.M13 + v.Y * m.M23 + v.Z * m.M33 + m.M43) / w)
        End Function

        Public Shared Operator -(left As Vector3, right As Vector3) As Vector3
            Return Subtract(left, right)
        End Operator

        Public Shared Operator -(vec As Vector3) As Vector3
            Return New Vector3(-vec.X, -vec.Y, -vec.Z)
        End Operator
    End Structure

    Public Structure Vector4
        Public X, Y, Z, W As Single

        Public Sub New(valueX As Single, valueY As Single, valueZ As Single, valueW As Single)
            X = valueX : Y = valueY : Z = valueZ : W = valueW
        End Sub
    End Structure

End Namespace
