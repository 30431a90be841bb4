' Keeps a collection of colored, lit triangles for Direct3D drawing. It stores their vertices
' three at a time in a vertex collection and numbers each triangle from a counter that only grows.
' A sorted map ties each triangle number to the key of its first vertex. A list of selection flags
' follows that map's keys in sorted order, so every add and remove has to update both.
' RefreshBuffer hands the flags, the selection count and the texture settings to the vertex
' collection, whose buffers are exposed here. The hit tests project vertices to the screen with
' the device's current viewport and transforms, then test a click point or a drag rectangle
' against each triangle.
Imports ZENLELIX.ZENLELIXCommon
Imports Microsoft.DirectX.Direct3D
Imports System.Drawing
Imports Microsoft.DirectX

Namespace DX
<cClassID("08976042-4ba7-43dc-86ce-746ace8858ac")> Public Class cGraphicsPositionNormalColoredTriangleCollection
    'Vertices are collected. Triangles are recorded
    'This is actually offset layer of information
    Dim m_D3DDev As Microsoft.DirectX.Direct3D.Device
    ''' <summary>
    ''' Maps a triangle number to the key of its first vertex. RemoveTriangle relies on the other
    ''' two vertices having the next two keys.
    ''' </summary>
    Dim m_StartingPointIndex As New SortedDictionary(Of Integer, Integer)
    ''' <summary>
    ''' One flag per live triangle, kept in the sorted key order of m_StartingPointIndex. A flag's
    ''' position is its triangle's rank among the surviving numbers, not the number itself.
    ''' </summary>
    Dim m_Selected As New List(Of Boolean)
    ''' <summary>
    ''' Counts the triangles ever added and is never decremented, so numbers freed by removal are
    ''' not reused.
    ''' </summary>
    Dim m_CurrentIndex As Integer
    ''' <summary>
    ''' Selected count as of the last RefreshBuffer call; flag changes made since then are not
    ''' reflected.
    ''' </summary>
    Dim m_SelectedTriangles As Integer
    Dim m_GraphicsPositionNormalColoredVertices As cGraphicsPositionNormalColoredVertexCollection

    'TO INCLUDE THE TEXTURE IMAGING FEATURE
    Dim m_texture As Texture
    Public Property Texture As Texture
        Get
            Return m_texture
        End Get
        Set(value As Texture)
            m_texture = value
        End Set
    End Property
    Dim m_UseTexture As Boolean
    Public Property UseTexture As Boolean
        Get
            Return m_UseTexture
        End Get
        Set(value As Boolean)
            m_UseTexture = value
        End Set
    End Property
    Dim m_UseTextureMetallicEffect As Boolean
    Public Property UseTextureMetalicEfect As Boolean
        Get
            Return m_UseTextureMetallicEffect
        End Get
        Set(value As Boolean)
            m_UseTextureMetallicEffect = value
        End Set
    End Property
    ''' <summary>
    ''' Passed to the vertex collection on every RefreshBuffer. LoadTexture changes it only when the
    ''' texture is created successfully.
    ''' </summary>
    Dim m_LengthFactor As Double = 1
    Private Property LengthFactor As Double
        Get
            Return m_LengthFactor
        End Get
        Set(value As Double)
            m_LengthFactor = value
        End Set
    End Property


    Public Property OrderTriangles As Boolean
    ''' <summary>
    ''' Returns triangle numbers ordered by the distance from the eye to each triangle's centroid,
    ''' nearest first. The triangle count is the vertex count divided by three, rounded to Integer.
    ''' The arrays are one-based, so slot 0 keeps distance 0 and number 0 and sorts ahead of every
    ''' real triangle. Array.Sort reorders newIndex in step with dis: distances 0, 5, 2 with numbers
    ''' 0, 1, 2 come back as 0, 2, 1.
    ''' </summary>
    Public Function SetTriangleOrder(m_Eye As Microsoft.DirectX.Vector3) As Integer()
        Dim NumberOfTriangles As Integer = Me.Vertices.Count / 3
        Dim x(), y(), z() As Double
        Dim dis(NumberOfTriangles) As Double
        Dim newIndex() As Integer

        ReDim x(NumberOfTriangles)
        ReDim y(NumberOfTriangles)
        ReDim z(NumberOfTriangles)
        ReDim dis(NumberOfTriangles)
        ReDim newIndex(NumberOfTriangles)


        ' The buffer is read while locked, and the Unlock after the loop has to be reached to
        ' release it.
        Dim uTriangleList() As Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalColored = VBTriangles.Lock(0, LockFlags.None)
        For i As Integer = 1 To NumberOfTriangles
            ' Triangle i reads buffer entries (i-1)*3+1 through that plus two; for example, i = 2
            ' reads entries 4, 5 and 6.
            Dim v1 As Integer = (i - 1) * 3 + 1
            Dim v2 As Integer = v1 + 1
            Dim v3 As Integer = v2 + 1
            x(i) = (uTriangleList(v1).X + uTriangleList(v2).X + uTriangleList(v3).X) / 3
            y(i) = (uTriangleList(v1).Y + uTriangleList(v2).Y + uTriangleList(v3).Y) / 3
            z(i) = (uTriangleList(v1).Z + uTriangleList(v2).Z + uTriangleList(v3).Z) / 3
            ' Straight-line distance from the centroid to the eye; only the resulting order is
            ' returned.
            dis(i) = Math.Sqrt(Math.Pow(x(i) - m_Eye.X, 2) + Math.Pow(y(i) - m_Eye.Y, 2) + Math.Pow(z(i) - m_Eye.Z, 2))
            newIndex(i) = i
        Next i
        VBTriangles.Unlock()
        Array.Sort(dis, newIndex)


        Return newIndex
    End Function
    Public ReadOnly Property VBTriangles As Microsoft.DirectX.Direct3D.VertexBuffer
        Get
            Return m_GraphicsPositionNormalColoredVertices.vbTriangles
        End Get
    End Property
    Public ReadOnly Property VBTrianglesForSelection As Microsoft.DirectX.Direct3D.VertexBuffer
        Get
            Return m_GraphicsPositionNormalColoredVertices.vbTrianglesForSelection
        End Get
    End Property
    Public ReadOnly Property Vertices As SortedDictionary(Of Integer, CustomVertex.PositionNormalColored)
        Get
            Return m_GraphicsPositionNormalColoredVertices.Vertices
        End Get
    End Property
    Public ReadOnly Property SelectedTriangles As Integer
        Get
            Return m_SelectedTriangles
        End Get
    End Property

    Public Sub New(CurrentD3DDev As Microsoft.DirectX.Direct3D.Device)
        ' The vertex collection is built on the same device that is later used for textures and
        ' projections.
        m_GraphicsPositionNormalColoredVertices = New cGraphicsPositionNormalColoredVertexCollection(CurrentD3DDev)
        m_D3DDev = CurrentD3DDev
    End Sub

    ''' <summary>
    ''' Adds three vertices and records the first one's key under the next triangle number, so the
    ''' first triangle gets 0, the next 1, and so on. A False flag is appended to keep the selection
    ''' list in step with the map.
    ''' </summary>
    Public Function AddOneTriangle(x1 As Single, y1 As Single, z1 As Single, x2 As Single, y2 As Single, z2 As Single, x3 As Single, y3 As Single, z3 As Single, nx1 As Single, ny1 As Single, nz1 As Single, nx2 As Single, ny2 As Single, nz2 As Single, nx3 As Single, ny3 As Single, nz3 As Single, color1 As Integer, color2 As Integer, color3 As Integer) As Integer
        Dim StartingPoint As Integer = m_GraphicsPositionNormalColoredVertices.AddOneVertex(x1, y1, z1, nx1, ny1, nz1, color1)
        m_GraphicsPositionNormalColoredVertices.AddOneVertex(x2, y2, z2, nx2, ny2, nz2, color2)
        m_GraphicsPositionNormalColoredVertices.AddOneVertex(x3, y3, z3, nx3, ny3, nz3, color3)
        m_CurrentIndex += 1
        m_StartingPointIndex.Add(m_CurrentIndex - 1, StartingPoint)
        m_Selected.Add(False)
        Return m_CurrentIndex - 1
    End Function

    ''' <summary>
    ''' Points come from one-based arrays, three consecutive points per triangle: with TotalPoints =
    ''' 6, points 1-3 form one triangle and 4-6 the next. The result is one-based too, with slot 0
    ''' left at 0. TotalPoints / 3 is rounded to Integer, so the code expects a multiple of three.
    ''' </summary>
    Public Function AddTriangles(TotalPoints As Integer, x() As Single, y() As Single, z() As Single,
                                 nx() As Single, ny() As Single, nz() As Single, Color() As Integer) As Integer()

        Dim IndexTriangleSet(TotalPoints / 3) As Integer
        Dim i, j As Integer
        j = 0
        For i = 1 To TotalPoints / 3
            Dim StartingPoint As Integer
            j += 1
            StartingPoint = m_GraphicsPositionNormalColoredVertices.AddOneVertex(x(j), y(j), z(j), nx(j), ny(j), nz(j), Color(j))
            j += 1
            m_GraphicsPositionNormalColoredVertices.AddOneVertex(x(j), y(j), z(j), nx(j), ny(j), nz(j), Color(j))

            j += 1
            m_GraphicsPositionNormalColoredVertices.AddOneVertex(x(j), y(j), z(j), nx(j), ny(j), nz(j), Color(j))

            m_CurrentIndex += 1
            m_StartingPointIndex.Add(m_CurrentIndex - 1, StartingPoint)
            m_Selected.Add(False)
            IndexTriangleSet(i) = m_CurrentIndex - 1

        Next i
        Return IndexTriangleSet
    End Function

    ''' <summary>
    ''' Counts the True flags and caches the count for SelectedTriangles. It then passes the count,
    ''' a snapshot of the flags, the texture settings and the length factor to the vertex
    ''' collection's RefreshBuffer. With no triangles, UBound gives -1 and the count stays 0. Always
    ''' returns True.
    ''' </summary>
    Public Function RefreshBuffer() As Boolean
        Dim HasSelection() As Boolean = m_Selected.ToArray
        Dim SelectionCount As Integer = 0
        m_SelectedTriangles = 0
        For i = 0 To UBound(HasSelection)
            If HasSelection(i) = True Then
                SelectionCount += 1
            End If
        Next i
        m_SelectedTriangles = SelectionCount
        Call m_GraphicsPositionNormalColoredVertices.RefreshBuffer(SelectionCount, HasSelection, m_UseTexture, Texture, LengthFactor)
        Return True
    End Function

    ''' <summary>
    ''' Works like the point-array overload, but each triangle's three corners come from separate
    ''' one-based arrays at the same position i, for i from 1 to TotalTriangles. Slot 0 of the
    ''' inputs is never read, and slot 0 of the result stays 0.
    ''' </summary>
    Public Function AddTriangles(TotalTriangles As Integer, x1() As Single, y1() As Single, z1() As Single, x2() As Single, _
                                 y2() As Single, z2() As Single, x3() As Single, y3() As Single, z3() As Single, _
                                 nx1() As Single, ny1() As Single, nz1() As Single, nx2() As Single, ny2() As Single, _
                                 nz2() As Single, nx3() As Single, ny3() As Single, nz3() As Single, _
                                 color1() As Integer, color2() As Integer, color3() As Integer) As Integer()

        Dim IndexTriangleSet(TotalTriangles) As Integer
        Dim i, j As Integer
        For i = 1 To TotalTriangles
            j = m_GraphicsPositionNormalColoredVertices.AddOneVertex(x1(i), y1(i), z1(i), nx1(i), ny1(i), nz1(i), color1(i))
            m_GraphicsPositionNormalColoredVertices.AddOneVertex(x2(i), y2(i), z2(i), nx2(i), ny2(i), nz2(i), color2(i))
            m_GraphicsPositionNormalColoredVertices.AddOneVertex(x3(i), y3(i), z3(i), nx3(i), ny3(i), nz3(i), color3(i))

            m_CurrentIndex += 1
            m_StartingPointIndex.Add(m_CurrentIndex - 1, j)
            m_Selected.Add(False)
            IndexTriangleSet(i) = m_CurrentIndex - 1

        Next i
        Return IndexTriangleSet
    End Function

    ''' <summary>
    ''' The flag position is read from the map's sorted keys before the map entry is removed;
    ''' reversing those steps would make IndexOf return -1 and RemoveAt throw. With triangles 0, 1
    ''' and 2, removing 1 drops flag position 1, and triangle 2's flag then sits at position 1. An
    ''' unknown number throws on the first line, before anything changes.
    ''' </summary>
    Public Function RemoveTriangle(Index As Integer) As Boolean
        Dim StartPointIndex As Integer = m_StartingPointIndex(Index)
        m_GraphicsPositionNormalColoredVertices.RemoveVertex(StartPointIndex)
        m_GraphicsPositionNormalColoredVertices.RemoveVertex(StartPointIndex + 1)
        m_GraphicsPositionNormalColoredVertices.RemoveVertex(StartPointIndex + 2)
        m_Selected.RemoveAt(m_StartingPointIndex.Keys.ToList.IndexOf(Index))
        m_StartingPointIndex.Remove(Index)
        Return True
    End Function

    ''' <summary>
    ''' Removes the triangles listed in Index(1) to Index(TotalLines), in order, with the same steps
    ''' as RemoveTriangle. An unknown number throws partway through, and the earlier entries stay
    ''' removed.
    ''' </summary>
    Public Function RemoveTriangles(TotalLines As Integer, Index() As Integer) As Boolean
        Dim StartPointIndex As Integer
        For i As Integer = 1 To TotalLines
            StartPointIndex = m_StartingPointIndex(Index(i))
            m_GraphicsPositionNormalColoredVertices.RemoveVertex(StartPointIndex)
            m_GraphicsPositionNormalColoredVertices.RemoveVertex(StartPointIndex + 1)
            m_GraphicsPositionNormalColoredVertices.RemoveVertex(StartPointIndex + 2)
            m_Selected.RemoveAt(m_StartingPointIndex.Keys.ToList.IndexOf(Index(i)))
            m_StartingPointIndex.Remove(Index(i))
        Next i


        Return True
    End Function

    ''' <summary>
    ''' As the default property, it lets callers write coll(i) = True. The argument is a position in
    ''' the flag list, not a triangle number; the two differ once a triangle other than the last is
    ''' removed. SelectedTriangles counts a change only after RefreshBuffer.
    ''' </summary>
    Default Public Property TriangleSelected(ByVal index As Integer) As Boolean
        Get
            Return m_Selected(index)
        End Get
        Set(value As Boolean)
            m_Selected(index) = value
        End Set
    End Property


    ''' <summary>
    ''' Builds a managed-pool texture with generated mipmaps from the bitmap on the stored device.
    ''' On any exception it returns False and keeps the previous texture and length factor.
    ''' UseTexture is left unchanged.
    ''' </summary>
    Public Function LoadTexture(ByVal Image As Bitmap, ByVal LengthFactor As Double) As Boolean

        Try
            m_texture = New Microsoft.DirectX.Direct3D.Texture(m_D3DDev, Image, Usage.AutoGenerateMipMap, Pool.Managed)
            m_LengthFactor = LengthFactor
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the point lies strictly inside at least one projected triangle.
    ''' minDistance gets the smallest projected depth among the vertices of all hit triangles and is
    ''' left untouched when nothing is hit. The device's transforms at call time have to match the
    ''' view the point came from.
    ''' </summary>
    Public Function PerformHitTest(ByVal x As Integer, ByVal y As Integer, ByRef minDistance As Double) As Boolean

        Dim bFound As Boolean = False
        ' The vertices at positions i, i+1 and i+2 in key order are one triangle, so gaps left in
        ' the keys by removals do not matter.
        For i As Integer = 0 To Me.m_GraphicsPositionNormalColoredVertices.Vertices.Count - 1 Step 3
            Dim v1, v2, v3 As CustomVertex.PositionNormalColored
            v1 = Me.m_GraphicsPositionNormalColoredVertices.Vertices.ElementAt(i).Value
            v2 = Me.m_GraphicsPositionNormalColoredVertices.Vertices.ElementAt(i + 1).Value
            v3 = Me.m_GraphicsPositionNormalColoredVertices.Vertices.ElementAt(i + 2).Value
            'Screen Co ordinates
            Dim x1, y1, x2, y2, x3, y3 As Single
            Dim z1, z2, z3 As Single
            Dim vt1 As New Vector3(v1.X, v1.Y, v1.Z)
            vt1.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            x1 = vt1.X
            y1 = vt1.Y
            z1 = vt1.Z

            Dim vt2 As New Vector3(v2.X, v2.Y, v2.Z)
            vt2.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            x2 = vt2.X
            y2 = vt2.Y
            z2 = vt2.Z

            Dim vt3 As New Vector3(v3.X, v3.Y, v3.Z)
            vt3.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            x3 = vt3.X
            y3 = vt3.Y
            z3 = vt3.Z

            If PointInTriangle(x1, y1, x2, y2, x3, y3, x, y) Then
                ' The first hit overwrites the caller's value; later hits can only lower it.
                If bFound = False Then
                    minDistance = Math.Min(z1, z2)
                    minDistance = Math.Min(minDistance, z3)
                Else
                    minDistance = Math.Min(minDistance, z1)
                    minDistance = Math.Min(minDistance, z2)
                    minDistance = Math.Min(minDistance, z3)

                End If
                bFound = True
            End If
        Next

        Return bFound

    End Function

    ''' <summary>
    ''' Tests a drag box against the whole collection. bFromLeft stays True only when x1 &gt;= x2
    ''' and y1 &gt;= y2; then every projected vertex must fall inside the box, and an empty
    ''' collection gives False. Otherwise one touching triangle is enough. For example, (10,10) to
    ''' (50,40) selects crossing mode with a box at X 10, Y 10, width 40, height 30.
    ''' </summary>
    Public Function PerformHitTest(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Boolean

        Dim x01, x02, y01, y02 As Integer

        Dim bFromLeft As Boolean = True

        If (x1 < x2) Or (y1 < y2) Then bFromLeft = False

        'comparisons = "Fully in box" then highlighted
        x01 = Math.Min(x1, x2)
        x02 = Math.Max(x1, x2)
        y01 = Math.Min(y1, y2)
        y02 = Math.Max(y1, y2)

        ' Rectangle.Contains treats the right and bottom edges as outside, so a vertex at x = 50
        ' in that example is not contained.
        Dim container As New Rectangle(x01, y01, x02 - x01, y02 - y01)

        For i As Integer = 0 To Me.m_GraphicsPositionNormalColoredVertices.Vertices.Count - 1 Step 3
            Dim v1, v2, v3 As CustomVertex.PositionNormalColored
            v1 = Me.m_GraphicsPositionNormalColoredVertices.Vertices.ElementAt(i).Value
            v2 = Me.m_GraphicsPositionNormalColoredVertices.Vertices.ElementAt(i + 1).Value
            v3 = Me.m_GraphicsPositionNormalColoredVertices.Vertices.ElementAt(i + 2).Value
            'Screen Co ordinates
            Dim x11, y11, x12, y12, x13, y13 As Single
            Dim vt1 As New Vector3(v1.X, v1.Y, v1.Z)
            vt1.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            x11 = vt1.X
            y11 = vt1.Y


            Dim vt2 As New Vector3(v2.X, v2.Y, v2.Z)
            vt2.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            x12 = vt2.X
            y12 = vt2.Y


            Dim vt3 As New Vector3(v3.X, v3.Y, v3.Z)
            vt3.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            x13 = vt3.X
            y13 = vt3.Y

            If bFromLeft = True Then
                ' The first vertex outside the box ends the whole test with False.
                If container.Contains(CInt(x11), CInt(y11)) = False Then Return False
                If container.Contains(CInt(x12), CInt(y12)) = False Then Return False
                If container.Contains(CInt(x13), CInt(y13)) = False Then Return False
            Else

                'From right
                If container.Contains(CInt(x11), CInt(y11)) = True Then Return True
                If container.Contains(CInt(x12), CInt(y12)) = True Then Return True
                If container.Contains(CInt(x13), CInt(y13)) = True Then Return True

                Dim triRect As Rectangle
                ' Each edge is approximated by its bounding rectangle, so overlapping an edge's
                ' bounds without touching the edge still counts as a hit. The Single coordinates
                ' are rounded to Integer.
                triRect = New Rectangle(Math.Min(x11, x12), Math.Min(y11, y12), _
                                     Math.Abs(x11 - x12), Math.Abs(y11 - y12))
                If container.IntersectsWith(triRect) = True Then Return True
                triRect = New Rectangle(Math.Min(x12, x13), Math.Min(y12, y13), _
                                    Math.Abs(x12 - x13), Math.Abs(y12 - y13))
                If container.IntersectsWith(triRect) = True Then Return True

                triRect = New Rectangle(Math.Min(x13, x11), Math.Min(y13, y11), _
                                    Math.Abs(x13 - x11), Math.Abs(y13 - y11))

                If container.IntersectsWith(triRect) = True Then Return True


            End If

        Next

        ' Reached in full-box mode only when no vertex fell outside, and in crossing mode only
        ' when nothing touched.
        Return bFromLeft AndAlso Me.m_GraphicsPositionNormalColoredVertices.Vertices.Count > 0

    End Function

    ''' <summary>
    ''' Tests whether (xp, yp) lies within db of the segment from (XI, YI) to (xj, yj). Distance
    ''' gets the perpendicular distance to the line through them. RD gets the position along the
    ''' segment, clamped to 0..1 when LimitForInSegment is True. For example, segment (0,0)-(10,0)
    ''' with point (4,3) and db 5 gives Distance 3, RD 0.4 and True.
    ''' </summary>
    Private Function FindLineSnapClick(ByRef xp As Double, ByRef yp As Double, ByRef XI As Double, ByRef YI As Double, ByRef xj As Double, ByRef yj As Double, ByRef Distance As Double, ByRef RD As Double, ByRef db As Double, Optional LimitForInSegment As Boolean = True) As Boolean
        Dim CalcDist As Boolean
        CalcDist = False
        Distance = 0
        RD = 0
        'Limit Location  of Click within LineSegmentBoundary
        Dim minx, maxx, miny, maxy As Double

        ' With LimitForInSegment, points outside the segment's bounding box, grown by db on every
        ' side, are rejected before any distance is computed.
        If XI < xj Then
            minx = XI - db
            maxx = xj + db
        Else
            minx = xj - db
            maxx = XI + db
        End If
        If LimitForInSegment = True Then
            If xp < minx Or xp > maxx Then
                Return False
            End If
        End If
        If YI < yj Then
            miny = YI - db
            maxy = yj + db
        Else
            miny = yj - db
            maxy = YI + db
        End If
        If LimitForInSegment = True Then
            If yp < miny Or yp > maxy Then
                Return False
            End If
        End If


        Dim A, B, Alenght, g, h, Bdis As Double
        'Find Perpendicular Distance

        A = xj - XI
        B = yj - YI
        Alenght = Math.Sqrt(A * A + B * B)
        g = xp - XI
        h = yp - YI
        Bdis = Math.Sqrt(g * g + h * h)
        ' A zero-length segment falls back to the distance from its single point, and RD stays 0.
        If Alenght = 0 Then
            Distance = Bdis
        Else
            ' The cross product divided by the segment length gives the perpendicular distance.
            Distance = Math.Abs((A * h - g * B) / Alenght)
        End If

        If Distance > db Then
            Return False
        Else
            CalcDist = True
            If Alenght <> 0 Then
                ' Dot product over the squared length: 0 at the start point and 1 at the end.
                ' Values outside that range put the foot of the perpendicular beyond an end.
                RD = (A * g + B * h) / (Alenght * Alenght)
                If RD < 0 Then
                    If LimitForInSegment = True Then
                        RD = 0
                    End If
                ElseIf RD > 1 Then
                    If LimitForInSegment = True Then
                        RD = 1
                    End If
                End If
            End If
        End If
        Return CalcDist
    End Function
    ''' <summary>
    ''' Barycentric test in screen space, with Z left at 0 so the dot products are two-dimensional.
    ''' u weights towards C and v towards B. For example, A(0,0), B(10,0), C(0,10) and P(2,3) give u
    ''' = 0.3 and v = 0.2, with sum 0.5, so P is inside.
    ''' </summary>
    Private Function PointInTriangle(ByVal xa As Single, ByVal ya As Single, ByVal xb As Single, ByVal _
yb As Single, ByVal xc As Single, ByVal yc As Single, ByVal xp As Single, ByVal yp As Single) As Boolean

        Dim v0, v1, v2 As New Vector3
        Dim dot00, dot01 As Single
        Dim dot02, dot11, dot12, denom As Single
        Dim u, v As Double

        v0.X = xc - xa
        v0.Y = yc - ya
        v1.X = xb - xa
        v1.Y = yb - ya
        v2.X = xp - xa
        v2.Y = yp - ya

        dot00 = Vector3.Dot(v0, v0)
        dot01 = Vector3.Dot(v0, v1)
        dot02 = Vector3.Dot(v0, v2)
        dot11 = Vector3.Dot(v1, v1)
        dot12 = Vector3.Dot(v1, v2)

        ' This determinant is zero for a collinear or collapsed triangle, which is treated as
        ' containing nothing.
        If (dot00 * dot11 - dot01 * dot01) > 0 Then
            denom = 1 / (dot00 * dot11 - dot01 * dot01)
            u = (dot11 * dot02 - dot01 * dot12) * denom
            v = (dot00 * dot12 - dot01 * dot02) * denom
        Else
            Return False
        End If

        ' The comparisons are strict, so points on an edge or corner count as outside.
        Return (u > 0) And (v > 0) And (u + v < 1)
    End Function
    ''' <summary>
    ''' Calls Finalize, then disposes the vertex collection that holds the buffers exposed by
    ''' VBTriangles and VBTrianglesForSelection.
    ''' </summary>
    Public Sub Dispose()
        Finalize()
        m_GraphicsPositionNormalColoredVertices.Dispose()
    End Sub

End Class
End Namespace
