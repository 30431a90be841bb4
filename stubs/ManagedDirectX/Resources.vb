' Stands in for Managed DirectX 1.1: buffers, meshes, textures, shaders and vertex types. Buffers and
' meshes keep the data written to them; nothing is drawn.
Imports System.Drawing
Imports System.Math
Imports System.Runtime.InteropServices
Imports Microsoft.DirectX.Direct3D

Namespace Global.Microsoft.DirectX

    ' Writes vertices, one structure after another, into a vertex store.
    Public Class GraphicsStream
        Implements IDisposable
        Friend ReadOnly Data As Byte()
        Private m_Position As Integer

        Friend Sub New(data As Byte(), Optional position As Integer = 0)
            Me.Data = data : m_Position = position
        End Sub

        Public Sub Write(value As Object)
            m_Position += VertexData.Write(value, Data, m_Position)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Global.Microsoft.DirectX.Direct3D

    ' Vertex bytes: structures copied in and out with the interop layout, the parts of a vertex format.
    Friend Module VertexData
        Function Read(bytes As Byte(), offset As Integer, t As Type) As Object
            Dim tmp(Marshal.SizeOf(t) - 1) As Byte
            Array.Copy(bytes, offset, tmp, 0, Max(0, Min(tmp.Length, bytes.Length - offset)))
            Dim h As GCHandle = GCHandle.Alloc(tmp, GCHandleType.Pinned)
            Try
                Return Marshal.PtrToStructure(h.AddrOfPinnedObject(), t)
            Finally
                h.Free()
            End Try
        End Function

        Function Write(value As Object, bytes As Byte(), offset As Integer) As Integer
            Dim tmp(Marshal.SizeOf(value) - 1) As Byte
            Dim h As GCHandle = GCHandle.Alloc(tmp, GCHandleType.Pinned)
            Try
                Marshal.StructureToPtr(value, h.AddrOfPinnedObject(), False)
            Finally
                h.Free()
            End Try
            Array.Copy(tmp, 0, bytes, offset, Max(0, Min(tmp.Length, bytes.Length - offset)))
            Return tmp.Length
        End Function

        ' Byte offsets of position, normal, diffuse and texture coordinates (-1 when absent), then the size.
        Function Layout(format As VertexFormats) As Integer()
            Dim r As Integer() = {0, -1, -1, -1, If((format And VertexFormats.Transformed) <> 0, 16, 12)}
            If (format And VertexFormats.Normal) <> 0 Then r(1) = r(4) : r(4) += 12
            If (format And VertexFormats.Diffuse) <> 0 Then r(2) = r(4) : r(4) += 4
            If (format And VertexFormats.Texture1) <> 0 Then r(3) = r(4) : r(4) += 8
            Return r
        End Function
    End Module

    Public MustInherit Class Resource
        Implements IDisposable
        Friend m_Disposed As Boolean

        ''' <summary>
        ''' Dispose only raises the flag that VertexBuffer.Disposed reports; the library also
        ''' releases the device resource.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            m_Disposed = True
        End Sub
    End Class

    Public Class Surface
        Inherits Resource
    End Class

    Public Class Texture
        Inherits Resource
        Private ReadOnly m_Surface As New Surface()

        ''' <summary>
        ''' The device, bitmap, usage and pool are all ignored, and no pixel data is kept.
        ''' </summary>
        Public Sub New(device As Device, image As Bitmap, usage As Usage, pool As Pool)
        End Sub

        ''' <summary>
        ''' Every level gives the one shared surface, while the library returns the surface of the
        ''' requested mip level.
        ''' </summary>
        Public Function GetSurfaceLevel(level As Integer) As Surface
            Return m_Surface
        End Function
    End Class

    Public Class VertexBuffer
        Inherits Resource
        Private ReadOnly m_Data As Array
        Private ReadOnly m_Bytes As Byte()

        Public Event Created As EventHandler

        ' The typed store that Lock(offset, flags) hands out, numVerts elements of vertexType.
        Public Sub New(vertexType As Type, numVerts As Integer, device As Device, usage As Usage, vertexFormat As VertexFormats, pool As Pool)
            m_Data = Array.CreateInstance(vertexType, numVerts)
        End Sub

        ' A mesh's vertex bytes.
        Friend Sub New(bytes As Byte())
            m_Bytes = bytes
        End Sub

        Public ReadOnly Property Disposed As Boolean
            Get
                Return m_Disposed
            End Get
        End Property

        ''' <summary>
        ''' offsetToLock and flags are ignored, and the same typed store comes back on every call,
        ''' so writes land at once without Unlock. A buffer taken from a mesh has no typed store and
        ''' gives Nothing. The library locks from offsetToLock.
        ''' </summary>
        Public Function Lock(offsetToLock As Integer, flags As LockFlags) As Array
            Return m_Data
        End Function

        ''' <summary>
        ''' sizeToLock and flags are ignored, and the stream runs from offsetToLock to the end of
        ''' the mesh's bytes. A buffer built with the typed constructor has no bytes behind this
        ''' stream.
        ''' </summary>
        Public Function Lock(offsetToLock As Integer, sizeToLock As Integer, flags As LockFlags) As GraphicsStream
            Return New GraphicsStream(m_Bytes, offsetToLock)
        End Function

        Public Sub Unlock()
        End Sub
    End Class

    Public Class IndexBuffer
        Inherits Resource
        Private ReadOnly m_Data As Array

        Public Sub New(typeIndexType As Type, numberIndices As Integer, device As Device, usage As Usage, pool As Pool)
            m_Data = Array.CreateInstance(typeIndexType, numberIndices)
        End Sub

        ''' <summary>
        ''' As in VertexBuffer, the offset and flags are ignored and the one store is returned every
        ''' time.
        ''' </summary>
        Public Function Lock(offsetToLock As Integer, flags As LockFlags) As Array
            Return m_Data
        End Function

        Public Sub Unlock()
        End Sub
    End Class

    Public Class VertexShader
        Inherits Resource

        ''' <summary>
        ''' The shader code is ignored and nothing is compiled or kept. The same holds for
        ''' PixelShader.
        ''' </summary>
        Public Sub New(device As Device, functionCode As GraphicsStream)
        End Sub
    End Class

    Public Class PixelShader
        Inherits Resource

        Public Sub New(device As Device, functionCode As GraphicsStream)
        End Sub
    End Class

    Public Class VertexDeclaration
        Inherits Resource
        Private ReadOnly m_Elements As VertexElement()

        Public Sub New(device As Device, elements As VertexElement())
            m_Elements = elements
        End Sub
    End Class

    Public Structure VertexElement
        Private ReadOnly m_Stream, m_Offset As Short
        Private ReadOnly m_Type As DeclarationType
        Private ReadOnly m_Method As DeclarationMethod
        Private ReadOnly m_Usage As DeclarationUsage
        Private ReadOnly m_UsageIndex As Byte

        Public Sub New(stream As Short, offset As Short, declType As DeclarationType,
                declMethod As DeclarationMethod, declUsage As DeclarationUsage, usageIndex As Byte)
            m_Stream = stream : m_Offset = offset : m_Type = declType : m_Method = declMethod : m_Usage = declUsage : m_UsageIndex = usageIndex
        End Sub

        ' Stream 255 with the unused type (17) ends a declaration.
        Public Shared ReadOnly Property VertexDeclarationEnd As VertexElement
            Get
                Return New VertexElement(255, 0, CType(17, DeclarationType), 0, 0, 0)
            End Get
        End Property
    End Structure

    Public Structure IntersectInformation
        Public Dist As Single
    End Structure

    Public Class MeshOptions
        Public ReadOnly Property Value As MeshFlags

        Friend Sub New(flags As MeshFlags)
            Value = flags
        End Sub
    End Class

    ' A mesh keeps its vertices as bytes in the layout of its vertex format and its indices as 16-bit values.
    Public Class Mesh
        Inherits Resource
        Private ReadOnly m_Flags As MeshFlags
        Private ReadOnly m_Format As VertexFormats
        Private ReadOnly m_Vertices As Byte()
        Private ReadOnly m_Indices As Short()
        Private m_Locked As Array

        Public Sub New(numFaces As Integer, numVertices As Integer, options As MeshFlags, vertexFormat As VertexFormats, device As Device)
            m_Flags = options : m_Format = vertexFormat
            m_Vertices = New Byte(numVertices * VertexData.Layout(vertexFormat)(4) - 1) {}
            m_Indices = New Short(numFaces * 3 - 1) {}
        End Sub

        Public ReadOnly Property NumberFaces As Integer
            Get
                Return m_Indices.Length \ 3
            End Get
        End Property

        Public ReadOnly Property NumberVertices As Integer
            Get
                Return m_Vertices.Length \ VertexData.Layout(m_Format)(4)
            End Get
        End Property

        Public ReadOnly Property VertexFormat As VertexFormats
            Get
                Return m_Format
            End Get
        End Property

        Public ReadOnly Property VertexBuffer As VertexBuffer
            Get
                Return New VertexBuffer(m_Vertices)
            End Get
        End Property

        Public ReadOnly Property Options As MeshOptions
            Get
                Return New MeshOptions(m_Flags)
            End Get
        End Property

        Public Sub DrawSubset(attributeID As Integer)
        End Sub

        ' A copy of the vertices as an array of typeVertex; UnlockVertexBuffer writes it back.
        Public Function LockVertexBuffer(typeVertex As Type, flags As LockFlags, ParamArray ranks As Integer()) As Array
            m_Locked = Array.CreateInstance(typeVertex, ranks(0))
            For i As Integer = 0 To ranks(0) - 1
                m_Locked.SetValue(VertexData.Read(m_Vertices, i * Marshal.SizeOf(typeVertex), typeVertex), i)
            Next
            Return m_Locked
        End Function

        Public Sub UnlockVertexBuffer()
            Dim s As New GraphicsStream(m_Vertices)
            For Each v As Object In m_Locked
                s.Write(v)
            Next
        End Sub

        Public Function LockIndexBuffer(typeIndex As Type, flags As LockFlags, ParamArray ranks As Integer()) As Array
            ' typeIndex, flags and ranks are ignored. The 16-bit index store itself is returned,
            ' so writes reach the mesh at once, while the library hands back an array of the
            ' requested index type.
            Return m_Indices
        End Function

        Public Sub UnlockIndexBuffer()
        End Sub

        ' The same faces in another vertex format: the parts both formats have are copied, the others are zero.
        Public Function Clone(options As MeshFlags, vertexFormat As VertexFormats, device As Device) As Mesh
            Dim m As New Mesh(NumberFaces, NumberVertices, options, vertexFormat, device)
            Dim a As Integer() = VertexData.Layout(m_Format), b As Integer() = VertexData.Layout(vertexFormat), size As Integer() = {12, 12, 4, 8}
            m_Indices.CopyTo(m.m_Indices, 0)
            For v As Integer = 0 To NumberVertices - 1
                For p As Integer = 0 To 3
                    If a(p) >= 0 AndAlso b(p) >= 0 Then Array.Copy(m_Vertices, v * a(4) + a(p), m.m_Vertices, v * b(4) + b(p), size(p))
                Next
            Next
            Return m
        End Function

        ' Each vertex normal is the normalized sum of the area-weighted normals of the faces around it.
        Public Sub ComputeNormals()
            Dim n(NumberVertices - 1) As Vector3
            For f As Integer = 0 To NumberFaces - 1
                Dim fn As Vector3 = Vector3.Cross(Position(Index(f, 1)) - Position(Index(f, 0)), Position(Index(f, 2)) - Position(Index(f, 0)))
                For k As Integer = 0 To 2
                    Dim i As Integer = Index(f, k)
                    n(i).X += fn.X : n(i).Y += fn.Y : n(i).Z += fn.Z
                Next
            Next
            Dim l As Integer() = VertexData.Layout(m_Format)
            For i As Integer = 0 To n.Length - 1
                VertexData.Write(Vector3.Normalize(n(i)), m_Vertices, i * l(4) + l(1))
            Next
        End Sub

        ' The nearest face the ray meets, on either side.
        Public Function Intersect(rayPos As Vector3, rayDir As Vector3, ByRef closestHit As IntersectInformation) As Boolean
            ' Only Dist is filled, while the library's IntersectInformation also reports
            ' FaceIndex, U and V.
            Dim hit As Boolean = False
            For f As Integer = 0 To NumberFaces - 1
                Dim p0 As Vector3 = Position(Index(f, 0)), e1 As Vector3 = Position(Index(f, 1)) - p0, e2 As Vector3 = Position(Index(f, 2)) - p0
                Dim q As Vector3 = Vector3.Cross(rayDir, e2), det As Single = Vector3.Dot(e1, q)
                If det = 0 Then Continue For
                Dim s As Vector3 = rayPos - p0, r As Vector3 = Vector3.Cross(s, e1)
                Dim u As Single = Vector3.Dot(s, q) / det, v As Single = Vector3.Dot(rayDir, r) / det, t As Single = Vector3.Dot(e2, r) / det
                If u >= 0 AndAlso v >= 0 AndAlso u + v <= 1 AndAlso t >= 0 AndAlso (Not hit OrElse t < closestHit.Dist) Then
                    closestHit.Dist = t : hit = True
                End If
            Next
            Return hit
        End Function

        Private Function Index(face As Integer, corner As Integer) As Integer
            Return m_Indices(face * 3 + corner) And &HFFFF
        End Function

        Private Function Position(i As Integer) As Vector3
            Return CType(VertexData.Read(m_Vertices, i * VertexData.Layout(m_Format)(4), GetType(Vector3)), Vector3)
        End Function

        Public Shared Function Box(device As Device, width As Single, height As Single, depth As Single) As Mesh
            Dim x As New Vector3(width, 0, 0), y As New Vector3(0, height, 0), z As New Vector3(0, 0, depth)
            Return Patches(device, 1, 1, Side(x, y, z), Side(-x, y, z), Side(y, x, z), Side(-y, x, z), Side(z, x, y), Side(-z, x, y))
        End Function

        ' Along z from -length/2 (radius1) to length/2 (radius2), closed at both ends.
        Public Shared Function Cylinder(device As Device, radius1 As Single, radius2 As Single, length As Single, slices As Integer, stacks As Integer) As Mesh
            Return Patches(device, slices, stacks,
                Function(u, v) {Ring(u, radius1 + (radius2 - radius1) * v, length * (v - 0.5F)), Vector3.Normalize(Ring(u, length, radius1 - radius2))},
                Function(u, v) {Ring(u, radius1 * v, -length / 2), New Vector3(0, 0, -1)},
                Function(u, v) {Ring(u, radius2 * v, length / 2), New Vector3(0, 0, 1)})
        End Function

        ''' <summary>
        ''' Seam and pole vertices are repeated, giving (slices+1)×(stacks+1) vertices and
        ''' 2×slices×stacks faces. For 10 slices and 10 stacks that is 121 vertices and 200 faces,
        ''' while D3DX's sphere shares its poles and makes 92 vertices and 180 faces.
        ''' </summary>
        Public Shared Function Sphere(device As Device, radius As Single, slices As Integer, stacks As Integer) As Mesh
            Return Patches(device, slices, stacks, Function(u, v)
                                                       Dim n As Vector3 = Ring(u, CSng(Sin(PI * v)), CSng(Cos(PI * v)))
                                                       Return {Vector3.Multiply(n, radius), n}
                                                   End Function)
        End Function

        ' About the z axis: the tube of innerRadius runs round a circle of outerRadius.
        Public Shared Function Torus(device As Device, innerRadius As Single, outerRadius As Single, sides As Integer, rings As Integer) As Mesh
            Return Patches(device, rings, sides, Function(u, v)
                                                     Dim c As Single = CSng(Cos(2 * PI * v)), s As Single = CSng(Sin(2 * PI * v))
                                                     Return {Ring(u, outerRadius + innerRadius * c, innerRadius * s), Ring(u, c, s)}
                                                 End Function)
        End Function

        ' The point at fraction u of a turn about the z axis, at the given radius and height.
        Private Shared Function Ring(u As Single, radius As Single, z As Single) As Vector3
            Return New Vector3(CSng(radius * Cos(2 * PI * u)), CSng(radius * Sin(2 * PI * u)), z)
        End Function

        ' The face of a box whose centre lies at d/2, spanned by a and b.
        Private Shared Function Side(d As Vector3, a As Vector3, b As Vector3) As Func(Of Single, Single, Vector3())
            Return Function(u, v) {New Vector3(d.X / 2 + (u - 0.5F) * a.X + (v - 0.5F) * b.X, d.Y / 2 + (u - 0.5F) * a.Y + (v - 0.5F) * b.Y,
                                               d.Z / 2 + (u - 0.5F) * a.Z + (v - 0.5F) * b.Z), Vector3.Normalize(d)}
        End Function

        ' A Position|Normal mesh from surfaces (u, v in 0..1 to point and normal), each cut into slices x stacks
        ' quads; faces wind clockwise seen from the normal side.
        Private Shared Function Patches(device As Device, slices As Integer, stacks As Integer, ParamArray surface As Func(Of Single, Single, Vector3())()) As Mesh
            Dim per As Integer = (slices + 1) * (stacks + 1), f As Integer = 0
            Dim m As New Mesh(surface.Length * slices * stacks * 2, surface.Length * per, MeshFlags.Managed, VertexFormats.Position Or VertexFormats.Normal, device)
            Dim s As New GraphicsStream(m.m_Vertices)
            For k As Integer = 0 To surface.Length - 1
                For j As Integer = 0 To stacks
                    For i As Integer = 0 To slices
                        Dim pn As Vector3() = surface(k)(CSng(i / slices), CSng(j / stacks))
                        s.Write(pn(0)) : s.Write(pn(1))
                    Next
                Next
                For j As Integer = 0 To stacks - 1
                    For i As Integer = 0 To slices - 1
                        Dim a As Integer = k * per + j * (slices + 1) + i, c As Integer = a + slices + 1
                        m.SetFace(f, a, a + 1, c) : m.SetFace(f + 1, a + 1, c + 1, c) : f += 2
                    Next
                Next
            Next
            Return m
        End Function

        Private Sub SetFace(f As Integer, a As Integer, b As Integer, c As Integer)
            Dim n As Vector3 = CType(VertexData.Read(m_Vertices, a * 24 + 12, GetType(Vector3)), Vector3)
            If Vector3.Dot(Vector3.Cross(Position(b) - Position(a), Position(c) - Position(a)), n) < 0 Then
                Dim t As Integer = b : b = c : c = t
            End If
            m_Indices(f * 3) = CShort(a) : m_Indices(f * 3 + 1) = CShort(b) : m_Indices(f * 3 + 2) = CShort(c)
        End Sub
    End Class

    Public Class CustomVertex

        Public Structure PositionColored
            Public X, Y, Z As Single
            Public Color As Integer
            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Diffuse

            Public Sub New(xvalue As Single, yvalue As Single, zvalue As Single, c As Integer)
                X = xvalue : Y = yvalue : Z = zvalue : Color = c
            End Sub

            Public Sub New(value As Vector3, c As Integer)
                Me.New(value.X, value.Y, value.Z, c)
            End Sub
        End Structure

        Public Structure PositionNormalColored
            Public X, Y, Z, Nx, Ny, Nz As Single
            Public Color As Integer
            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Normal Or VertexFormats.Diffuse

            Public Sub New(xvalue As Single, yvalue As Single, zvalue As Single, nxvalue As Single, nyvalue As Single, nzvalue As Single, c As Integer)
                X = xvalue : Y = yvalue : Z = zvalue : Nx = nxvalue : Ny = nyvalue : Nz = nzvalue : Color = c
            End Sub

            Public Sub New(pos As Vector3, nor As Vector3, c As Integer)
                Me.New(pos.X, pos.Y, pos.Z, nor.X, nor.Y, nor.Z, c)
            End Sub

            Public ReadOnly Property Position As Vector3
                Get
                    Return New Vector3(X, Y, Z)
                End Get
            End Property

            Public ReadOnly Property Normal As Vector3
                Get
                    Return New Vector3(Nx, Ny, Nz)
                End Get
            End Property
        End Structure

        Public Structure PositionNormalTextured
            ''' <summary>
            ''' These fields are private and read-only here, while the library's vertex structures
            ''' expose them as public fields. The same holds for the transformed vertices below.
            ''' </summary>
            Private ReadOnly X, Y, Z, Nx, Ny, Nz, Tu, Tv As Single
            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Normal Or VertexFormats.Texture1

            Public Sub New(xvalue As Single, yvalue As Single, zvalue As Single, nxvalue As Single,
                    nyvalue As Single, nzvalue As Single, u As Single, v As Single)
                X = xvalue : Y = yvalue : Z = zvalue : Nx = nxvalue : Ny = nyvalue : Nz = nzvalue : Tu = u : Tv = v
            End Sub
        End Structure

        Public Structure TransformedColored
            Private ReadOnly X, Y, Z, Rhw As Single
            Private ReadOnly Color As Integer
            Public Const Format As VertexFormats = VertexFormats.Transformed Or VertexFormats.Diffuse

            Public Sub New(xvalue As Single, yvalue As Single, zvalue As Single, rhwvalue As Single, c As Integer)
                X = xvalue : Y = yvalue : Z = zvalue : Rhw = rhwvalue : Color = c
            End Sub
        End Structure

        Public Structure TransformedTextured
            Private ReadOnly X, Y, Z, Rhw, Tu, Tv As Single
            Public Const Format As VertexFormats = VertexFormats.Transformed Or VertexFormats.Texture1

            Public Sub New(xvalue As Single, yvalue As Single, zvalue As Single, rhwvalue As Single, u As Single, v As Single)
                X = xvalue : Y = yvalue : Z = zvalue : Rhw = rhwvalue : Tu = u : Tv = v
            End Sub
        End Structure

    End Class

End Namespace
