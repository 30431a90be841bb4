' Stands in for Managed DirectX 1.1: the D3DX helpers (text, sprites, lines, effects, shaders,
' loaders, bounds). Nothing is drawn, compiled, loaded or saved.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Global.Microsoft.DirectX.Direct3D

    Public Class D3DX
    End Class

    Public Class Font
        Inherits Resource
        Private ReadOnly m_Font As System.Drawing.Font

        Public Sub New(device As Device, font As System.Drawing.Font)
            m_Font = font
        End Sub

        Public ReadOnly Property Disposed As Boolean
            Get
                Return m_Disposed
            End Get
        End Property

        ' Returns the height of the text, as drawing it would.
        Public Function DrawText(sprite As Sprite, text As String, rect As Rectangle, format As DrawTextFormat, color As Color) As Integer
            ' DrawText ignores rect and format here, so text that Direct3D would wrap inside the
            ' rectangle is measured as a single line of the GDI font.
            Return MeasureString(sprite, text, format, color).Height
        End Function

        Public Function MeasureString(sprite As Sprite, text As String, format As DrawTextFormat, color As Color) As Rectangle
            Return New Rectangle(Point.Empty, TextRenderer.MeasureText(text, m_Font))
        End Function
    End Class

    Public Class Sprite
        Inherits Resource

        Public Sub New(device As Device)
        End Sub

        Public Property Transform As Matrix = Matrix.Identity

        Public Sub Begin(flags As SpriteFlags)
        End Sub

        Public Sub [End]()
        End Sub

        Public Sub Flush()
        End Sub
    End Class

    Public Class Line
        Inherits Resource

        Public Sub New(device As Device)
        End Sub

        Public Property Width As Single = 1
        Public Property Antialias As Boolean
        Public Property Pattern As Integer = -1
        Public Property PatternScale As Single = 1

        Public Sub Begin()
        End Sub

        Public Sub Draw(vertexList As Vector2(), color As Color)
        End Sub

        Public Sub [End]()
        End Sub
    End Class

    Public Class EffectHandle
    End Class

    Public Class Effect
        Inherits Resource

        ' Returns the number of passes.
        Public Function Begin(flags As Integer) As Integer
            ' There is always one pass here, whatever the technique, and the SetValue overloads
            ' below keep nothing.
            Return 1
        End Function

        Public Sub BeginPass(pass As Integer)
        End Sub

        Public Sub EndPass()
        End Sub

        Public Sub [End]()
        End Sub

        Public Sub CommitChanges()
        End Sub

        Public Function GetParameter(parameter As EffectHandle, name As String) As EffectHandle
            ' A name the effect lacks still gets a new handle here, where Direct3D gives no handle
            ' (null).
            Return New EffectHandle()
        End Function

        Public Function GetParameterBySemantic(parameter As EffectHandle, semantic As String) As EffectHandle
            Return New EffectHandle()
        End Function

        Public Sub SetValue(parameter As EffectHandle, value As Matrix)
        End Sub

        Public Sub SetValue(parameter As EffectHandle, value As Vector4)
        End Sub

        Public Sub SetValue(parameter As EffectHandle, value As Single)
        End Sub

        Public Sub SetValue(parameter As EffectHandle, value As Texture)
        End Sub
    End Class

    Public Class ConstantTable
        Inherits Resource

        Public Function GetConstant(constant As EffectHandle, name As String) As EffectHandle
            Return New EffectHandle()
        End Function

        Public Sub SetDefaults(device As Device)
        End Sub

        Public Sub SetValue(device As Device, effectHandle As EffectHandle, value As Matrix)
        End Sub

        Public Sub SetValue(device As Device, effectHandle As EffectHandle, value As Vector4)
        End Sub
    End Class

    Public NotInheritable Class ShaderLoader
        ' Compiles nothing: no errors, an empty constant table and empty code.
        Public Shared Function CompileShaderFromFile(sourceFile As String, entryPoint As String,
                defines As Object, includeFile As Object, profile As String, flags As ShaderFlags,
                ByRef compilationErrors As String, ByRef table As ConstantTable) As GraphicsStream
            compilationErrors = "" : table = New ConstantTable()
            Return New GraphicsStream(New Byte() {})
        End Function
    End Class

    Public NotInheritable Class TextureLoader
        Public Shared Function FromFile(device As Device, srcFile As String) As Texture
            ' srcFile is never opened, so a missing or unreadable file does not throw as it would
            ' in Managed DirectX.
            Return New Texture(device, Nothing, Usage.None, Pool.Managed)
        End Function
    End Class

    Public NotInheritable Class SurfaceLoader
        Public Shared Sub Save(destFile As String, destFormat As ImageFileFormat, srcSurface As Surface)
        End Sub

        Public Shared Function SaveToStream(destFormat As ImageFileFormat, srcSurface As Surface) As GraphicsStream
            ' This returns an empty stream, not the encoded image that Managed DirectX returns.
            Return New GraphicsStream(New Byte() {})
        End Function
    End Class

    Public NotInheritable Class Geometry
        ' The smallest box holding the positions of the first numVertices vertices of the stream.
        Public Shared Function ComputeBoundingBox(pointsFvf As GraphicsStream, numVertices As Integer,
                vertexFormat As VertexFormats, ByRef min As Vector3, ByRef max As Vector3) As Boolean
            Dim stride As Integer = VertexData.Layout(vertexFormat)(4)
            min = New Vector3(Single.MaxValue, Single.MaxValue, Single.MaxValue) : max = New Vector3(Single.MinValue, Single.MinValue, Single.MinValue)
            For i As Integer = 0 To numVertices - 1
                Dim p As Vector3 = CType(VertexData.Read(pointsFvf.Data, i * stride, GetType(Vector3)), Vector3)
                min = New Vector3(Math.Min(min.X, p.X), Math.Min(min.Y, p.Y), Math.Min(min.Z, p.Z))
                max = New Vector3(Math.Max(max.X, p.X), Math.Max(max.Y, p.Y), Math.Max(max.Z, p.Z))
            Next
            Return True
        End Function
    End Class

End Namespace
