Option Explicit On
Imports Microsoft.DirectX

Namespace DX
''' <summary>
''' Represents one drawable object as its own lines, triangles, meshes, symbols and texts, plus
''' child models in GraphicsObjects. Models can therefore form a tree, which both hit tests walk
''' depth first. Texts is the only collection built without a device.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("99dc7716-23fe-48d0-912c-5811915b3974")> _
Public Class cGraphicsModel
    Private m_Texts As cGraphicsTextCollection
    Private m_Lines As cGraphicsPositionColoredLineCollection
    Private m_Triangles As cGraphicsPositionNormalColoredTriangleCollection
    Private m_Symbols As cGraphicsSymbolCollection
    ''' <summary>
    ''' These are the child models. Both hit tests recurse into them with the same screen
    ''' coordinates the parent received.
    ''' </summary>
    Private m_GraphicsObjects As cGraphicsModelCollection
    Private m_Name As String
    Private m_Meshes As cGraphicsMeshCollection
    ''' <summary>
    ''' Set to True on construction and untouched by ReInitialize. Within this class, only the Alive
    ''' property reads or writes it.
    ''' </summary>
    Private m_Alive As Boolean
    ''' <summary>
    ''' Every child collection that draws is bound to the same device.
    ''' </summary>
    Public Sub New(ByVal inName As String, ByVal CurrentD3DDev As Direct3D.Device)
        m_Meshes = New cGraphicsMeshCollection(CurrentD3DDev)
        m_Texts = New cGraphicsTextCollection
        m_Lines = New cGraphicsPositionColoredLineCollection(CurrentD3DDev)
        m_Triangles = New cGraphicsPositionNormalColoredTriangleCollection(CurrentD3DDev)
        m_Symbols = New cGraphicsSymbolCollection(CurrentD3DDev)
        m_GraphicsObjects = New cGraphicsModelCollection
        m_Name = inName
        m_Alive = True
    End Sub

    ''' <summary>
    ''' Releases each of the six collections in turn. The fields still refer to them afterwards, and
    ''' only ReInitialize gives the model fresh collections.
    ''' </summary>
    Public Sub Dispose()
        Finalize()
        m_Meshes.Dispose()
        m_Texts.Dispose()
        m_Lines.Dispose()
        m_Triangles.Dispose()
        m_Symbols.Dispose()
        m_GraphicsObjects.Dispose()
    End Sub

    ''' <summary>
    ''' Replaces every collection with an empty one on the new device. Name and Alive are kept.
    ''' </summary>
    Public Sub ReInitialize(ByVal CurrentD3DDev As Direct3D.Device)
        ' The old collections are replaced, not disposed. Any reference a caller took earlier from
        ' a property still points at the old content, not at these new empty collections.
        m_Meshes = New cGraphicsMeshCollection(CurrentD3DDev)
        m_Texts = New cGraphicsTextCollection
        m_Lines = New cGraphicsPositionColoredLineCollection(CurrentD3DDev)
        m_Triangles = New cGraphicsPositionNormalColoredTriangleCollection(CurrentD3DDev)
        m_Symbols = New cGraphicsSymbolCollection(CurrentD3DDev)
        m_GraphicsObjects = New cGraphicsModelCollection
    End Sub

    ''' <summary>
    ''' The read-only properties hand out the live collection. Callers add or remove items through
    ''' it, and after ReInitialize they get the new instances.
    ''' </summary>
    Public ReadOnly Property Meshes() As cGraphicsMeshCollection
        Get
            Meshes = m_Meshes
        End Get
    End Property

    Public ReadOnly Property Texts() As cGraphicsTextCollection
        Get
            Texts = m_Texts
        End Get

    End Property

    Public ReadOnly Property Lines() As cGraphicsPositionColoredLineCollection
        Get
            Lines = m_Lines
        End Get
    End Property

    Public ReadOnly Property Triangles() As cGraphicsPositionNormalColoredTriangleCollection
        Get
            Triangles = m_Triangles
        End Get
    End Property

    Public ReadOnly Property Symbols() As cGraphicsSymbolCollection
        Get
            Symbols = m_Symbols
        End Get
    End Property

    ''' <summary>
    ''' Stored as given; nothing here checks for empty or duplicate names.
    ''' </summary>
    Public Property Name() As String
        Get
            Name = m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    Public Property Alive() As Boolean
        Get
            Alive = m_Alive
        End Get
        Set(ByVal value As Boolean)
            m_Alive = value
        End Set
    End Property

    Public ReadOnly Property GraphicsObjects() As cGraphicsModelCollection
        Get
            GraphicsObjects = m_GraphicsObjects
        End Get
    End Property

    ''' <summary>
    ''' Children are searched only when none of this model's own lines, triangles, meshes or symbols
    ''' is hit. A local hit therefore hides nearer hits in child models.
    ''' </summary>
    Public Function PerformHitTest(ByVal x As Int32, ByVal y As Int32, ByRef minDistance As Double) As Boolean
        ' Each collection fills its distance through the ByRef argument of its own hit test.
        ' mindistmeshes is later reused as scratch space for each child's result.
        Dim mindistLine As Double
        Dim mindistTriangle As Double
        Dim mindistmeshes As Double
        Dim mindistSymbols As Double

        ' All four collections are always tested, so that the smallest distance among their hits
        ' can be taken.
        Dim LineFound As Boolean = m_Lines.PerformHitTest(x, y, mindistLine)
        Dim TriangleFound As Boolean = m_Triangles.PerformHitTest(x, y, mindistTriangle)
        Dim MeshFound As Boolean = m_Meshes.PerformHitTest(x, y, mindistmeshes)
        Dim SymbolFound As Boolean = m_Symbols.PerformHitTest(x, y, mindistSymbols)
        Dim GraphicObjectFound As Boolean
        Dim LocalFound As Boolean = False
        ' The first collection to report a hit sets minDistance, and later hits can only lower it.
        ' For example, a line hit at 5 and a symbol hit at 3, with triangles and meshes missing,
        ' give minDistance 3.
        If LineFound Then
            LocalFound = True
            minDistance = mindistLine
        End If
        If TriangleFound Then
            If Not LocalFound Then
                LocalFound = True
                minDistance = mindistTriangle
            Else
                minDistance = Math.Min(minDistance, mindistTriangle)
            End If
        End If
        If MeshFound Then
            If Not LocalFound Then
                LocalFound = True
                minDistance = mindistmeshes
            Else
                minDistance = Math.Min(minDistance, mindistmeshes)
            End If
        End If
        If SymbolFound Then
            If Not LocalFound Then
                LocalFound = True
                minDistance = mindistSymbols
            Else
                minDistance = Math.Min(minDistance, mindistSymbols)
            End If
        End If
        ' If nothing local or in any child is hit, minDistance keeps the value the caller passed
        ' in and False is returned.
        If LocalFound Then Return True
        ' Recurses into child models, keeping the smallest distance among the children that report
        ' a hit.
        For Each cgmo As cGraphicsModel In m_GraphicsObjects.Models
            ' Each child applies the same rule. Within any branch, the search stops at the first
            ' model that has a hit of its own.
            If cgmo.PerformHitTest(x, y, mindistmeshes) Then
                If GraphicObjectFound Then
                    minDistance = Math.Min(minDistance, mindistmeshes)
                Else
                    GraphicObjectFound = True
                    minDistance = mindistmeshes
                End If
            End If
        Next
        ' When several children hit, minDistance ends at the smallest distance any of them
        ' reported.
        Return GraphicObjectFound
    End Function

    ''' <summary>
    ''' Returns at the first collection that reports a hit, checking in this order: lines,
    ''' triangles, meshes, symbols, then child models.
    ''' </summary>
    Public Function PerformHitTest(ByVal x1 As Int32, ByVal y1 As Int32, ByVal x2 As Int32, ByVal y2 As Int32) As Boolean
        ' Tests the area between two screen points and reports only whether something lies in it,
        ' with no distance. Any hit gives True, so the order only decides which collections get
        ' skipped.
        If Lines.PerformHitTest(x1, y1, x2, y2) Then Return True
        If Triangles.PerformHitTest(x1, y1, x2, y2) Then Return True
        If Meshes.PerformHitTest(x1, y1, x2, y2) Then Return True
        If Symbols.PerformHitTest(x1, y1, x2, y2) Then Return True
        For Each cgmo As cGraphicsModel In m_GraphicsObjects.Models
            ' Recurses depth first. The first child subtree with any hit ends the search for the
            ' whole model.
            If cgmo.PerformHitTest(x1, y1, x2, y2) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Builds one material and sets it on the mesh collection only. Lines, triangles and symbols
    ''' are not given it.
    ''' </summary>
    Public Sub AssignMaterial(ByVal inDisp As cDisplaySettingsPiping)
        Dim IncomingMaterial As New Microsoft.DirectX.Direct3D.Material
        ' Diffuse and specular both carry alpha 100.
        IncomingMaterial.Diffuse = Drawing.Color.FromArgb(100, 128, 128, 128)
        IncomingMaterial.Specular = Drawing.Color.FromArgb(100, 228, 128, 228)
        Meshes.Material = IncomingMaterial
    End Sub

End Class
End Namespace
