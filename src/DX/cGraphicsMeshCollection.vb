' Builds Direct3D meshes of position-normal-colored triangles on one device, stores them under
' increasing integer keys, and tests them against a screen point or screen rectangle for picking.
' Each AddOneMesh overload copies vertices and 0-based 16-bit face indices into a new managed mesh
' and stores it under the next counter value; RemoveMesh and RemoveMeshes take that value as the
' key. The default property and both hit tests walk the meshes by position in ascending key order.
' Both hit tests read the device's current viewport, projection, view and world transforms at call
' time, so every mesh is picked as if drawn with that one world transform. The rectangle test
' calls MeshLinesSelectionWindowIntersection, which uses FindIntersectionPoint, only when neither
' a mesh's projected box nor its vertices settle the result.
Option Explicit On
Imports SAP2000v18
Imports System.Math
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Namespace DX
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("0a76315d-f948-4e6d-ab77-32011ff815c6")> _
Public Class cGraphicsMeshCollection
    ''' <summary>
    ''' Meshes keyed by the counter value current when each was added; a SortedDictionary keeps
    ''' positional walks in ascending key order.
    ''' </summary>
    Private m_MeshIndex As SortedDictionary(Of Int32, Mesh)
    ''' <summary>
    ''' Counter for the next key; it only grows, so keys of removed meshes are never handed out
    ''' again.
    ''' </summary>
    Private m_CurrentIndex As Int32
    ''' <summary>
    ''' Device that creates every mesh and whose viewport and transforms drive all projection in the
    ''' hit tests.
    ''' </summary>
    Private m_D3DDev As Direct3D.Device
    Private m_Mat As Matrix
    Private m_Material As Direct3D.Material

    ''' <summary>
    ''' Looks up by position, not by key: ElementAt walks the sorted entries, so after RemoveMesh(0)
    ''' position 0 holds key 1. A position outside 0 to Count-1 throws.
    ''' </summary>
    Default ReadOnly Property CurrentMesh(ByVal index As Int32) As Mesh
        Get
            Return m_MeshIndex.ElementAt(index).Value
        End Get
    End Property

    Public ReadOnly Property Size() As Integer
        Get
            Return m_MeshIndex.Count
        End Get
    End Property

    Public ReadOnly Property Matrix() As Matrix
        Get
            Return m_Mat
        End Get
    End Property

    Public Property Material() As Direct3D.Material
        Get
            Material = m_Material
        End Get
        Set(ByVal value As Direct3D.Material)
            m_Material = value
        End Set
    End Property

    ''' <summary>
    ''' The number of meshes currently held, the same as Size. Removed meshes are not counted.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Count = m_MeshIndex.Count
        End Get
    End Property

    Public Sub New(ByVal CurrentD3DDev As Direct3D.Device)
        m_MeshIndex = New SortedDictionary(Of Int32, Mesh)()
        m_CurrentIndex = 0
        m_D3DDev = CurrentD3DDev
        ' Starts as identity; SetRotateThenTranslateMatrix returns a new matrix and does not
        ' assign this field.
        m_Mat = Matrix.Identity
        m_Material = New Microsoft.DirectX.Direct3D.Material()
    End Sub

    ''' <summary>
    ''' Indices is read as rows 1 to NumberFaces and columns 1 to 3 of 1-based vertex numbers, and
    ''' X, Y, Z and Color as elements 1 to NumberVerts. Every vertex gets the fixed normal (0, 0,
    ''' 1).
    ''' </summary>
    Public Function AddOneMesh(ByVal NumberVerts As Int32, ByVal NumberFaces As Int32, _
                               ByVal Indices(,) As Int32, _
                               ByVal X() As Single, _
                               ByVal Y() As Single, _
                               ByVal Z() As Single, ByVal Color() As Int32, ByVal Materialcolor As Int32) As Int32
        Dim index As Int32
        Dim p As Short()
        ' Three 16-bit entries per face; the mesh is created without the 32-bit index flag, so
        ' each vertex number minus one must fit in a Short.
        ReDim p(3 * NumberFaces - 1)
        Dim v As Int32 = 0
        With Me
            For index = 1 To NumberFaces
                ' Converts 1-based vertex numbers to the 0-based form Direct3D uses; for example,
                ' row (1, 2, 3) becomes 0, 1, 2.
                p(v) = Indices(index, 1) - 1
                v = v + 1
                p(v) = Indices(index, 2) - 1
                v = v + 1
                p(v) = Indices(index, 3) - 1
                v = v + 1
            Next

            Const FVF = CustomVertex.PositionNormalColored.Format
            Dim Mesh As Mesh

            Mesh = New Mesh(NumberFaces, NumberVerts, MeshFlags.Managed, FVF, m_D3DDev)

            Dim g As GraphicsStream
            Using vb As VertexBuffer = Mesh.VertexBuffer
                g = vb.Lock(0, 0, 0)
                For index = 1 To NumberVerts Step 1
                    ' Vertices are written in order into the locked buffer, so the k-th Write
                    ' becomes vertex k-1, matching the shifted indices.
                    g.Write(New CustomVertex.PositionNormalColored(X(index), Y(index), Z(index), 0!, 0.0!, 1.0!, Color(index)))
                Next
                vb.Unlock()
            End Using

            Dim ib As Short()

            ib = Mesh.LockIndexBuffer(GetType(Short), 0, New Integer() {Mesh.NumberFaces * 3})

            For index = 0 To 3 * NumberFaces - 1 Step 1
                ib(index) = p(index)
            Next

            Mesh.UnlockIndexBuffer()

            ' The new mesh is stored under the old counter value, which is also returned, so the
            ' first mesh gets key 0.
            m_CurrentIndex += 1
            m_MeshIndex.Add(m_CurrentIndex - 1, Mesh)
            Return m_CurrentIndex - 1

        End With
    End Function

    ''' <summary>
    ''' Same layout as the first overload, plus per-vertex normals from NX, Ny and Nz. Each color
    ''' keeps its RGB, and its alpha is replaced by Transparency, which must be 0 to 255.
    ''' </summary>
    Public Function AddOneMesh(ByVal NumberVerts As Int32, ByVal NumberFaces As Int32, _
                               ByVal Indices(,) As Int32, _
                               ByVal X() As Single, _
                               ByVal Y() As Single, _
                               ByVal Z() As Single, _
                               ByVal Color() As Int32, _
                               ByVal NX() As Single, _
                               ByVal Ny() As Single, _
                               ByVal Nz() As Single, ByVal Materialcolor As Int32, Optional ByVal Transparency As Int32 = 255) As Int32
        Dim index As Int32
        Dim p As Short()
        ReDim p(3 * NumberFaces - 1)
        Dim v As Int32 = 0
        With Me
            For index = 1 To NumberFaces
                p(v) = Indices(index, 1) - 1
                v = v + 1
                p(v) = Indices(index, 2) - 1
                v = v + 1
                p(v) = Indices(index, 3) - 1
                v = v + 1
            Next

            Const FVF = CustomVertex.PositionNormalColored.Format
            Dim Mesh As Mesh

            Mesh = New Mesh(NumberFaces, NumberVerts, MeshFlags.Managed, FVF, m_D3DDev)

            Dim g As GraphicsStream
            Using vb As VertexBuffer = Mesh.VertexBuffer
                g = vb.Lock(0, 0, 0)
                For index = 1 To NumberVerts
                    Dim ColorTemp As Drawing.Color = Drawing.Color.FromArgb(Color(index))
                    ' For example, Color &HFF102030 with Transparency 128 gives &H80102030.
                    Dim TransColor As Integer = Drawing.Color.FromArgb(Transparency, ColorTemp.R, ColorTemp.G, ColorTemp.B).ToArgb
                    g.Write(New CustomVertex.PositionNormalColored(X(index), Y(index), Z(index), NX(index), Ny(index), Nz(index), TransColor))
                Next
                vb.Unlock()
            End Using

            Dim ib As Short()

            ib = DirectCast(Mesh.LockIndexBuffer(GetType(Short), LockFlags.None, New Integer() {Mesh.NumberFaces * 3}), Short())

            For index = 0 To 3 * NumberFaces - 1
                ib(index) = p(index)
            Next

            Mesh.UnlockIndexBuffer()

            m_CurrentIndex += 1
            m_MeshIndex.Add(m_CurrentIndex - 1, Mesh)
            Return m_CurrentIndex - 1

        End With
    End Function

    ''' <summary>
    ''' Builds an unindexed triangle list: each triangle from the 1-based tTris gets its own three
    ''' vertices, with coordinates divided by xApp.CordFactor.
    ''' </summary>
    Public Function AddOneMesh(ByVal tTris As ZENLELIX.NAUtil.Gr3D.cGMEntities, ByVal inClr As System.Int32, ByVal inUsePointColor As Boolean, ByVal inUseMetalic As Boolean, Optional ByVal Transparency As Int32 = 255) As Int32
        Dim intNumberOfTriangles As Int32 = tTris.Count
        ' Caps at 10922 triangles because 10922 * 3 = 32766 vertices keeps the highest index,
        ' 32765, within a 16-bit Short; 10923 triangles would need index 32768. Triangles past the
        ' cap are dropped.
        If intNumberOfTriangles >= 10922 Then intNumberOfTriangles = 10922
        Dim TotalVerts As Int32 = intNumberOfTriangles * 3
        ' An empty collection adds nothing and returns the counter unchanged.
        If intNumberOfTriangles = 0 Then Return m_CurrentIndex
        ' For example, a CordFactor of 1000 turns a coordinate of 2500 into 2.5.
        Dim CordFactor As Double = 1 / xApp.CordFactor

        Dim i As Int32

        Dim p As Int16()
        ReDim p(3 * intNumberOfTriangles - 1)
        Dim v As Int32 = 0
        For i = 1 To intNumberOfTriangles
            ' Triangle i uses vertices 3(i-1) to 3(i-1)+2, the same order in which they are
            ' written below.
            Dim SelectIndex As Int32 = (i - 1) * 3
            p(v + 0) = SelectIndex + 0
            p(v + 1) = SelectIndex + 1
            p(v + 2) = SelectIndex + 2
            v += 3
        Next

        Const FVF = CustomVertex.PositionNormalColored.Format
        Dim Mesh As Mesh
        Mesh = New Mesh(intNumberOfTriangles, TotalVerts, MeshFlags.Managed, FVF, m_D3DDev)
        Dim g As GraphicsStream
        Using vb As VertexBuffer = Mesh.VertexBuffer
            g = vb.Lock(0, 0, 0)
            For i = 1 To intNumberOfTriangles
                Dim Triangle As ZENLELIX.NAUtil.Gr3D.cGMTriangle = DirectCast(tTris(i), ZENLELIX.NAUtil.Gr3D.cGMTriangle)
                ' At full opacity, colors pass through unchanged, either per point or inClr. Below
                ' 255, per-point colors are always used with their alpha replaced, and
                ' inUsePointColor is not consulted.
                If Transparency = 255 Then
                    If inUsePointColor Then
                        g.Write(New CustomVertex.PositionNormalColored(Triangle.Pt1.X * CordFactor, Triangle.Pt1.Y * CordFactor, Triangle.Pt1.Z * CordFactor, Triangle.N1.X, Triangle.N1.Y, Triangle.N1.Z, Triangle.Pt1.Color))
                        g.Write(New CustomVertex.PositionNormalColored(Triangle.Pt2.X * CordFactor, Triangle.Pt2.Y * CordFactor, Triangle.Pt2.Z * CordFactor, Triangle.N2.X, Triangle.N2.Y, Triangle.N2.Z, Triangle.Pt2.Color))
                        g.Write(New CustomVertex.PositionNormalColored(Triangle.Pt3.X * CordFactor, Triangle.Pt3.Y * CordFactor, Triangle.Pt3.Z * CordFactor, Triangle.N3.X, Triangle.N3.Y, Triangle.N3.Z, Triangle.Pt3.Color))
                    Else
                        g.Write(New CustomVertex.PositionNormalColored(Triangle.Pt1.X * CordFactor, Triangle.Pt1.Y * CordFactor, Triangle.Pt1.Z * CordFactor, Triangle.N1.X, Triangle.N1.Y, Triangle.N1.Z, inClr))
                        g.Write(New CustomVertex.PositionNormalColored(Triangle.Pt2.X * CordFactor, Triangle.Pt2.Y * CordFactor, Triangle.Pt2.Z * CordFactor, Triangle.N2.X, Triangle.N2.Y, Triangle.N2.Z, inClr))
                        g.Write(New CustomVertex.PositionNormalColored(Triangle.Pt3.X * CordFactor, Triangle.Pt3.Y * CordFactor, Triangle.Pt3.Z * CordFactor, Triangle.N3.X, Triangle.N3.Y, Triangle.N3.Z, inClr))
                    End If
                Else
                    Dim ColorTemp As Drawing.Color = Drawing.Color.Black
                    Dim TransColor As Int32 = 0
                    ColorTemp = Drawing.Color.FromArgb(Triangle.Pt1.Color)
                    TransColor = Drawing.Color.FromArgb(Transparency, ColorTemp.R, ColorTemp.G, ColorTemp.B).ToArgb
                    g.Write(New CustomVertex.PositionNormalColored(Triangle.Pt1.X * CordFactor, Triangle.Pt1.Y * CordFactor, Triangle.Pt1.Z * CordFactor, Triangle.N1.X, Triangle.N1.Y, Triangle.N1.Z, TransColor))
                    ColorTemp = Drawing.Color.FromArgb(Triangle.Pt2.Color)
                    TransColor = Drawing.Color.FromArgb(Transparency, ColorTemp.R, ColorTemp.G, ColorTemp.B).ToArgb
                    g.Write(New CustomVertex.PositionNormalColored(Triangle.Pt2.X * CordFactor, Triangle.Pt2.Y * CordFactor, Triangle.Pt2.Z * CordFactor, Triangle.N2.X, Triangle.N2.Y, Triangle.N2.Z, TransColor))
                    ColorTemp = Drawing.Color.FromArgb(Triangle.Pt3.Color)
                    TransColor = Drawing.Color.FromArgb(Transparency, ColorTemp.R, ColorTemp.G, ColorTemp.B).ToArgb
                    g.Write(New CustomVertex.PositionNormalColored(Triangle.Pt3.X * CordFactor, Triangle.Pt3.Y * CordFactor, Triangle.Pt3.Z * CordFactor, Triangle.N3.X, Triangle.N3.Y, Triangle.N3.Z, TransColor))
                End If
            Next
            vb.Unlock()
        End Using

        Dim ib As Short()

        ib = DirectCast(Mesh.LockIndexBuffer(GetType(Short), 0, New Integer() {Mesh.NumberFaces * 3}), Short())

        For i = 0 To 3 * intNumberOfTriangles - 1
            ib(i) = p(i)
        Next
        Mesh.UnlockIndexBuffer()
        m_CurrentIndex += 1
        m_MeshIndex.Add(m_CurrentIndex - 1, Mesh)
        ' Unlike the other overloads, this returns the counter after the increment, one more than
        ' the key the mesh was stored under.
        Return m_CurrentIndex
    End Function

    Public Function SetRotateThenTranslateMatrix(ByVal Ux As Single, ByVal UY As Single, ByVal Uz As Single, ByVal Rx As Single, ByVal Ry As Single, ByVal Rz As Single) As Matrix
        Dim xmat As Matrix
        Dim ymat As Matrix
        Dim zmat As Matrix
        xmat = Matrix.RotationAxis(New Vector3(1, 0, 0), Rx)
        ymat = Matrix.RotationAxis(New Vector3(0, 1, 0), Ry)
        zmat = Matrix.RotationAxis(New Vector3(0, 0, 1), Rz)

        ' Direct3D multiplies row vectors, so this rotates about X, then Y, then Z, by angles in
        ' radians, and then translates.
        Return xmat * ymat * zmat * Matrix.Translation(Ux, UY, Uz)
    End Function

    ''' <summary>
    ''' Returns True if the ray under the screen point hits any mesh, and sets minDistance to the
    ''' nearest hit. When nothing is hit, minDistance is left untouched.
    ''' </summary>
    Public Function PerformHitTest(ByVal x As Int32, ByVal y As Int32, ByRef minDistance As Double) As Boolean
        PerformHitTest = False
        ' Clamps the point into the viewport so the unprojected ray stays inside the view volume.
        If x < 0 Then x = 0
        If y < 0 Then y = 0
        If x > m_D3DDev.Viewport.Width Then x = m_D3DDev.Viewport.Width
        If y > m_D3DDev.Viewport.Height Then y = m_D3DDev.Viewport.Height

        Dim index As Int32
        Dim Ray As Vector3
        Dim RayOrigin As Vector3
        ' Depth 0 and depth 1 are the near and far planes, so the two unprojected points span the
        ' view along the pixel's line of sight.
        RayOrigin = New Vector3(CSng(x), CSng(y), 0)

        Dim RayEnd As Vector3
        RayEnd = New Vector3(CSng(x), CSng(y), 1)
        ' Unprojecting through the World transform puts the ray in the meshes' own coordinates,
        ' where Mesh.Intersect tests their vertices.
        RayOrigin.Unproject(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)

        RayEnd.Unproject(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)

        ' The direction is normalized, so each hit distance is measured in those same units from
        ' the near-plane point.
        Ray = New Vector3(RayEnd.X - RayOrigin.X, RayEnd.Y - RayOrigin.Y, RayEnd.Z - RayOrigin.Z)
        Ray.Normalize()

        For index = 0 To Me.Count - 1
            Dim d As Direct3D.IntersectInformation
            If m_MeshIndex.ElementAt(index).Value.Intersect(RayOrigin, Ray, d) Then
                If Not PerformHitTest Then
                    ' The first hit seeds minDistance; later hits keep only the smaller distance,
                    ' because Intersect reports each mesh's closest hit.
                    minDistance = d.Dist
                    PerformHitTest = True
                Else
                    minDistance = Math.Min(minDistance, d.Dist)
                End If
            End If

        Next


    End Function

    ''' <summary>
    ''' Rectangle pick in screen pixels. Dragging with x2 &gt;= x1 and y2 &gt;= y1 selects
    ''' containment mode; any other drag direction selects touch mode. Meshes are checked in key
    ''' order, and the first one that settles the outcome ends the call.
    ''' </summary>
    Public Function PerformHitTest(ByVal x1 As Int32, ByVal y1 As Int32, ByVal x2 As Int32, ByVal y2 As Int32) As Boolean
        Dim IsCompletelyContained As Boolean = False
        Dim index As Int32
        ' True means containment mode, where a mesh must lie inside; False means touch mode, where
        ' any overlap counts.
        Dim ContainOrTouch As Boolean = True
        If x2 < x1 Then ContainOrTouch = False
        If y2 < y1 Then ContainOrTouch = False
        ' The corners are ordered after the mode is chosen, so later tests are independent of drag
        ' direction.
        Dim Minx As Single = Math.Min(x2, x1)
        Dim Maxx As Single = Math.Max(x2, x1)
        Dim Miny As Single = Math.Min(y2, y1)
        Dim Maxy As Single = Math.Max(y2, y1)

        Dim vMins As Vector3
        Dim vMaxs As Vector3

        For index = 0 To Me.Count - 1
            Dim m As Mesh = m_MeshIndex.ElementAt(index).Value
            ' Object-space box, locking and releasing the vertex buffer only for this computation.
            Geometry.ComputeBoundingBox(m.VertexBuffer.Lock(0, 0, 0), m.NumberVertices, m.VertexFormat, vMins, vMaxs)
            m.VertexBuffer.Unlock()
            ' Only these two opposite corners are projected, and their screen X/Y span stands in
            ' for the mesh's screen box.
            vMins.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            vMaxs.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)


            IsCompletelyContained = False

            Dim MinX0 As Single = Math.Min(vMins.X, vMaxs.X)
            Dim MinY0 As Single = Math.Min(vMins.Y, vMaxs.Y)
            Dim MaxX0 As Single = Math.Max(vMins.X, vMaxs.X)
            Dim MaxY0 As Single = Math.Max(vMins.Y, vMaxs.Y)

            ' Each of these four checks finds a screen box entirely to one side of the rectangle.
            ' In containment mode, such a mesh ends the call with False; in touch mode, the mesh
            ' goes on to the finer tests.
            If MinX0 > Maxx Then
                If ContainOrTouch = True Then Return False
            End If

            If MaxX0 < Minx Then
                If ContainOrTouch = True Then Return False
            End If

            If MinY0 > Maxy Then
                If ContainOrTouch = True Then Return False
            End If

            If MaxY0 < Miny Then
                If ContainOrTouch = True Then Return False
            End If

            ' A screen box inside the rectangle returns True at once in either mode, without
            ' visiting later meshes.
            If Minx <= MinX0 AndAlso Maxx >= MaxX0 AndAlso Miny <= MinY0 AndAlso Maxy >= MaxY0 Then
                IsCompletelyContained = True
                Return True
            Else

                Dim SomethingOutside As Boolean = False
                Dim vertices As CustomVertex.PositionNormalColored() = CType(m.LockVertexBuffer(GetType(CustomVertex.PositionNormalColored), 0, New Integer() {m.NumberVertices}), CustomVertex.PositionNormalColored())
                ' In touch mode, the loop stops at the first vertex inside. In containment mode,
                ' it visits every vertex, and IsCompletelyContained ends up reflecting only the
                ' last one.
                For jj = 0 To m.NumberVertices - 1
                    IsCompletelyContained = False
                    Dim Vect As New Vector3(vertices(jj).X, vertices(jj).Y, vertices(jj).Z)
                    Vect.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
                    ' X bounds are inclusive and Y bounds exclusive, so a vertex exactly on the
                    ' top or bottom edge counts as outside.
                    If Vect.X >= Minx AndAlso Vect.X <= Maxx AndAlso Vect.Y > Miny AndAlso Vect.Y < Maxy Then
                        IsCompletelyContained = True
                        If Not ContainOrTouch Then Exit For
                    End If
                    If Not IsCompletelyContained Then SomethingOutside = True
                Next
                ' The edge crossing test runs only in touch mode and only when no vertex landed
                ' inside the rectangle.
                If Not IsCompletelyContained AndAlso Not ContainOrTouch Then

                    Dim tindex As Int16() = CType(m.LockIndexBuffer(GetType(Int16), 0, New Integer() {m.NumberFaces * 3}), Int16())
                    If MeshLinesSelectionWindowIntersection(m, Minx, Miny, Maxx, Maxy, vertices, tindex) Then
                        IsCompletelyContained = True
                    End If
                    m.UnlockIndexBuffer()
                End If

                ' Unlocked after the edge test, because vertices is a view of this locked buffer.
                m.UnlockVertexBuffer()

                ' In touch mode, an inside vertex or a crossing edge selects. In containment mode,
                ' any outside vertex rejects; otherwise the loop goes on to the next mesh.
                If IsCompletelyContained AndAlso Not ContainOrTouch Then
                    Return True
                End If
                If SomethingOutside Then
                    If ContainOrTouch Then Return False
                End If

            End If

        Next
        ' With no meshes this is False. In containment mode, reaching here means no visited vertex
        ' was outside, so the result comes from the last mesh's final vertex.
        Return IsCompletelyContained
    End Function

    ''' <summary>
    ''' Tests each triangle's three projected edges against the four rectangle sides and stops at
    ''' the first crossing. vertices holds the mesh vertices and faceIndices holds the 0-based
    ''' indices, three per face.
    ''' </summary>
    Private Function MeshLinesSelectionWindowIntersection(ByVal m As Mesh, ByVal xmin As Single, ByVal ymin As Single, ByVal xmax As Single, ByVal ymax As Single, ByVal vertices As CustomVertex.PositionNormalColored(), ByVal faceIndices As Int16()) As Boolean
        Dim LineLineIntersectFound As Boolean = False
        ' TT walks faceIndices one entry at a time across the three reads per face; jj only counts
        ' faces.
        Dim TT As Int32 = 0
        Dim r As Single
        Dim s As Single
        For jj = 0 To (m.NumberFaces * 3) - 1 Step 3
            Dim V0 As New Vector3(vertices(faceIndices(TT)).X, vertices(faceIndices(TT)).Y, vertices(faceIndices(TT)).Z)
            TT += 1
            Dim V1 As New Vector3(vertices(faceIndices(TT)).X, vertices(faceIndices(TT)).Y, vertices(faceIndices(TT)).Z)
            TT += 1
            Dim V2 As New Vector3(vertices(faceIndices(TT)).X, vertices(faceIndices(TT)).Y, vertices(faceIndices(TT)).Z)
            TT += 1
            ' Vertices are projected per face, so a vertex shared by several faces is projected
            ' once for each of them.
            V0.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            V1.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            V2.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)

            ' Twelve segment tests: edges V0-V1, V0-V2 and V1-V2, each against the bottom, right,
            ' top and left sides. The r and s outputs are not used.
            If FindIntersectionPoint(xmin, ymin, xmax, ymin, V0.X, V0.Y, V1.X, V1.Y, r, s) Then LineLineIntersectFound = True : Exit For
            If FindIntersectionPoint(xmax, ymin, xmax, ymax, V0.X, V0.Y, V1.X, V1.Y, r, s) Then LineLineIntersectFound = True : Exit For
            If FindIntersectionPoint(xmax, ymax, xmin, ymax, V0.X, V0.Y, V1.X, V1.Y, r, s) Then LineLineIntersectFound = True : Exit For
            If FindIntersectionPoint(xmin, ymax, xmin, ymin, V0.X, V0.Y, V1.X, V1.Y, r, s) Then LineLineIntersectFound = True : Exit For
            If FindIntersectionPoint(xmin, ymin, xmax, ymin, V0.X, V0.Y, V2.X, V2.Y, r, s) Then LineLineIntersectFound = True : Exit For
            If FindIntersectionPoint(xmax, ymin, xmax, ymax, V0.X, V0.Y, V2.X, V2.Y, r, s) Then LineLineIntersectFound = True : Exit For
            If FindIntersectionPoint(xmax, ymax, xmin, ymax, V0.X, V0.Y, V2.X, V2.Y, r, s) Then LineLineIntersectFound = True : Exit For
            If FindIntersectionPoint(xmin, ymax, xmin, ymin, V0.X, V0.Y, V2.X, V2.Y, r, s) Then LineLineIntersectFound = True : Exit For
            If FindIntersectionPoint(xmin, ymin, xmax, ymin, V1.X, V1.Y, V2.X, V2.Y, r, s) Then LineLineIntersectFound = True : Exit For
            If FindIntersectionPoint(xmax, ymin, xmax, ymax, V1.X, V1.Y, V2.X, V2.Y, r, s) Then LineLineIntersectFound = True : Exit For
            If FindIntersectionPoint(xmax, ymax, xmin, ymax, V1.X, V1.Y, V2.X, V2.Y, r, s) Then LineLineIntersectFound = True : Exit For
            If FindIntersectionPoint(xmin, ymax, xmin, ymin, V1.X, V1.Y, V2.X, V2.Y, r, s) Then LineLineIntersectFound = True : Exit For
        Next
        Return LineLineIntersectFound

    End Function


    ''' <summary>
    ''' Tests whether segment (xi1, yi1)-(xj1, yj1) crosses segment (xi2, yi2)-(xj2, yj2), writing
    ''' their fractional positions to r and s. The coordinates are only read, even though they are
    ''' passed ByRef.
    ''' </summary>
    Private Function FindIntersectionPoint(ByRef xi1 As Single, ByRef yi1 As Single, ByRef xj1 As Single, ByRef yj1 As Single, ByRef xi2 As Single, ByRef yi2 As Single, ByRef xj2 As Single, ByRef yj2 As Single, ByRef r As Single, ByRef s As Single) As Boolean
        FindIntersectionPoint = False
        Dim denom As Double
        ' The cross product of the two direction vectors; it is zero when the segments are
        ' parallel or collinear.
        denom = (xj1 - xi1) * (yj2 - yi2) - (xj2 - xi2) * (yj1 - yi1)
        ' Do not calculate any point of intersection for ParallelLines
        ' Since there will be too many on a Point, or None if the lines do not intersected
        If Abs(denom) < 0.000001 Then Exit Function
        ' Here r is the fraction along the first segment and s along the second. For example,
        ' (0,0)-(10,0) against (5,-5)-(5,5) gives denom 100, r = 50/100 = 0.5 and s = 50/100 =
        ' 0.5.
        r = ((xi2 - xi1) * (yj2 - yi2) - (xj2 - xi2) * (yi2 - yi1)) / denom
        s = ((xi2 - xi1) * (yj1 - yi1) - (xj1 - xi1) * (yi2 - yi1)) / denom
        ' Both fractions in [0, 1] put the crossing on both segments, and touching at an endpoint
        ' counts.
        If ((r >= 0) And (r <= 1)) And ((s >= 0) And (s <= 1)) Then
            FindIntersectionPoint = True
        End If
    End Function

    ''' <summary>
    ''' Removes by the key from AddOneMesh, not by position. A missing key is ignored, and the
    ''' result is always True.
    ''' </summary>
    Public Function RemoveMesh(ByVal Index As Int32) As Boolean
        m_MeshIndex.Remove(Index)
        Return True
    End Function

    ''' <summary>
    ''' Reads Index(1) to Index(TotalMeshes) as keys, so element 0 is not used.
    ''' </summary>
    Public Function RemoveMeshes(ByVal TotalMeshes As Int32, ByVal Index() As Int32) As Boolean
        Dim i As Int32
        For i = 1 To TotalMeshes
            m_MeshIndex.Remove(Index(i))
        Next
        Return True
    End Function
    ''' <summary>
    ''' Only calls Finalize on this object; it does not itself touch m_MeshIndex or the device.
    ''' </summary>
    Public Sub Dispose()
        Finalize()
    End Sub

End Class
End Namespace
