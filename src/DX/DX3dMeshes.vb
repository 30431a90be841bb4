' Keeps a collection of Direct3D meshes, each paired by position with a world matrix and a
' diffuse-only material, all created on the device held in m_D3DDev. Each Add method builds one
' mesh on that device, computes its normals, and appends to the three lists together. As long as
' the lists are only changed through these methods, one index in Data, Matrix and Material
' describes the same object. The class must be constructed with a device before shapes are added,
' and each Add returns the new mesh's one-based position.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports ZENLELIX.ZENLELIXCommon

Namespace DX

<cClassIDAttribute("af61a997-334f-4b38-b534-d6786824bee4")> _
Public Class DX3dMeshes

    ''' <summary>
    ''' Meshes in insertion order; Matrix and Material hold the matching entries at the same index.
    ''' </summary>
    Private m_Data As List(Of Mesh)
    Private m_Matrix As List(Of Matrix)
    Private m_Material As List(Of Material)
    ''' <summary>
    ''' Device every mesh is created on; it is assigned by the constructor and is public, so it can
    ''' be replaced later.
    ''' </summary>
    Public m_D3DDev As Device

    ''' <summary>
    ''' The setters swap in a whole list, so a replacement list of a different length breaks the
    ''' index pairing that the Add methods keep.
    ''' </summary>
    Public Property Material As List(Of Material)
        Get
            Return Me.m_Material
        End Get
        Set(value As List(Of Material))
            Me.m_Material = value
        End Set
    End Property

    Public Property Matrix As List(Of Matrix)
        Get
            Return Me.m_Matrix
        End Get
        Set(value As List(Of Matrix))
            Me.m_Matrix = value
        End Set
    End Property

    Public Property Data As List(Of Mesh)
        Get
            Return Me.m_Data
        End Get
        Set(value As List(Of Mesh))
            Me.m_Data = value
        End Set
    End Property

    '.............................................................................start ut functions
    Private Function RotateThenTranslateMatrix(ByVal Ux As Single, ByVal UY As Single, ByVal Uz As Single, ByVal Rx As Single, ByVal Ry As Single, ByVal Rz As Single) As Matrix

        Dim RotationMatrix As Matrix


        ' Builds Identity * Rx * Ry * Rz * Translation. With Direct3D's row-vector convention a
        ' vertex is rotated about X, then Y, then Z, and then moved. Angles are in radians: Rz =
        ' pi/2 with Ux = 5 sends (1,0,0) to (0,1,0) and then to (5,1,0).
        RotationMatrix = Microsoft.DirectX.Matrix.Identity
        RotationMatrix = RotationMatrix * Microsoft.DirectX.Matrix.RotationAxis(New Vector3(1, 0, 0), Rx)
        RotationMatrix = RotationMatrix * Microsoft.DirectX.Matrix.RotationAxis(New Vector3(0, 1, 0), Ry)
        RotationMatrix = RotationMatrix * Microsoft.DirectX.Matrix.RotationAxis(New Vector3(0, 0, 1), Rz)
        Return RotationMatrix * Microsoft.DirectX.Matrix.Translation(Ux, UY, Uz)

    End Function

    ''' <summary>
    ''' Only the diffuse color is set, from a packed ARGB integer such as &amp;HFFFF0000 for opaque
    ''' red; ambient, specular and emissive keep the structure's defaults.
    ''' </summary>
    Private Function CreateMaterial(ByVal Incolor As Integer) As Material

        Dim M_material As New Direct3D.Material


        M_material.DiffuseColor = ColorValue.FromArgb(Incolor)

        Return M_material

    End Function
    ''' <summary>
    ''' radius1 and radius2 are the two end radii, and slices and stacks set the tessellation.
    ''' Returns the new count: with two meshes already stored it returns 3, and the cylinder sits at
    ''' index 2.
    ''' </summary>
    Public Function AddCylinder(ByVal radius1 As Single, _
                                ByVal radius2 As Single, _
                                ByVal length As Single, _
                                ByVal slices As Integer, _
                                ByVal stacks As Integer, _
                                ByVal clr As Integer, _
                                Optional ByVal Ux As Single = 0.0F, _
                                Optional ByVal UY As Single = 0.0F, _
                                Optional ByVal Uz As Single = 0.0F, _
                                Optional ByVal Rx As Single = 0.0F, _
                                Optional ByVal Ry As Single = 0.0F, _
                                Optional ByVal Rz As Single = 0.0F) As Integer


        Dim Msh As Direct3D.Mesh
        Msh = Mesh.Cylinder(m_D3DDev, radius1, radius2, length, slices, stacks)
        Msh.ComputeNormals()

        ' These three Add calls must stay together so the lists keep equal lengths.
        m_Data.Add(Msh)
        m_Matrix.Add(RotateThenTranslateMatrix(Ux, UY, Uz, Rx, Ry, Rz))
        m_Material.Add(CreateMaterial(clr))

        Return m_Data.Count

    End Function

    ''' <summary>
    ''' Same sequence as AddCylinder: build the shape, compute normals, append mesh, placement
    ''' matrix and material, and return the one-based position.
    ''' </summary>
    Public Function AddSphere(ByVal radius1 As Single, _
                            ByVal slices As Integer, _
                            ByVal stacks As Integer, _
                            ByVal clr As Integer, _
                            Optional ByVal Ux As Single = 0.0F, _
                            Optional ByVal UY As Single = 0.0F, _
                            Optional ByVal Uz As Single = 0.0F, _
                            Optional ByVal Rx As Single = 0.0F, _
                            Optional ByVal Ry As Single = 0.0F, _
                            Optional ByVal Rz As Single = 0.0F) As Integer


        Dim Msh As Direct3D.Mesh
        Msh = Mesh.Sphere(m_D3DDev, radius1, slices, stacks)
        Msh.ComputeNormals()

        m_Data.Add(Msh)
        m_Matrix.Add(RotateThenTranslateMatrix(Ux, UY, Uz, Rx, Ry, Rz))
        m_Material.Add(CreateMaterial(clr))

        Return m_Data.Count

    End Function

    Public Function AddTorus(ByVal innerRadius As Single, _
                             ByVal outerRadius As Single, _
                             ByVal sides As Integer, _
                             ByVal rings As Integer, _
                             ByVal clr As Integer, _
                            Optional ByVal Ux As Single = 0.0F, _
                            Optional ByVal UY As Single = 0.0F, _
                            Optional ByVal Uz As Single = 0.0F, _
                            Optional ByVal Rx As Single = 0.0F, _
                            Optional ByVal Ry As Single = 0.0F, _
                            Optional ByVal Rz As Single = 0.0F) As Integer


        Dim Msh As Direct3D.Mesh
        Msh = Mesh.Torus(m_D3DDev, innerRadius, outerRadius, sides, rings)
        Msh.ComputeNormals()

        m_Data.Add(Msh)
        m_Matrix.Add(RotateThenTranslateMatrix(Ux, UY, Uz, Rx, Ry, Rz))
        m_Material.Add(CreateMaterial(clr))

        Return m_Data.Count

    End Function


    ''' <summary>
    ''' The optional Ux to Rz default to 0, so omitting them leaves the box unrotated at the origin.
    ''' </summary>
    Public Function AddBox(ByVal width As Single, _
                          ByVal height As Single, _
                          ByVal depth As Single, _
                           ByVal clr As Integer, _
                            Optional ByVal Ux As Single = 0.0F, _
                            Optional ByVal UY As Single = 0.0F, _
                            Optional ByVal Uz As Single = 0.0F, _
                            Optional ByVal Rx As Single = 0.0F, _
                            Optional ByVal Ry As Single = 0.0F, _
                            Optional ByVal Rz As Single = 0.0F) As Integer


        Dim Msh As Direct3D.Mesh
        Msh = Mesh.Box(m_D3DDev, width, height, depth)
        Msh.ComputeNormals()

        m_Data.Add(Msh)
        m_Matrix.Add(RotateThenTranslateMatrix(Ux, UY, Uz, Rx, Ry, Rz))
        m_Material.Add(CreateMaterial(clr))

        Return m_Data.Count

    End Function


    ''' <summary>
    ''' Starts with three empty lists and stores the device for later mesh creation.
    ''' </summary>
    Sub New(ByVal D3DDev As Device)

        m_D3DDev = D3DDev
        m_Data = New List(Of Mesh)

        m_Matrix = New List(Of Matrix)
        m_Material = New List(Of Material)


    End Sub

    ''' <summary>
    ''' Builds a triangle mesh from one-based caller arrays. X, Y, Z and Color are read at
    ''' 1..NumberVerts, so each needs at least NumberVerts+1 elements. Indices rows 1..NumberFaces,
    ''' columns 1..3, hold one-based vertex numbers. Color gives per-vertex ARGB, while
    ''' Materialcolor sets the mesh material.
    ''' </summary>
    Public Function AddGeneralMesh(ByVal NumberVerts As Integer, _
                                  ByVal NumberFaces As Integer, _
                                  ByVal Indices(,) As Integer, _
                                  ByVal X As Single(), _
                                   ByVal Y As Single(), _
                                    ByVal Z As Single(), _
                                    ByVal Color As Integer(), _
                                    ByVal Materialcolor As Integer) As Integer

        'Updates 11/25/13
        Dim idx As Integer
        ' Flattened zero-based index list with three Shorts per face, so vertex numbers must fit a
        ' 16-bit Short; face (1,2,3) becomes 0,1,2.
        Dim GeneralIndexes(3 * NumberFaces - 1) As Short
        Dim count As Integer
        Dim Msh As Mesh

        count = 0
        For idx = 1 To NumberFaces
            GeneralIndexes(count) = (Indices(idx, 1) - 1)
            count = count + 1

            GeneralIndexes(count) = (Indices(idx, 2) - 1)
            count = count + 1

            GeneralIndexes(count) = (Indices(idx, 3) - 1)
            count = count + 1
        Next
        ' Position, normal and diffuse match the CustomVertex.PositionNormalColored written below;
        ' the Managed pool lets Direct3D restore the buffers after device loss.
        Msh = New Mesh(NumberFaces, NumberVerts, MeshFlags.Managed, VertexFormats.Normal Or VertexFormats.Position Or VertexFormats.Diffuse, m_D3DDev)
        Using vb As VertexBuffer = Msh.VertexBuffer
            ' Lock(0,0,0) locks the whole buffer, and vertices are written in order from the start
            ' with a (0,0,1) normal that ComputeNormals later replaces.
            Dim gs As GraphicsStream = vb.Lock(0, 0, 0)
            For idx = 1 To NumberVerts
                gs.Write(New CustomVertex.PositionNormalColored(X(idx), Y(idx), Z(idx), 0, 0, 1, Color(idx)))
            Next
            vb.Unlock()
        End Using

        Dim pInd As Short()

        ' Locks room for NumberFaces*3 16-bit indices and fills it from GeneralIndexes before
        ' unlocking.
        pInd = Msh.LockIndexBuffer(GetType(Short), 0, Msh.NumberFaces * 3)
        For idx = 0 To 3 * NumberFaces - 1
            pInd(idx) = GeneralIndexes(idx)
        Next
        Msh.UnlockIndexBuffer()

        Msh.ComputeNormals()

        m_Data.Add(Msh)
        ' All-zero arguments give the identity matrix, so vertices are used where the caller
        ' placed them.
        m_Matrix.Add(RotateThenTranslateMatrix(0, 0, 0, 0, 0, 0))
        m_Material.Add(CreateMaterial(Materialcolor))

        Return m_Data.Count

    End Function

    ''' <summary>
    ''' Clones the mesh with a normal component added to its vertex format, disposes the original,
    ''' and computes normals on the clone. The clone is handed back through the ByRef parameter, so
    ''' any other reference to the old mesh points at a disposed object.
    ''' </summary>
    Private Sub CalculateNormals(ByRef m As Mesh)

        Dim temp As Mesh = m
        Dim m2 As Mesh = temp.Clone(temp.Options.Value, m.VertexFormat Or VertexFormats.Normal, m_D3DDev)
        m.Dispose()

        m2.ComputeNormals()

        '*** Replace the old mesh with the new one
        m = m2
    End Sub



End Class
End Namespace
