' Holds position-normal-colored vertices keyed by insertion number and turns them into Direct3D
' vertex buffers for drawing. AddOneVertex and AddVertices take keys from a counter that only
' grows. The remove methods delete by key, so the sorted dictionary stays in insertion order but
' may have gaps. Changes reach the buffers only when RefreshBuffer runs. It rebuilds vbTriangles
' from the vertices in key order, either colored or with texture coordinates taken from edge
' lengths; in the colored case it also writes grey copies of the selected triangles into
' vbTrianglesForSelection. Both buffers are filled from slot 1, slot 0 is left unused, and each
' three consecutive vertices form one triangle.
Imports System.Drawing
Imports System.Drawing.Color
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports ZENLELIX.ZENLELIXCommon
Imports System.Runtime.InteropServices

Namespace DX
    <cClassID("f5ed3462-eb40-43b9-ba9a-b95e55d81b61")> _
    Public Class cGraphicsPositionNormalColoredVertexCollection
        ''' <summary>
        ''' Keys are the counter values handed out on add, so sorting by key keeps Values in the
        ''' order the vertices were added.
        ''' </summary>
        Private m_PositionNormalColoredVertex As SortedDictionary(Of Integer, CustomVertex.PositionNormalColored)
        ''' <summary>
        ''' Next key to hand out. Removal never lowers it, so a removed key is not reused and later
        ''' vertices still sort after earlier ones.
        ''' </summary>
        Private m_CurrentIndex As Integer = 0
        ''' <summary>
        ''' Replaced on each RefreshBuffer. It holds PositionNormalColored or PositionNormalTextured
        ''' vertices, depending on the branch taken.
        ''' </summary>
        Private m_vbTriangles As VertexBuffer
        ''' <summary>
        ''' Rebuilt only in the untextured branch of RefreshBuffer; a textured refresh leaves the
        ''' previous selection buffer in place.
        ''' </summary>
        Private m_vbTrianglesForSelection As VertexBuffer
        Private m_D3DDev As Device

        Public Sub New(ByVal CurrentD3DDev As Device)
            Me.m_PositionNormalColoredVertex = New SortedDictionary(Of Integer, CustomVertex.PositionNormalColored)
            m_D3DDev = CurrentD3DDev
        End Sub

        ''' <summary>
        ''' Returns the dictionary itself, so changes a caller makes to it show up in the next
        ''' RefreshBuffer.
        ''' </summary>
        Public Function Vertices() As SortedDictionary(Of Integer, CustomVertex.PositionNormalColored)
            Return m_PositionNormalColoredVertex
        End Function

        Public ReadOnly Property vbTriangles() As VertexBuffer
            Get
                Return m_vbTriangles
            End Get
        End Property

        Public ReadOnly Property vbTrianglesForSelection() As VertexBuffer
            Get
                Return m_vbTrianglesForSelection
            End Get
        End Property

        Public Function AddOneVertex( _
           ByVal x As Single, _
           ByVal y As Single, _
           ByVal z As Single, _
           ByVal nx As Single, _
           ByVal ny As Single, _
           ByVal nz As Single, _
           ByVal color As Integer) As Integer

            ' The key is the counter value before the increment. On a fresh collection the first
            ' call stores and returns key 0, and the second returns 1.
            m_CurrentIndex += 1

            Me.m_PositionNormalColoredVertex.Add(m_CurrentIndex - 1, New CustomVertex.PositionNormalColored(New Vector3(x, y, z), New Vector3(nx, ny, nz), color))
            Return m_CurrentIndex - 1
        End Function

        Public Function AddVertices(ByVal TotalVertices As Integer, _
           ByVal x As Single(), _
           ByVal y As Single(), _
           ByVal z As Single(), _
           ByVal nx As Single(), _
           ByVal ny As Single(), _
           ByVal nz As Single(), _
           ByVal color As Integer()) As Integer()

            ' The input arrays are read from index 1 to TotalVertices, so slot 0 of each is
            ' ignored and each needs length TotalVertices + 1. The result mirrors this:
            ' indxFrom(i) is the key of input i, and indxFrom(0) stays 0.
            Dim indxFrom(TotalVertices) As Integer
            Dim i As Integer

            For i = 1 To TotalVertices
                m_CurrentIndex += 1

                Me.m_PositionNormalColoredVertex.Add(m_CurrentIndex - 1, New CustomVertex.PositionNormalColored(New Vector3(x(i), y(i), z(i)), New Vector3(nx(i), ny(i), nz(i)), color(i)))

                indxFrom(i) = m_CurrentIndex - 1
            Next i

            Return indxFrom

        End Function

        Public Function RemoveVertex(ByVal Index As Integer) As Boolean
            ' SortedDictionary.Remove leaves the dictionary unchanged for an absent key; the
            ' result is True either way.
            Me.m_PositionNormalColoredVertex.Remove(Index)
            Return True
        End Function

        Public Function RemoveVertices(ByVal TotalVertices As Integer, ByVal Index As Integer()) As Boolean
            Dim k As Integer

            ' Index is read from 1 in the same layout AddVertices returns, so its result can be
            ' passed straight back here.
            For k = 1 To TotalVertices
                Me.m_PositionNormalColoredVertex.Remove(Index(k))
            Next

            Return True
        End Function

        Public Sub Dispose()
            Me.Finalize()
        End Sub

        Public Function RefreshBuffer(ByVal TotalSelected As Integer, ByVal SelectedList() As Boolean, ByVal UseTexture As Boolean, ByVal tex As Texture, ByVal LengthFactor As Double) As Boolean
            Dim i As Integer

            ' The colored branch runs when texturing is off or no texture is given; tex is only
            ' tested, never written into a buffer.
            If UseTexture = False Or tex Is Nothing Then
                If Not m_vbTriangles Is Nothing Then m_vbTriangles.Dispose()
                ' Count + 1 slots, because vertices are written from slot 1 and slot 0 keeps its
                ' default value.
                Me.m_vbTriangles = New VertexBuffer(GetType(CustomVertex.PositionNormalColored), m_PositionNormalColoredVertex.Count + 1, m_D3DDev, Usage.None, VertexFormats.Normal Or VertexFormats.PositionNormal Or VertexFormats.Diffuse, Pool.Managed)
                Dim data As CustomVertex.PositionNormalColored() = vbTriangles.Lock(0, 0)
                ' Values of a sorted dictionary come out in key order, so the vertex with the nth
                ' smallest key lands in slot n.
                Dim orderedbyindex = m_PositionNormalColoredVertex.Values.ToArray
                For i = 1 To m_PositionNormalColoredVertex.Count
                    data(i) = orderedbyindex(i - 1)
                Next
                vbTriangles.Unlock()

                If Not m_vbTrianglesForSelection Is Nothing Then m_vbTrianglesForSelection.Dispose()
                ' Three slots per selected triangle plus the unused slot 0, so SelectedList may
                ' hold at most TotalSelected True entries.
                Me.m_vbTrianglesForSelection = New VertexBuffer(GetType(CustomVertex.PositionNormalColored), (TotalSelected * 3) + 1, m_D3DDev, Usage.None, VertexFormats.Normal Or VertexFormats.PositionNormal Or VertexFormats.Diffuse, Pool.Managed)
                Dim data1 As CustomVertex.PositionNormalColored() = vbTrianglesForSelection.Lock(0, 0)
                ' Each selected vertex is copied with its position and normal but recolored opaque
                ' mid grey.
                Dim tmpColor As Color = Color.FromArgb(255, 128, 128, 128)
                Dim k As Integer = 0
                ' SelectedList(i) names triangle i in key order, which is the vertices at
                ' positions 3i to 3i+2. For example, a True at entry 2 copies the 7th to 9th
                ' vertices. ElementAt counts positions, not keys, so gaps left by removals shift
                ' which vertices are picked.
                For i = 0 To UBound(SelectedList)
                    If SelectedList(i) = True Then
                        Dim i1 As Integer = i * 3
                        Dim i2 As Integer = i * 3 + 1
                        Dim i3 As Integer = i * 3 + 2

                        Dim vertex = m_PositionNormalColoredVertex.ElementAt(i1).Value
                        ' k counts written vertices, so selected triangles are packed from slot 1
                        ' with no gaps for unselected ones.
                        k = k + 1
                        data1(k) = New CustomVertex.PositionNormalColored(vertex.Position, vertex.Normal, tmpColor.ToArgb)
                        vertex = m_PositionNormalColoredVertex.ElementAt(i2).Value
                        k = k + 1
                        data1(k) = New CustomVertex.PositionNormalColored(vertex.Position, vertex.Normal, tmpColor.ToArgb)
                        vertex = m_PositionNormalColoredVertex.ElementAt(i3).Value
                        k = k + 1
                        data1(k) = New CustomVertex.PositionNormalColored(vertex.Position, vertex.Normal, tmpColor.ToArgb)

                    End If
                Next
                vbTrianglesForSelection.Unlock()
            Else
                If Not m_vbTriangles Is Nothing Then m_vbTriangles.Dispose()
                ' The textured buffer drops the per-vertex color and stores only position, normal
                ' and texture coordinates.
                Me.m_vbTriangles = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), m_PositionNormalColoredVertex.Count + 1, m_D3DDev, Usage.None, VertexFormats.Texture1 Or VertexFormats.PositionNormal, Pool.Managed)
                Dim data As CustomVertex.PositionNormalTextured() = m_vbTriangles.Lock(0, 0)
                Dim dx As Double
                Dim dy As Double
                Dim dz As Double
                Dim orderedbyindex = m_PositionNormalColoredVertex.Values.ToArray

                ' orderedbyindex(i) is the vertex at position i in key order, so gaps left in the
                ' keys by removals do not matter. Each step covers six vertices, two triangles.
                ' i moves forward by 3 and back inside the body, so Step 6 still lands on the
                ' next pair. The guards check only the first vertex of each triangle, so the
                ' count must be a multiple of three.
                For i = 0 To m_PositionNormalColoredVertex.Count - 1 Step 6
                    ' dx, dy and dz are edge lengths divided by 10 and by LengthFactor: dx runs
                    ' from vertex 0 to 1, dy from 1 to 2, and dz from 0 to 2. For (0,0,0),
                    ' (10,0,0), (0,20,0) and LengthFactor 2 this gives dx = 0.5, dy ≈ 1.118 and dz
                    ' = 1. A LengthFactor of 0 makes these infinite or NaN.
                    If i <= m_PositionNormalColoredVertex.Count - 1 Then
                        dx = Math.Sqrt((orderedbyindex(i).X - orderedbyindex(i + 1).X) ^ 2 + (orderedbyindex(i).Y - orderedbyindex(i + 1).Y) ^ 2 + (orderedbyindex(i).Z - orderedbyindex(i + 1).Z) ^ 2) / 10
                        dy = Math.Sqrt((orderedbyindex(i + 2).X - orderedbyindex(i + 1).X) ^ 2 + (orderedbyindex(i + 2).Y - orderedbyindex(i + 1).Y) ^ 2 + (orderedbyindex(i + 2).Z - orderedbyindex(i + 1).Z) ^ 2) / 10
                        dz = Math.Sqrt((orderedbyindex(i + 2).X - orderedbyindex(i).X) ^ 2 + (orderedbyindex(i + 2).Y - orderedbyindex(i).Y) ^ 2 + (orderedbyindex(i + 2).Z - orderedbyindex(i).Z) ^ 2) / 10
                        dx /= LengthFactor
                        dy /= LengthFactor
                        dz /= LengthFactor
                        ' The first triangle of the pair gets texture coordinates (0,0), (dz,0)
                        ' and (0,dy), written one slot above their position as in the colored
                        ' branch.
                        data(i + 1) = New CustomVertex.PositionNormalTextured(orderedbyindex(i).X, orderedbyindex(i).Y, orderedbyindex(i).Z, orderedbyindex(i).Nx, orderedbyindex(i).Ny, orderedbyindex(i).Nz, 0, 0)
                        data(i + 2) = New CustomVertex.PositionNormalTextured(orderedbyindex(i + 1).X, orderedbyindex(i + 1).Y, orderedbyindex(i + 1).Z, orderedbyindex(i + 1).Nx, orderedbyindex(i + 1).Ny, orderedbyindex(i + 1).Nz, dz, 0)
                        data(i + 3) = New CustomVertex.PositionNormalTextured(orderedbyindex(i + 2).X, orderedbyindex(i + 2).Y, orderedbyindex(i + 2).Z, orderedbyindex(i + 2).Nx, orderedbyindex(i + 2).Ny, orderedbyindex(i + 2).Nz, 0, dy)
                    End If
                    i = i + 3
                    ' Skipped when the vertices end after the first triangle of a pair. With 9
                    ' vertices, the pass at i = 6 writes only slots 7 to 9.
                    If i <= m_PositionNormalColoredVertex.Count - 1 Then
                        dx = Math.Sqrt((orderedbyindex(i).X - orderedbyindex(i + 1).X) ^ 2 + (orderedbyindex(i).Y - orderedbyindex(i + 1).Y) ^ 2 + (orderedbyindex(i).Z - orderedbyindex(i + 1).Z) ^ 2) / 10
                        dy = Math.Sqrt((orderedbyindex(i + 2).X - orderedbyindex(i + 1).X) ^ 2 + (orderedbyindex(i + 2).Y - orderedbyindex(i + 1).Y) ^ 2 + (orderedbyindex(i + 2).Z - orderedbyindex(i + 1).Z) ^ 2) / 10
                        dz = Math.Sqrt((orderedbyindex(i + 2).X - orderedbyindex(i).X) ^ 2 + (orderedbyindex(i + 2).Y - orderedbyindex(i).Y) ^ 2 + (orderedbyindex(i + 2).Z - orderedbyindex(i).Z) ^ 2) / 10
                        dx /= LengthFactor
                        dy /= LengthFactor
                        dz /= LengthFactor
                        ' The second triangle uses the layout (0,dz), (dx,0), (0,0).
                        data(i + 1) = New CustomVertex.PositionNormalTextured(orderedbyindex(i).X, orderedbyindex(i).Y, orderedbyindex(i).Z, orderedbyindex(i).Nx, orderedbyindex(i).Ny, orderedbyindex(i).Nz, 0, dz)
                        data(i + 2) = New CustomVertex.PositionNormalTextured(orderedbyindex(i + 1).X, orderedbyindex(i + 1).Y, orderedbyindex(i + 1).Z, orderedbyindex(i + 1).Nx, orderedbyindex(i + 1).Ny, orderedbyindex(i + 1).Nz, dx, 0)
                        data(i + 3) = New CustomVertex.PositionNormalTextured(orderedbyindex(i + 2).X, orderedbyindex(i + 2).Y, orderedbyindex(i + 2).Z, orderedbyindex(i + 2).Nx, orderedbyindex(i + 2).Ny, orderedbyindex(i + 2).Nz, 0, 0)
                    End If
                    i = i - 3
                Next
                m_vbTriangles.Unlock()
            End If

            ' The result is always True; errors such as an index past a buffer's end raise
            ' exceptions instead.
            Return True
        End Function
    End Class
End Namespace
