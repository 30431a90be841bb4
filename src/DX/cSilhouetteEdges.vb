' Builds, from a triangle mesh and its adjacency buffer, a set of edge quads that can be drawn in
' one indexed call. The constructor fills the vertex buffer first, then the index buffer, then the
' vertex declaration, and throws if the declaration fails. render binds all three and draws. Each
' triangle gives three quads, one per edge. Every quad vertex carries its own face's normal and
' the normal of the face across that edge. The device passed in is kept and used by every later
' call.
Imports ZENLELIX.ZENLELIXCommon
Imports Microsoft.DirectX.Direct3D

Namespace DX
<cClassID("6d7a732b-d9cf-4b54-9cb0-7753c5187a8d")>
Public Class cSilhouetteEdges
    ''' <summary>
    ''' The locked mesh buffer is split using this structure's layout, position and normal (the
    ''' shared FVF field takes no room), so the mesh's vertex stride must match it.
    ''' </summary>
    Private Structure MeshVertex
        Public position As Microsoft.DirectX.Vector3
        Public normal As Microsoft.DirectX.Vector3
        Public Shared FVF As Microsoft.DirectX.Direct3D.VertexFormats
        Public Sub initialize()
            FVF = VertexFormats.Position Or VertexFormats.Normal
        End Sub

    End Structure
    ''' <summary>
    ''' Four Vector3 fields make 48 bytes, matching the offsets 0, 12, 24 and 36 in
    ''' createVertexDeclaration. Reordering or adding fields means changing both together.
    ''' </summary>
    Private Structure EdgeVertex
        Public position As Microsoft.DirectX.Vector3
        Public normal As Microsoft.DirectX.Vector3
        Public faceNormal1 As Microsoft.DirectX.Vector3
        Public faceNormal2 As Microsoft.DirectX.Vector3
    End Structure

    Private _device As Microsoft.DirectX.Direct3D.Device
    Private _vb As Microsoft.DirectX.Direct3D.VertexBuffer
    Private _ib As Microsoft.DirectX.Direct3D.IndexBuffer
    Private _decl As Microsoft.DirectX.Direct3D.VertexDeclaration


    ''' <summary>
    ''' The draw counts: genEdgeVertices sets 12 vertices per mesh face and genEdgeIndices sets 6
    ''' triangles per mesh face.
    ''' </summary>
    Private _numVerts As Integer
    Private _numFaces As Integer
    Public Sub New(ByVal indevice As Microsoft.DirectX.Direct3D.Device, ByVal msh As Microsoft.DirectX.Direct3D.Mesh, ByVal adjBuffer() As Integer)
        _device = indevice
        _vb = Nothing
        _ib = Nothing
        _decl = Nothing
        _numVerts = 0

        _numFaces = 0


        ' generate vertices used for edge quads
        genEdgeVertices(msh, adjBuffer)

        ' generate indices used for edge quads
        genEdgeIndices(msh)

        ' create vertexdeclaration

        If Not createVertexDeclaration() Then Throw New System.Exception("Could not create the silhouette edge vertex declaration")

    End Sub
    ''' <summary>
    ''' The declaration, not the vertex buffer's FVF, describes the stream. That is how the two face
    ''' normals reach the vertex stage as normal usages 1 and 2. For a one-face mesh, this draws 6
    ''' triangles from 12 vertices.
    ''' </summary>
    Public Sub render()
        _device.VertexDeclaration = _decl
        _device.SetStreamSource(0, _vb, 0)
        _device.Indices = _ib
        _device.DrawIndexedPrimitives(PrimitiveType.TriangleList, 0, 0, _numVerts, 0, _numFaces)

    End Sub


    ''' <summary>
    ''' Takes and releases its own locks on the mesh's vertex and index buffers.
    ''' </summary>
    Private Sub getFaceNormal(ByVal msh As Microsoft.DirectX.Direct3D.Mesh, ByVal faceIndex As Integer, ByRef faceNormal As Microsoft.DirectX.Vector3)

        Dim numVerts As Integer
        Dim numFaces As Integer
        Dim v() As Short
        Dim _index0 As Short
        Dim _index1 As Short
        Dim _index2 As Short
        Dim _p0 As Microsoft.DirectX.Vector3
        Dim _p1 As Microsoft.DirectX.Vector3
        Dim _p2 As Microsoft.DirectX.Vector3
        Dim _edge0 As Microsoft.DirectX.Vector3
        Dim _edge1 As Microsoft.DirectX.Vector3
        Dim _mv() As MeshVertex
        ' lock mesh's vertex and index buffers

        numVerts = msh.NumberVertices
        numFaces = msh.NumberFaces


        _mv = msh.LockVertexBuffer(GetType(MeshVertex), 0, numVerts)
        v = msh.LockIndexBuffer(GetType(Short), 0, numFaces * 3)

        ' get vertex indices for current face

        _index0 = v(faceIndex * 3)
        _index1 = v(faceIndex * 3 + 1)
        _index2 = v(faceIndex * 3 + 2)

        ' get vertex positions for current face
        _p0 = _mv(_index0).position
        _p1 = _mv(_index1).position
        _p2 = _mv(_index2).position

        ' calculate face normal using two edgevectors
        _edge0 = _p1 - _p0
        _edge1 = _p2 - _p0

        ' The normal follows the winding p0, p1, p2: for (0,0,0), (1,0,0) and (0,1,0) it is
        ' (0,0,1).
        faceNormal = Microsoft.DirectX.Vector3.Cross(_edge0, _edge1)
        faceNormal = Microsoft.DirectX.Vector3.Normalize(faceNormal)

        msh.UnlockVertexBuffer()
        msh.UnlockIndexBuffer()


    End Sub


    Private Sub genEdgeIndices(ByRef msh As Microsoft.DirectX.Direct3D.Mesh)

        Dim _numEdges As Integer
        Dim _indices() As Integer
        Dim i As Integer

        ' Each face counts its own three edges, so an edge shared by two faces gets two quads, one
        ' from each side.
        _numEdges = msh.NumberFaces * 3

        ' every edge is rendered as a quad, two triangles
        ' every triangle has 3 vertices
        _numFaces = _numEdges * 2

        ' Lock with offset and size 0 maps the whole buffer, and the loop writes six indices per
        ' edge from the start.
        _ib = New IndexBuffer(GetType(Integer), (_numEdges * 6 * 2), _device, Usage.WriteOnly, Pool.Managed)
        _indices = _ib.Lock(0, 0)

        '  setup 2 triangles per edge
        For i = 0 To _numEdges - 1 Step 1

            ' Quad i uses vertices 4i..4i+3 as the triangles (0,1,2) and (1,3,2). For edge 2 the
            ' indices are 8, 9, 10, 9, 11, 10. The indices are 32-bit, because past 2730 faces
            ' the values go above 32767 and would not fit in Short.
            _indices(i * 6) = i * 4
            _indices(i * 6 + 1) = i * 4 + 1
            _indices(i * 6 + 2) = i * 4 + 2
            _indices(i * 6 + 3) = i * 4 + 1
            _indices(i * 6 + 4) = i * 4 + 3
            _indices(i * 6 + 5) = i * 4 + 2

        Next
        _ib.Unlock()

    End Sub
    ''' <summary>
    ''' Returns the face's own unit normal, plus one unit normal for each of its three neighbours.
    ''' Entry j is the face stored in adjacency slot faceIndex * 3 + j.
    ''' </summary>
    Private Sub getFaceNormals(ByRef msh As Microsoft.DirectX.Direct3D.Mesh, ByRef adjBuffer() As Integer, ByRef currentFaceNormal As Microsoft.DirectX.Vector3, ByRef adjFaceNormals() As Microsoft.DirectX.Vector3, ByVal faceIndex As Integer)

        Dim _mv() As MeshVertex
        Dim numVerts As Integer
        Dim numFaces As Integer
        Dim v As Short()
        Dim _adjIndices() As Short
        Dim _index0 As Short 'adjacent face 1
        Dim _index1 As Short 'adjacent face 2
        Dim _index2 As Short 'adjacent face 3
        Dim faceNormalAdj0 As Microsoft.DirectX.Vector3
        Dim faceNormalAdj1 As Microsoft.DirectX.Vector3
        Dim faceNormalAdj2 As Microsoft.DirectX.Vector3


        numVerts = msh.NumberVertices
        numFaces = msh.NumberFaces

        ' lock mesh's vertex and index buffers
        _mv = msh.LockVertexBuffer(GetType(MeshVertex), 0, numVerts)
        v = msh.LockIndexBuffer(GetType(Short), 0, numFaces * 3)
        ' The adjacency values are copied into Short, the same width as the mesh indices read
        ' here.
        ReDim _adjIndices(UBound(adjBuffer))
        For i As Integer = 0 To UBound(adjBuffer)
            _adjIndices(i) = adjBuffer(i)
        Next
        ' get current facenormal
        getFaceNormal(msh, faceIndex, currentFaceNormal)

        ' get indices of the adjacent faces of the current face
        _index0 = _adjIndices(faceIndex * 3)
        _index1 = _adjIndices(faceIndex * 3 + 1)
        _index2 = _adjIndices(faceIndex * 3 + 2)

        ' check if TRI_ADJ_DOESNOTEXIST is set, there is not an adjacent face,
        ' use -current face normal

        ' get normal of the _index's face
        If (_index0 <> &H7FFF And (_index0 > -1)) Then
            Dim p0j As Short
            Dim p1j As Short
            Dim p2j As Short
            Dim p0adj As Microsoft.DirectX.Vector3
            Dim p1adj As Microsoft.DirectX.Vector3
            Dim p2adj As Microsoft.DirectX.Vector3
            Dim edge0adj As Microsoft.DirectX.Vector3
            Dim edge1adj As Microsoft.DirectX.Vector3

            ' The neighbour's normal is built the same way as in getFaceNormal, from that face's
            ' three index-buffer entries.
            p0j = v(_index0 * 3)
            p1j = v(_index0 * 3 + 1)
            p2j = v(_index0 * 3 + 2)
            ' get vertex positions for face1
            p0adj = _mv(p0j).position
            p1adj = _mv(p1j).position
            p2adj = _mv(p2j).position

            ' calculate face normal using two edgevectors

            edge0adj = p1adj - p0adj
            edge1adj = p2adj - p0adj

            faceNormalAdj0 = Microsoft.DirectX.Vector3.Cross(edge0adj, edge1adj)
            faceNormalAdj0 = Microsoft.DirectX.Vector3.Normalize(faceNormalAdj0)
        Else
            faceNormalAdj0 = -currentFaceNormal
        End If
        If (_index1 <> &H7FFF And (_index1 > -1)) Then

            Dim p0j As Short
            Dim p1j As Short
            Dim p2j As Short

            Dim p0adj As Microsoft.DirectX.Vector3
            Dim p1adj As Microsoft.DirectX.Vector3
            Dim p2adj As Microsoft.DirectX.Vector3
            Dim edge0adj As Microsoft.DirectX.Vector3
            Dim edge1adj As Microsoft.DirectX.Vector3

            p0j = v(_index1 * 3)
            p1j = v(_index1 * 3 + 1)
            p2j = v(_index1 * 3 + 2)


            ' get vertex positions for face2

            p0adj = _mv(p0j).position
            p1adj = _mv(p1j).position
            p2adj = _mv(p2j).position

            ' calculate face normal using two edgevectors

            edge0adj = p1adj - p0adj
            edge1adj = p2adj - p0adj

            faceNormalAdj1 = Microsoft.DirectX.Vector3.Cross(edge0adj, edge1adj)
            faceNormalAdj1 = Microsoft.DirectX.Vector3.Normalize(faceNormalAdj1)
        Else
            faceNormalAdj1 = -currentFaceNormal
        End If
        If ((_index2 <> &H7FFF) And (_index2 > -1)) Then

            Dim p0j As Short
            Dim p1j As Short
            Dim p2j As Short

            Dim p0adj As Microsoft.DirectX.Vector3
            Dim p1adj As Microsoft.DirectX.Vector3
            Dim p2adj As Microsoft.DirectX.Vector3
            Dim edge0adj As Microsoft.DirectX.Vector3
            Dim edge1adj As Microsoft.DirectX.Vector3

            p0j = v(_index2 * 3)
            p1j = v(_index2 * 3 + 1)
            p2j = v(_index2 * 3 + 2)

            ' get vertex positions for face3
            p0adj = _mv(p0j).position
            p1adj = _mv(p1j).position
            p2adj = _mv(p2j).position

            ' calculate face normal using two edgevectors

            edge0adj = p1adj - p0adj
            edge1adj = p2adj - p0adj

            faceNormalAdj2 = Microsoft.DirectX.Vector3.Cross(edge0adj, edge1adj)
            faceNormalAdj2 = Microsoft.DirectX.Vector3.Normalize(faceNormalAdj2)
        Else

            faceNormalAdj2 = -currentFaceNormal
        End If

        adjFaceNormals(0) = faceNormalAdj0
        adjFaceNormals(1) = faceNormalAdj1
        adjFaceNormals(2) = faceNormalAdj2
        msh.UnlockVertexBuffer()
        msh.UnlockIndexBuffer()

    End Sub

    ''' <summary>
    ''' Fills a new managed vertex buffer with 12 EdgeVertex entries per face. Quad j of face i
    ''' takes slots i*12 + 4j through i*12 + 4j + 3, which is the layout genEdgeIndices indexes.
    ''' </summary>
    Private Sub genEdgeVertices(ByRef msh As Microsoft.DirectX.Direct3D.Mesh, ByRef adjBuffer() As Integer)

        Dim i As Integer

        ' each face has 3 adjacent faces
        ' one facenormal for the current face is calculated, and 3
        ' facenormals that corresponding faces that are adjacent
        ' current face create one quad per adjacent face
        _numVerts = msh.NumberFaces * 3 * 4

        Dim numVerts As Integer
        Dim numFaces As Integer
        Dim _mv() As MeshVertex
        Dim v() As Short


        numVerts = msh.NumberVertices
        numFaces = msh.NumberFaces
        _mv = msh.LockVertexBuffer(GetType(MeshVertex), 0, numVerts)
        v = msh.LockIndexBuffer(GetType(Short), 0, numFaces * 3)
        ' EdgeVertex sets the element size, and render describes the layout with _decl rather than
        ' with this FVF.
        _vb = New VertexBuffer(GetType(EdgeVertex), _numVerts, _device, Usage.None, VertexFormats.Position Or VertexFormats.Normal, Pool.Managed)
        Dim _ev() As EdgeVertex = CType(_vb.Lock(0, 0), EdgeVertex())

        Dim faceNormal As Microsoft.DirectX.Vector3

        For i = 0 To msh.NumberFaces - 1 Step 1
            ' get the current facenormal and the three adjacent
            ' facenormals
            Dim adjFaceNormals(2) As Microsoft.DirectX.Vector3
            ' adjFaceNormals is declared inside the loop, so each face starts with a fresh
            ' three-element array for getFaceNormals to fill.
            getFaceNormals(msh, adjBuffer, faceNormal, adjFaceNormals, i)

            ' get current facevertexindices

            Dim v0 As Short
            Dim v1 As Short
            Dim v2 As Short

            v0 = v(i * 3)
            v1 = v(i * 3 + 1)
            v2 = v(i * 3 + 2)

            Dim o0 As MeshVertex
            Dim o1 As MeshVertex
            Dim o2 As MeshVertex

            ' get current face vertices

            o0 = _mv(v0)
            o1 = _mv(v1)
            o2 = _mv(v2)

            ' setup quad of edges
            '        0-----2                0-----2-----4
            '        .     .                |     |     |
            '        .  0  .  quad 0 and 1  |  Q0 |  Q1 |
            '        .     .  of tri        |     |     |
            '        1-----3                1-----3-----5
            Dim _q00 As EdgeVertex
            Dim _q01 As EdgeVertex
            Dim _q10 As EdgeVertex
            Dim _q11 As EdgeVertex
            Dim _q20 As EdgeVertex
            Dim _q21 As EdgeVertex


            ' For quad 0, slots 0 and 2 get the positions of v0 and v1 with a zero normal, and
            ' slots 1 and 3 get the same positions with the mesh normals. As stored, every quad
            ' has zero area; its paired vertices differ only in the normal. For face 1 these are
            ' slots 12 to 15.
            _q00.position = o0.position
            _q00.normal = New Microsoft.DirectX.Vector3(0.0F, 0.0F, 0.0F)
            _q00.faceNormal1 = faceNormal
            _q00.faceNormal2 = adjFaceNormals(0)


            _q01.position = o1.position
            _q01.normal = New Microsoft.DirectX.Vector3(0.0F, 0.0F, 0.0F)
            _q01.faceNormal1 = faceNormal
            _q01.faceNormal2 = adjFaceNormals(0)

            ' The structure is copied by value, so storing it, changing its normal and storing it
            ' again yields two separate entries.
            _ev(i * 12) = _q00 : _ev(i * 12 + 2) = _q01
            _q00.normal = o0.normal
            _q01.normal = o1.normal
            _ev(i * 12 + 1) = _q00 : _ev(i * 12 + 3) = _q01

            ' Quad 1 runs along edge v1–v2 using adjacency slot 1; quad 2 runs along v0–v2 using
            ' slot 2.
            _q10.position = o1.position
            _q10.normal = New Microsoft.DirectX.Vector3(0.0F, 0.0F, 0.0F)
            _q10.faceNormal1 = faceNormal
            _q10.faceNormal2 = adjFaceNormals(1)


            _q11.position = o2.position
            _q11.normal = New Microsoft.DirectX.Vector3(0.0F, 0.0F, 0.0F)
            _q11.faceNormal1 = faceNormal
            _q11.faceNormal2 = adjFaceNormals(1)

            _ev(i * 12 + 4) = _q10 : _ev(i * 12 + 6) = _q11
            _q10.normal = o1.normal
            _q11.normal = o2.normal
            _ev(i * 12 + 5) = _q10 : _ev(i * 12 + 7) = _q11

            _q20.position = o0.position
            _q20.normal = New Microsoft.DirectX.Vector3(0.0F, 0.0F, 0.0F)
            _q20.faceNormal1 = faceNormal
            _q20.faceNormal2 = adjFaceNormals(2)


            _q21.position = o2.position
            _q21.normal = New Microsoft.DirectX.Vector3(0.0F, 0.0F, 0.0F)
            _q21.faceNormal1 = faceNormal
            _q21.faceNormal2 = adjFaceNormals(2)

            _ev(i * 12 + 8) = _q20 : _ev(i * 12 + 10) = _q21
            _q20.normal = o0.normal


            _q21.normal = o2.normal
            _ev(i * 12 + 9) = _q20 : _ev(i * 12 + 11) = _q21

        Next


        _vb.Unlock()

        msh.UnlockVertexBuffer()
        msh.UnlockIndexBuffer()

    End Sub

    Private Function createVertexDeclaration() As Boolean
        ' The offsets are the byte positions of the four Vector3 fields in EdgeVertex. The mesh
        ' normal is usage index 0, and the two face normals are usage indices 1 and 2.
        Dim _vde() As VertexElement = {New VertexElement(0, 0, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Position, 0), _
                                       New VertexElement(0, 12, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Normal, 0), _
                                       New VertexElement(0, 24, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Normal, 1), _
                                       New VertexElement(0, 36, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Normal, 2), _
                                       VertexElement.VertexDeclarationEnd}
        Try
            _decl = New VertexDeclaration(_device, _vde)

        Catch
            ' On failure _decl stays Nothing and the constructor throws.
            Return False

        End Try

        Return True

    End Function
End Class
End Namespace
