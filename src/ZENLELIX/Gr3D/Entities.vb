Namespace Global.ZENLELIX.NAUtil.Gr3D

    ''' <summary>
    ''' Base of every mesh entity. The collection transforms an entity through MapPoints, which
    ''' applies a cGMPointMap: its MapPoint to the entity's points and its MapNormal to the normals.
    ''' </summary>
    Public MustInherit Class cGMEntity
        Public Color As Integer
        Public ParentType As String = ""

        Friend MustOverride ReadOnly Property GeomType As eGeomEntityTypes
        Friend MustOverride Sub MapPoints(ByVal inMap As cGMPointMap)
        ''' <summary>Reverses the point order (the winding), where there is one.</summary>
        Friend Overridable Sub ReverseOrder()
        End Sub

        ''' <summary>Scales about the origin; normals follow the surface (cofactor rule) and stay unit.</summary>
        Public Sub Scale(ByVal sx As Double, ByVal sy As Double, ByVal sz As Double)
            MapPoints(New cGMPointMap With {.Kind = cGMPointMap.eMapKinds.Scale, .X = sx, .Y = sy, .Z = sz})
        End Sub
    End Class

    ''' <summary>
    ''' One transformation of the points and normals of an entity. Kind says which; X, Y, Z are the
    ''' scale factors or the offsets of a move, and the other fields serve the kinds they name.
    ''' </summary>
    Friend Class cGMPointMap
        Friend Enum eMapKinds
            Scale
            Move
            Mirror
            Rotate
            Color
            Bounds
        End Enum

        Friend Kind As eMapKinds
        Friend X As Double, Y As Double, Z As Double
        Friend Plane As eMirrorPlaneTypes
        Friend Axis As eAxisDirections
        Friend Degrees As Double
        Friend Color As Integer
        Friend Bounds As sBounds3D

        ''' <summary>The point transformed; the Bounds kind keeps the point and grows Bounds by it.</summary>
        Friend Function MapPoint(ByVal p As sPoint3D) As sPoint3D
            Select Case Kind
                Case eMapKinds.Scale
                    Return p.Scaled(X, Y, Z)
                Case eMapKinds.Move
                    Return p.Scaled(1, 1, 1, X, Y, Z)
                Case eMapKinds.Mirror
                    Return p.Mirrored(Plane)
                Case eMapKinds.Rotate
                    Return p.Rotated(Axis, Degrees)
                Case eMapKinds.Color
                    Return New sPoint3D(p.X, p.Y, p.Z) With {.Color = Color}
                Case Else
                    Bounds.Grow(p)
                    Return p
            End Select
        End Function

        ''' <summary>
        ''' The normal transformed: a scale makes it follow the surface (cofactor rule) and stay
        ''' unit; a move, a colour or a bounds keeps it.
        ''' </summary>
        Friend Function MapNormal(ByVal n As sPoint3D) As sPoint3D
            Select Case Kind
                Case eMapKinds.Scale
                    Return n.Scaled(Y * Z, X * Z, X * Y).Unit()
                Case eMapKinds.Mirror
                    Return n.Mirrored(Plane)
                Case eMapKinds.Rotate
                    Return n.Rotated(Axis, Degrees)
                Case Else
                    Return n
            End Select
        End Function
    End Class

    Public Class cGMPoint
        Inherits cGMEntity
        Public Pt As sPoint3D
        Public Sub New(ByVal inPt As sPoint3D)
            Pt = inPt
        End Sub
        Friend Overrides ReadOnly Property GeomType As eGeomEntityTypes
            Get
                Return eGeomEntityTypes.Point_3D
            End Get
        End Property
        Friend Overrides Sub MapPoints(ByVal inMap As cGMPointMap)
            Pt = inMap.MapPoint(Pt)
        End Sub
    End Class

    Public Class cGMLine
        Inherits cGMEntity
        Public Pt1 As sPoint3D, Pt2 As sPoint3D
        Public Sub New(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, ByVal inParentType As String)
            Pt1 = New sPoint3D(x1, y1, z1) : Pt2 = New sPoint3D(x2, y2, z2) : ParentType = inParentType
        End Sub
        Friend Overrides ReadOnly Property GeomType As eGeomEntityTypes
            Get
                Return eGeomEntityTypes.Line
            End Get
        End Property
        Friend Overrides Sub MapPoints(ByVal inMap As cGMPointMap)
            Pt1 = inMap.MapPoint(Pt1) : Pt2 = inMap.MapPoint(Pt2)
        End Sub
        Friend Overrides Sub ReverseOrder()
            Dim p As sPoint3D = Pt1 : Pt1 = Pt2 : Pt2 = p
        End Sub
    End Class

    ''' <summary>A triangle with one normal per vertex; New sets all three to the face normal.</summary>
    Public Class cGMTriangle
        Inherits cGMEntity
        Public Pt1 As sPoint3D, Pt2 As sPoint3D, Pt3 As sPoint3D
        Public N1 As sPoint3D, N2 As sPoint3D, N3 As sPoint3D
        Public Sub New(ByVal inPt1 As sPoint3D, ByVal inPt2 As sPoint3D, ByVal inPt3 As sPoint3D)
            Pt1 = inPt1 : Pt2 = inPt2 : Pt3 = inPt3
            N1 = FaceNormal.Unit() : N2 = N1 : N3 = N1
        End Sub
        Private ReadOnly Property FaceNormal As sPoint3D
            Get
                Return Pt2.Minus(Pt1).Cross(Pt3.Minus(Pt1))
            End Get
        End Property
        ''' <summary>False for a degenerate triangle (coincident or collinear corners) or a zero normal.</summary>
        Public ReadOnly Property CheckNormalValid As Boolean
            Get
                Return FaceNormal.Length > 0.000000001 * Pt2.Minus(Pt1).Length * Pt3.Minus(Pt1).Length AndAlso
                    N1.Length > 0 AndAlso N2.Length > 0 AndAlso N3.Length > 0
            End Get
        End Property
        Friend Overrides ReadOnly Property GeomType As eGeomEntityTypes
            Get
                Return eGeomEntityTypes.Triangle
            End Get
        End Property
        Friend Overrides Sub MapPoints(ByVal inMap As cGMPointMap)
            Pt1 = inMap.MapPoint(Pt1) : Pt2 = inMap.MapPoint(Pt2) : Pt3 = inMap.MapPoint(Pt3)
            N1 = inMap.MapNormal(N1) : N2 = inMap.MapNormal(N2) : N3 = inMap.MapNormal(N3)
        End Sub
        Friend Overrides Sub ReverseOrder()
            Dim p As sPoint3D = Pt2 : Pt2 = Pt3 : Pt3 = p
            p = N2 : N2 = N3 : N3 = p
        End Sub
    End Class

    ''' <summary>A flat plate of given thickness; Points is 1-based (slot 0 unused).</summary>
    Public Class cGMPolygon
        Inherits cGMEntity
        Public Points() As sPoint3D
        Public Thickness As Double
        Public IDName As String
        Public Sub New(ByVal inIDName As String, ByVal inPoints() As sPoint3D, ByVal inThickness As Double)
            IDName = inIDName : Points = CType(inPoints.Clone(), sPoint3D()) : Thickness = inThickness
        End Sub

        ''' <summary>
        ''' Fan triangles from point 1, as a 1-based array. With inUsePlateNormal every vertex gets
        ''' the plate normal (Newell's method over all points), else each triangle keeps its own.
        ''' </summary>
        Public Function GetTriangles(ByVal inUsePlateNormal As Boolean) As cGMTriangle()
            Dim n As Integer = Points.Length - 1
            Dim r(n - 2) As cGMTriangle
            Dim pn As New sPoint3D
            For i As Integer = 1 To n
                pn = pn.Plus(Points(i).Cross(Points(i Mod n + 1)))
            Next
            pn = pn.Unit()
            For i As Integer = 1 To n - 2
                r(i) = New cGMTriangle(Points(1), Points(i + 1), Points(i + 2)) With {.Color = Color, .ParentType = ParentType}
                If inUsePlateNormal Then r(i).N1 = pn : r(i).N2 = pn : r(i).N3 = pn
            Next
            Return r
        End Function

        ''' <summary>The closed outline as lines.</summary>
        Public Function GetEdgeLines() As cGMEntities
            Dim r As New cGMEntities
            Dim n As Integer = Points.Length - 1
            For i As Integer = 1 To n
                Dim a As sPoint3D = Points(i), b As sPoint3D = Points(i Mod n + 1)
                r.Add(New cGMLine(a.X, a.Y, a.Z, b.X, b.Y, b.Z, ParentType) With {.Color = Color})
            Next
            Return r
        End Function

        Friend Overrides ReadOnly Property GeomType As eGeomEntityTypes
            Get
                Return eGeomEntityTypes.Polygon_3D
            End Get
        End Property
        Friend Overrides Sub MapPoints(ByVal inMap As cGMPointMap)
            For i As Integer = 1 To Points.Length - 1
                Points(i) = inMap.MapPoint(Points(i))
            Next
        End Sub
        Friend Overrides Sub ReverseOrder()
            Array.Reverse(Points, 1, Points.Length - 1)
        End Sub
    End Class

    ''' <summary>A caption placed from Pt1 toward Pt2.</summary>
    Public Class cGMText
        Inherits cGMEntity
        Public Caption As String
        Public Pt1 As sPoint3D, Pt2 As sPoint3D
        Public Size As Double
        Public Align As Integer
        Friend Overrides ReadOnly Property GeomType As eGeomEntityTypes
            Get
                Return eGeomEntityTypes.eText
            End Get
        End Property
        Friend Overrides Sub MapPoints(ByVal inMap As cGMPointMap)
            Pt1 = inMap.MapPoint(Pt1) : Pt2 = inMap.MapPoint(Pt2)
        End Sub
    End Class

    ''' <summary>
    ''' A 1-based collection of entities: Item(1)..Item(Count); Item(0) is Nothing. Items is the
    ''' store itself, slot 0 included.
    ''' </summary>
    Public Class cGMEntities
        Private ReadOnly m_Items As New List(Of cGMEntity) From {Nothing}

        Public Sub New()
        End Sub
        Public Sub New(ByVal inCapacity As Integer)
            m_Items.Capacity = inCapacity + 1
        End Sub

        Public ReadOnly Property Items As List(Of cGMEntity)
            Get
                Return m_Items
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return m_Items.Count - 1
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal inIndex As Integer) As cGMEntity
            Get
                Return m_Items(inIndex)
            End Get
        End Property

        Public Sub Add(ByVal inEntity As cGMEntity)
            m_Items.Add(inEntity)
        End Sub
        Public Sub Add(ByVal inEntities As cGMEntities)
            For i As Integer = 1 To inEntities.Count
                m_Items.Add(inEntities.m_Items(i))
            Next
        End Sub

        ''' <summary>A new collection holding the entities of that kind (the same objects).</summary>
        Public Function GetEntities(ByVal inType As eGeomEntityTypes) As cGMEntities
            Dim r As New cGMEntities
            For i As Integer = 1 To Count
                If m_Items(i).GeomType = inType Then r.m_Items.Add(m_Items(i))
            Next
            Return r
        End Function

        ''' <summary>Colours every entity and every point of it.</summary>
        Public Sub AssignColor(ByVal inColor As Integer)
            For i As Integer = 1 To Count
                m_Items(i).Color = inColor
            Next
            MapAll(New cGMPointMap With {.Kind = cGMPointMap.eMapKinds.Color, .Color = inColor})
        End Sub

        ''' <summary>Reflects points and normals; inReverseOrder also reverses each winding so it agrees with the reflected normals.</summary>
        Public Sub MirrorAboutAxis(ByVal inPlane As eMirrorPlaneTypes, ByVal inReverseOrder As Boolean)
            MapAll(New cGMPointMap With {.Kind = cGMPointMap.eMapKinds.Mirror, .Plane = inPlane})
            If inReverseOrder Then
                For i As Integer = 1 To Count
                    m_Items(i).ReverseOrder()
                Next
            End If
        End Sub

        Public Sub Scale(ByVal sx As Double, ByVal sy As Double, ByVal sz As Double)
            For i As Integer = 1 To Count
                m_Items(i).Scale(sx, sy, sz)
            Next
        End Sub

        ''' <summary>Turns points and normals by inDegrees about the global axis.</summary>
        Public Sub Rotate(ByVal inAxis As eAxisDirections, ByVal inDegrees As Double)
            MapAll(New cGMPointMap With {.Kind = cGMPointMap.eMapKinds.Rotate, .Axis = inAxis, .Degrees = inDegrees})
        End Sub

        Public Sub Move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
            MapAll(New cGMPointMap With {.Kind = cGMPointMap.eMapKinds.Move, .X = dx, .Y = dy, .Z = dz})
        End Sub

        ''' <summary>Grows inB by every point.</summary>
        Public Sub UpdateBounds(ByRef inB As sBounds3D)
            MapAll(New cGMPointMap With {.Kind = cGMPointMap.eMapKinds.Bounds, .Bounds = inB})
        End Sub

        ''' <summary>Applies inMap to the points and normals of every entity.</summary>
        Private Sub MapAll(ByVal inMap As cGMPointMap)
            For i As Integer = 1 To Count
                m_Items(i).MapPoints(inMap)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Triangles as vertex, facet and normal arrays (1-based, three unshared vertices a facet).
    ''' </summary>
    Public Class sGMTriangleMesh
        Private ReadOnly m_Tris As cGMEntities
        Public Sub New(ByVal inTriangles As cGMEntities)
            m_Tris = inTriangles
        End Sub
        Public Sub GetCords(ByRef n As Integer, ByRef x() As Single, ByRef y() As Single, ByRef z() As Single)
            n = 3 * m_Tris.Count
            Fill(False, x, y, z)
        End Sub
        Public Sub GetFacets(ByRef n As Integer, ByRef f(,) As Integer)
            n = m_Tris.Count
            ReDim f(n, 3)
            For i As Integer = 1 To n
                f(i, 1) = 3 * i - 2 : f(i, 2) = 3 * i - 1 : f(i, 3) = 3 * i
            Next
        End Sub
        Public Sub GetNormals(ByRef nx() As Single, ByRef ny() As Single, ByRef nz() As Single)
            Fill(True, nx, ny, nz)
        End Sub
        ''' <summary>The three corners of each triangle in turn, or with inNormals its three normals.</summary>
        Private Sub Fill(ByVal inNormals As Boolean, ByRef x() As Single, ByRef y() As Single, ByRef z() As Single)
            Dim n As Integer = 3 * m_Tris.Count
            ReDim x(n), y(n), z(n)
            n = 0
            For i As Integer = 1 To m_Tris.Count
                Dim t As cGMTriangle = CType(m_Tris(i), cGMTriangle)
                Dim aPts() As sPoint3D
                If inNormals Then
                    aPts = New sPoint3D() {t.N1, t.N2, t.N3}
                Else
                    aPts = New sPoint3D() {t.Pt1, t.Pt2, t.Pt3}
                End If
                For Each p As sPoint3D In aPts
                    n += 1 : x(n) = CSng(p.X) : y(n) = CSng(p.Y) : z(n) = CSng(p.Z)
                Next
            Next
        End Sub
    End Class

End Namespace
