Namespace Global.ZENLELIX.NAUtil.Gr3D

    ''' <summary>
    ''' Kinds of mesh entities. The files name each kind in several ways; synonyms share one value.
    ''' </summary>
    Public Enum eGeomEntityTypes
        Point_3D = 1
        Line = 2 : Line_3D = 2 : gmeLine = 2
        Triangle = 3 : Triangle_3D = 3 : eTriangles = 3 : gmeTriangle = 3 : CP_Triangle3D = 3
        Polygon_3D = 4 : CP_Polygon3D = 4
        eText = 5
    End Enum

    ''' <summary>The plane a mirror reflects about (XYPlane negates Z, and so on).</summary>
    Public Enum eMirrorPlaneTypes
        XYPlane = 0 : MA_XY = 0
        XZPlane = 1 : MA_XZ = 1
        YZPlane = 2 : MA_YZ = 2
    End Enum

    ''' <summary>The global axis a rotation turns about.</summary>
    Public Enum eAxisDirections
        Xaxis = 1 : GD_X1Dir = 1
        Yaxis = 2 : GD_Y1Dir = 2
        Zaxis = 3 : GD_Z1Dir = 3
    End Enum

    ''' <summary>
    ''' A point (or a direction, for normals) with the colour of the vertex it stands for. The
    ''' Friend helpers return transformed copies that keep the colour.
    ''' </summary>
    Public Structure sPoint3D
        Public X As Double, Y As Double, Z As Double
        Public Color As Integer

        Public Sub New(ByVal inX As Double, ByVal inY As Double, ByVal inZ As Double)
            X = inX : Y = inY : Z = inZ
        End Sub

        Public Function DistanceFromPoint(ByVal inPt As sPoint3D) As Double
            Return Minus(inPt).Length
        End Function

        Friend Function Plus(ByVal b As sPoint3D) As sPoint3D
            Return Scaled(1, 1, 1, b.X, b.Y, b.Z)
        End Function
        Friend Function Minus(ByVal b As sPoint3D) As sPoint3D
            Return Scaled(1, 1, 1, -b.X, -b.Y, -b.Z)
        End Function
        Friend Function Times(ByVal s As Double) As sPoint3D
            Return Scaled(s, s, s)
        End Function
        ''' <summary>Each coordinate times its factor, then the offsets added.</summary>
        Friend Function Scaled(ByVal sx As Double, ByVal sy As Double, ByVal sz As Double, Optional ByVal dx As Double = 0, Optional ByVal dy As Double = 0, Optional ByVal dz As Double = 0) As sPoint3D
            Dim r As sPoint3D = Me
            r.X = X * sx + dx : r.Y = Y * sy + dy : r.Z = Z * sz + dz
            Return r
        End Function
        Friend Function Dot(ByVal b As sPoint3D) As Double
            Return X * b.X + Y * b.Y + Z * b.Z
        End Function
        Friend Function Cross(ByVal b As sPoint3D) As sPoint3D
            Return New sPoint3D(Y * b.Z - Z * b.Y, Z * b.X - X * b.Z, X * b.Y - Y * b.X)
        End Function
        Friend ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(Dot(Me))
            End Get
        End Property
        ''' <summary>The unit vector; a zero vector stays zero.</summary>
        Friend Function Unit() As sPoint3D
            Dim l As Double = Length
            If l = 0 Then Return Me
            Return Times(1 / l)
        End Function
        Friend Function Mirrored(ByVal inPlane As eMirrorPlaneTypes) As sPoint3D
            Return Scaled(If(inPlane = eMirrorPlaneTypes.YZPlane, -1, 1), If(inPlane = eMirrorPlaneTypes.XZPlane, -1, 1), If(inPlane = eMirrorPlaneTypes.XYPlane, -1, 1))
        End Function
        ''' <summary>Turned by inDegrees about the global axis, right-handed.</summary>
        Friend Function Rotated(ByVal inAxis As eAxisDirections, ByVal inDegrees As Double) As sPoint3D
            Dim c As Double = Math.Cos(inDegrees * Math.PI / 180), s As Double = Math.Sin(inDegrees * Math.PI / 180)
            Dim r As sPoint3D = Me
            Select Case inAxis
                Case eAxisDirections.Xaxis : r.Y = c * Y - s * Z : r.Z = s * Y + c * Z
                Case eAxisDirections.Yaxis : r.Z = c * Z - s * X : r.X = s * Z + c * X
                Case eAxisDirections.Zaxis : r.X = c * X - s * Y : r.Y = s * X + c * Y
            End Select
            Return r
        End Function
    End Structure

    Public Structure sVector3
        Public X As Single, Y As Single, Z As Single
        Public Sub New(ByVal inX As Single, ByVal inY As Single, ByVal inZ As Single)
            X = inX : Y = inY : Z = inZ
        End Sub
    End Structure

    ''' <summary>A row-vector transform: rotation and scale in M11..M33, translation in M41..M43.</summary>
    Public Structure sMatrix
        Public M11 As Double, M12 As Double, M13 As Double
        Public M21 As Double, M22 As Double, M23 As Double
        Public M31 As Double, M32 As Double, M33 As Double
        Public M41 As Double, M42 As Double, M43 As Double
    End Structure

    Public Structure sDrawingPoint
        Public X As Double, Y As Double, Z As Double
    End Structure

    ''' <summary>
    ''' An axis-aligned box. New() is empty (inverted, with a huge diagonal) until UpdateBounds
    ''' grows it; New(v) is the single point (v, v, v).
    ''' </summary>
    Public Class sBounds3D
        Public MinX As Double = Double.MaxValue, MinY As Double = Double.MaxValue, MinZ As Double = Double.MaxValue
        Public MaxX As Double = -Double.MaxValue, MaxY As Double = -Double.MaxValue, MaxZ As Double = -Double.MaxValue

        Public Sub New()
        End Sub
        Public Sub New(ByVal inValue As Double)
            Me.New(inValue, inValue, inValue, inValue, inValue, inValue)
        End Sub
        Public Sub New(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double)
            MinX = x1 : MinY = y1 : MinZ = z1 : MaxX = x2 : MaxY = y2 : MaxZ = z2
        End Sub

        Public ReadOnly Property WidthX As Double
            Get
                Return MaxX - MinX
            End Get
        End Property

        Public Function DiagonalLength() As Double
            Return New sPoint3D(MaxX - MinX, MaxY - MinY, MaxZ - MinZ).Length
        End Function

        ''' <summary>Gives all three widths their average, about the centre, and returns it.</summary>
        Public Function AverageSize() As Double
            Dim a As Double = (MaxX - MinX + MaxY - MinY + MaxZ - MinZ) / 3
            SetWidths(a, a, a)
            Return a
        End Function

        ''' <summary>
        ''' Resizes the box about its centre: the widths are multiplied by the factors, or with
        ''' inRelative False the factors are added to them.
        ''' </summary>
        Public Sub ExpandShrink(ByVal fx As Double, ByVal fy As Double, ByVal fz As Double, Optional ByVal inRelative As Boolean = True)
            If inRelative Then
                SetWidths((MaxX - MinX) * fx, (MaxY - MinY) * fy, (MaxZ - MinZ) * fz)
            Else
                SetWidths(MaxX - MinX + fx, MaxY - MinY + fy, MaxZ - MinZ + fz)
            End If
        End Sub

        Public Sub Scale(ByVal sx As Double, ByVal sy As Double, ByVal sz As Double)
            MinX *= sx : MaxX *= sx : MinY *= sy : MaxY *= sy : MinZ *= sz : MaxZ *= sz
        End Sub

        Friend Sub Grow(ByVal p As sPoint3D)
            MinX = Math.Min(MinX, p.X) : MinY = Math.Min(MinY, p.Y) : MinZ = Math.Min(MinZ, p.Z)
            MaxX = Math.Max(MaxX, p.X) : MaxY = Math.Max(MaxY, p.Y) : MaxZ = Math.Max(MaxZ, p.Z)
        End Sub

        Private Sub SetWidths(ByVal wx As Double, ByVal wy As Double, ByVal wz As Double)
            Dim cx As Double = (MinX + MaxX) / 2, cy As Double = (MinY + MaxY) / 2, cz As Double = (MinZ + MaxZ) / 2
            MinX = cx - wx / 2 : MaxX = cx + wx / 2
            MinY = cy - wy / 2 : MaxY = cy + wy / 2
            MinZ = cz - wz / 2 : MaxZ = cz + wz / 2
        End Sub
    End Class

End Namespace
