Imports System
Imports ZENLELIX.ZENLELIXCommon
Imports Microsoft.DirectX.Direct3D

Namespace DX
<cClassID("8fc46457-34cc-47a4-9115-a5a5c127f8d7")>
Public Class cShadowVolume

    ''' <summary>
    ''' The locked vertex buffer is read as an array of this structure, so the mesh's vertex layout
    ''' must be position, normal and one texture pair.
    ''' </summary>
    Private Structure MeshVertex
        Public p As Microsoft.DirectX.Vector3
        Public n As Microsoft.DirectX.Vector3
        Public tu As Single
        Public tv As Single
    End Structure

    Private vertices() As Microsoft.DirectX.Vector3
    Private numVertices As Integer

    Sub New()
        numVertices = 0
    End Sub

    Public Sub Reset()

        numVertices = 0

    End Sub

    Public Sub Render(ByVal device As Microsoft.DirectX.Direct3D.Device)

        device.VertexFormat = VertexFormats.Position
        If numVertices > 0 Then
            ' numVertices is always a multiple of 3, because each edge adds six vertices.
            device.DrawUserPrimitives(PrimitiveType.TriangleList, CInt(numVertices / 3), vertices)
        End If
    End Sub
    Public Sub BuildFromMesh(ByVal mesh As Microsoft.DirectX.Direct3D.Mesh, ByVal light As Microsoft.DirectX.Vector3)

        Dim v As Integer
        Dim e0 As Short
        Dim e1 As Short
        Dim vMeshVertices() As MeshVertex
        Dim vMeshIndices() As Short
        Dim vEdgeIndices() As Short
        Dim numFaces As Integer

        Dim numVert As Integer
        Dim numEdges As Integer

        numFaces = mesh.NumberFaces
        numVert = mesh.NumberVertices
        numEdges = 0

        '
        ' Allocate space for each face to have  3 edges.
        '
        ' Note: It's ok if we allocate more than necessary because we'll only
        ' render the valid ones using the actual size.
        '
        ReDim vertices((numFaces * 3 * 6)) ' Two tris per edge, three verts per tri.
        ReDim vEdgeIndices((numFaces * 6)) ' 2 verts per side, three sides per face.

        vMeshVertices = mesh.LockVertexBuffer(GetType(MeshVertex), 0, numVert)
        ' Indices are read as 16-bit values, so the mesh must use a 16-bit index buffer.
        vMeshIndices = mesh.LockIndexBuffer(GetType(Short), 0, numFaces * 3)

        For v = 0 To numFaces - 1 Step 1
            ' Get the three vertex indices of the current face.
            Dim i As Short
            Dim faceNormal As Microsoft.DirectX.Vector3
            Dim dot As Single

            i = vMeshIndices(3 * v + 0)
            e0 = vMeshIndices(3 * v + 1)
            e1 = vMeshIndices(3 * v + 2)

            Dim v0 As Microsoft.DirectX.Vector3 = vMeshVertices(i).p
            Dim v1 As Microsoft.DirectX.Vector3 = vMeshVertices(e0).p
            Dim v2 As Microsoft.DirectX.Vector3 = vMeshVertices(e1).p

            ' Calculate the direction this face is pointing.
            faceNormal = Microsoft.DirectX.Vector3.Cross(Microsoft.DirectX.Vector3.Subtract(v2, v1), Microsoft.DirectX.Vector3.Subtract(v1, v0))

            dot = Microsoft.DirectX.Vector3.Dot(faceNormal, light)
            ' Only faces whose normal has a non-negative dot product with the light contribute
            ' edges. An edge shared by two such faces is added twice and removed by AddEdge, which
            ' leaves only the outline edges.
            If dot >= 0 Then
                AddEdge(vEdgeIndices, numEdges, i, e0)
                AddEdge(vEdgeIndices, numEdges, e0, e1)
                AddEdge(vEdgeIndices, numEdges, e1, i)
            End If
        Next


        ' Now generate the extruded quads for each edge.  Each edge vertex is
        ' translated a long distance away from the light source.
        '
        For v = 0 To numEdges - 1 Step 1

            ' Compute the extruded vertex positions of the edge.
            Dim v0 As Microsoft.DirectX.Vector3 = vMeshVertices(vEdgeIndices(2 * v + 0)).p
            Dim v1 As Microsoft.DirectX.Vector3 = vMeshVertices(vEdgeIndices(2 * v + 1)).p

            ' Each endpoint is pushed 10 times the light vector away, so the extrusion length
            ' scales with the length of light.
            Dim vNewVertex0 As Microsoft.DirectX.Vector3 = Microsoft.DirectX.Vector3.Subtract(v0, Microsoft.DirectX.Vector3.Multiply(light, 10.0F))
            Dim vNewVertex1 As Microsoft.DirectX.Vector3 = Microsoft.DirectX.Vector3.Subtract(v1, Microsoft.DirectX.Vector3.Multiply(light, 10.0F))

            ' Add the first triangle for the face.
            vertices(numVertices) = v0
            numVertices += 1
            vertices(numVertices) = v1
            numVertices += 1
            vertices(numVertices) = vNewVertex0
            numVertices += 1

            ' Add the second triangle for the face.
            vertices(numVertices) = v1
            numVertices += 1
            vertices(numVertices) = vNewVertex1
            numVertices += 1
            vertices(numVertices) = vNewVertex0
            numVertices += 1
        Next

        mesh.UnlockVertexBuffer()
        mesh.UnlockIndexBuffer()

    End Sub

    Public Sub BuildFromSAFEMesh(ByVal light As Microsoft.DirectX.Vector3)

    End Sub

    ''' <summary>
    ''' Edges match in either direction. A removed edge is replaced by the last stored edge, so the
    ''' order of the list is not kept.
    ''' </summary>
    Public Sub AddEdge(ByVal edges() As Short, ByRef numEdges As Integer, ByVal v0 As Short, ByVal v1 As Short)

        ' Remove interior edges (which appear in the list twice)
        Dim i As Integer
        For i = 0 To numEdges - 1 Step 1
            If ((edges(2 * i + 0) = v0 And edges(2 * i + 1) = v1) Or _
                    (edges(2 * i + 0) = v1 And edges(2 * i + 1) = v0)) Then
                ' With a single stored edge, there is nothing to move into its slot.
                If numEdges > 1 Then
                    edges(2 * i + 0) = edges(2 * (numEdges - 1) + 0)
                    edges(2 * i + 1) = edges(2 * (numEdges - 1) + 1)
                End If
                numEdges -= 1
                Return
            End If
        Next

        ' This is a new edge, add it.
        edges(2 * numEdges + 0) = v0
        edges(2 * numEdges + 1) = v1
        numEdges += 1

    End Sub
    Function Dispose() As Boolean
        Return True
    End Function
End Class
End Namespace
