Namespace Global.ZENLELIX.NAUtil.Gr3D

    ''' <summary>
    ''' Base of every mesh entity. The collection transforms an entity through MapPoints, which
    ''' applies one function to its points and another to its normals.
    ''' </summary>
    Public MustInherit Class cGMEntity
        Public Color As Integer
        Public ParentType As String = ""

        Friend MustOverride ReadOnly Property GeomType As eGeomEntityTypes
        Friend MustOverride Sub MapPoints(ByVal inPt As Func(Of sPoint3D, sPoint3D), ByVal inN As Func(Of sPoint3D, sPoint3D))
        ''' <summary>Reverses the point order (the winding), where there is one.</summary>
        Friend Overridable Sub ReverseOrder()
        End Sub

        ''' <summary>Scales about the origin; normals follow the surface (cofactor rule) and stay unit.</summary>
        Public Sub Scale(ByVal sx As Double, ByVal sy As Double, ByVal sz As Double)
            MapPoints(Function(p) p.Scaled(sx, sy, sz), Function(n) n.Scaled(sy * sz, sx * sz, sx * sy).Unit())
        End Sub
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
        Friend Overrides Sub MapPoints(ByVal inPt As Func(Of sPoint3D, sPoint3D), ByVal inN As Func(Of sPoint3D, sPoint3D))
            Pt = inPt(Pt)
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
        Friend Overrides Sub MapPoints(ByVal inPt As Func(Of sPoint3D, sPoint3D), ByVal inN As Func(Of sPoint3D, sPoint3D))
            Pt1 = inPt(Pt1) : Pt2 = inPt(Pt2)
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
        Friend Overrides Sub MapPoints(ByVal inPt As Func(Of sPoint3D, sPoint3D), ByVal inN As Func(Of sPoint3D, sPoint3D))
            Pt1 = inPt(Pt1) : Pt2 = inPt(Pt2) : Pt3 = inPt(Pt3)
            N1 = inN(N1) : N2 = inN(N2) : N3 = inN(N3)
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
        Friend Overrides Sub MapPoints(ByVal inPt As Func(Of sPoint3D, sPoint3D), ByVal inN As Func(Of sPoint3D, sPoint3D))
            For i As Integer = 1 To Points.Length - 1
                Points(i) = inPt(Points(i))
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
        Friend Overrides Sub MapPoints(ByVal inPt As Func(Of sPoint3D, sPoint3D), ByVal inN As Func(Of sPoint3D, sPoint3D))
            Pt1 = inPt(Pt1) : Pt2 = inPt(Pt2)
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
            m_Items.AddRange(inEntities.m_Items.Skip(1))
        End Sub

        ''' <summary>A new collection holding the entities of that kind (the same objects).</summary>
        Public Function GetEntities(ByVal inType As eGeomEntityTypes) As cGMEntities
            Dim r As New cGMEntities
            r.m_Items.AddRange(m_Items.Skip(1).Where(Function(e) e.GeomType = inType))
            Return r
        End Function

        ''' <summary>Colours every entity and every point of it.</summary>
        Public Sub AssignColor(ByVal inColor As Integer)
            DoAll(Sub(e) e.Color = inColor)
            MapAll(Function(p) New sPoint3D(p.X, p.Y, p.Z) With {.Color = inColor}, Function(n) n)
        End Sub

        ''' <summary>Reflects points and normals; inReverseOrder also reverses each winding so it agrees with the reflected normals.</summary>
        Public Sub MirrorAboutAxis(ByVal inPlane As eMirrorPlaneTypes, ByVal inReverseOrder As Boolean)
            MapAll(Function(p) p.Mirrored(inPlane), Function(n) n.Mirrored(inPlane))
            If inReverseOrder Then DoAll(Sub(e) e.ReverseOrder())
        End Sub

        Public Sub Scale(ByVal sx As Double, ByVal sy As Double, ByVal sz As Double)
            DoAll(Sub(e) e.Scale(sx, sy, sz))
        End Sub

        ''' <summary>Turns points and normals by inDegrees about the global axis.</summary>
        Public Sub Rotate(ByVal inAxis As eAxisDirections, ByVal inDegrees As Double)
            MapAll(Function(p) p.Rotated(inAxis, inDegrees), Function(n) n.Rotated(inAxis, inDegrees))
        End Sub

        Public Sub Move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
            MapAll(Function(p) p.Scaled(1, 1, 1, dx, dy, dz), Function(n) n)
        End Sub

        ''' <summary>Grows inB by every point.</summary>
        Public Sub UpdateBounds(ByRef inB As sBounds3D)
            Dim b As sBounds3D = inB
            MapAll(Function(p)
                       b.Grow(p)
                       Return p
                   End Function, Function(n) n)
        End Sub

        Private Sub MapAll(ByVal inPt As Func(Of sPoint3D, sPoint3D), ByVal inN As Func(Of sPoint3D, sPoint3D))
            DoAll(Sub(e) e.MapPoints(inPt, inN))
        End Sub
        Private Sub DoAll(ByVal inDo As Action(Of cGMEntity))
            For i As Integer = 1 To Count
                inDo(m_Items(i))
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
            Fill(Function(t) {t.Pt1, t.Pt2, t.Pt3}, x, y, z)
        End Sub
        Public Sub GetFacets(ByRef n As Integer, ByRef f(,) As Integer)
            n = m_Tris.Count
            ReDim f(n, 3)
            For i As Integer = 1 To n
                f(i, 1) = 3 * i - 2 : f(i, 2) = 3 * i - 1 : f(i, 3) = 3 * i
            Next
        End Sub
        Public Sub GetNormals(ByRef nx() As Single, ByRef ny() As Single, ByRef nz() As Single)
            Fill(Function(t) {t.N1, t.N2, t.N3}, nx, ny, nz)
        End Sub
        Private Sub Fill(ByVal inPts As Func(Of cGMTriangle, sPoint3D()), ByRef x() As Single, ByRef y() As Single, ByRef z() As Single)
            Dim n As Integer = 3 * m_Tris.Count
            ReDim x(n), y(n), z(n)
            n = 0
            For i As Integer = 1 To m_Tris.Count
                For Each p As sPoint3D In inPts(m_Tris(i))
                    n += 1 : x(n) = CSng(p.X) : y(n) = CSng(p.Y) : z(n) = CSng(p.Z)
                Next
            Next
        End Sub
    End Class

End Namespace
