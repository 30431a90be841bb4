Imports ZENLELIX.ZENLELIXCommon
Imports ZENLELIX.NAUtil.Gr3D

' Flat plates in the XY plane, centred on the origin. Holes are centred too; a plate has no end planes.

''' <summary>
''' A rectangular plate: a grid of quads, each side cut into ceil(side / MaxMeshSizeAve) parts.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("d709914d-93af-4b77-834b-a3f959da2c43")> _
Public Class cPlateRectangle
    Inherits cTemplateComponent

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cPlateRectangle)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    ''' <summary>Copies the dimensions from another cPlateRectangle; from anything else it takes the defaults and its default Name.</summary>
    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        m_Category = eComponentCategories.PlatesRect
        Dim Temp As cPlateRectangle = TryCast(inValue, cPlateRectangle)
        If (Temp Is Nothing = False) Then
            Width = Temp.Width : Length = Temp.Length : Thickness = Temp.Thickness
        Else
            Name = eComponentPlatesRectangular.PlateRectangle.ToString
            Width = 48 : Length = 36 : Thickness = 0.5
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cPlateRectangle(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Width"), cDescriptionAttribute("Plate size along X")>
    Public Property Width As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Length"), cDescriptionAttribute("Plate size along Y")>
    Public Property Length As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Shell thickness of the plate")>
    Public Property Thickness As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        m_EndPlanes.Clear()
        Dim r As New cGMEntities
        Dim nx As Integer = Parts(Width, m_MaxMeshSizeAve), ny As Integer = Parts(Length, m_MaxMeshSizeAve)
        Dim xs(nx) As Double, ys(ny) As Double
        For k As Integer = 0 To nx : xs(k) = Width * (k / nx - 0.5) : Next
        For k As Integer = 0 To ny : ys(k) = Length * (k / ny - 0.5) : Next
        AddGrid(r, xs, ys, Thickness)
        Return r
    End Function

End Class

''' <summary>
''' A rectangular plate with a circular hole: a loft from the hole circle to the outline sampled at the same angles.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("6771008e-17b1-46e8-94b9-e00245784a9d")> _
Public Class cPlateRectangleHoleCircle
    Inherits cTemplateComponent

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cPlateRectangleHoleCircle)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    ''' <summary>Copies the dimensions from another cPlateRectangleHoleCircle; from anything else it takes the defaults and its default Name.</summary>
    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        m_Category = eComponentCategories.PlatesRect
        Dim Temp As cPlateRectangleHoleCircle = TryCast(inValue, cPlateRectangleHoleCircle)
        If (Temp Is Nothing = False) Then
            Width = Temp.Width : Length = Temp.Length : Thickness = Temp.Thickness : HoleDiameter = Temp.HoleDiameter
        Else
            Name = eComponentPlatesRectangular.PlateRectangleHoleCircle.ToString
            Width = 48 : Length = 36 : Thickness = 0.5 : HoleDiameter = 12
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cPlateRectangleHoleCircle(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Width"), cDescriptionAttribute("Plate size along X")>
    Public Property Width As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Length"), cDescriptionAttribute("Plate size along Y")>
    Public Property Length As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Shell thickness of the plate")>
    Public Property Thickness As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Hole Diameter"), cDescriptionAttribute("Diameter of the centred hole")>
    Public Property HoleDiameter As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        m_EndPlanes.Clear()
        Dim r As New cGMEntities
        Dim aHole As List(Of sPoint3D) = CircleRing(New sPoint3D, ZDir, HoleDiameter, m_NumMeshRadial)
        Loft(r, RectangleAt(aHole, Width, Length), aHole, m_MaxMeshSizeAve, Thickness)
        Return r
    End Function

End Class

''' <summary>
''' A rectangular plate with a rectangular hole: a loft from the hole to the outline, both sampled at the same angles.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("5daad81b-c13f-4b17-9b75-16039db76f57")> _
Public Class cPlateRectangleHoleRectangle
    Inherits cTemplateComponent

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cPlateRectangleHoleRectangle)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    ''' <summary>Copies the dimensions from another cPlateRectangleHoleRectangle; from anything else it takes the defaults and its default Name.</summary>
    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        m_Category = eComponentCategories.PlatesRect
        Dim Temp As cPlateRectangleHoleRectangle = TryCast(inValue, cPlateRectangleHoleRectangle)
        If (Temp Is Nothing = False) Then
            Width = Temp.Width : Length = Temp.Length : Thickness = Temp.Thickness : HoleWidth = Temp.HoleWidth : HoleLength = Temp.HoleLength
        Else
            Name = eComponentPlatesRectangular.PlateRectangleHoleRectangle.ToString
            Width = 48 : Length = 36 : Thickness = 0.5 : HoleWidth = 16 : HoleLength = 12
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cPlateRectangleHoleRectangle(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Width"), cDescriptionAttribute("Plate size along X")>
    Public Property Width As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Length"), cDescriptionAttribute("Plate size along Y")>
    Public Property Length As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Shell thickness of the plate")>
    Public Property Thickness As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Hole Width"), cDescriptionAttribute("Hole size along X")>
    Public Property HoleWidth As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Hole Length"), cDescriptionAttribute("Hole size along Y")>
    Public Property HoleLength As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        m_EndPlanes.Clear()
        Dim r As New cGMEntities
        Dim aRays As List(Of sPoint3D) = CircleRing(New sPoint3D, ZDir, 1, m_NumMeshRadial)
        Loft(r, RectangleAt(aRays, Width, Length), RectangleAt(aRays, HoleWidth, HoleLength), m_MaxMeshSizeAve, Thickness)
        Return r
    End Function

End Class

''' <summary>
''' A circular plate: a grid on the inner square of half the diameter, plus a loft from that square to the
''' circle. The grid lines sit where rays at even angles cross the square's sides, so the square's
''' boundary nodes lie at NumMeshRadial (rounded up to a multiple of 4) even angles.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("7b4670ca-fdde-45fe-bfda-cc934c905af6")> _
Public Class cPlateCircle
    Inherits cTemplateComponent

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cPlateCircle)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    ''' <summary>Copies the dimensions from another cPlateCircle; from anything else it takes the defaults and its default Name.</summary>
    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        m_Category = eComponentCategories.PlatesCircular
        Dim Temp As cPlateCircle = TryCast(inValue, cPlateCircle)
        If (Temp Is Nothing = False) Then
            Diameter = Temp.Diameter : Thickness = Temp.Thickness
        Else
            Name = eComponentPlatesCircular.PlateCircle.ToString
            Diameter = 36 : Thickness = 0.5
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cPlateCircle(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Diameter"), cDescriptionAttribute("Outer diameter of the plate")>
    Public Property Diameter As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Shell thickness of the plate")>
    Public Property Thickness As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        m_EndPlanes.Clear()
        Dim r As New cGMEntities
        Dim m As Integer = Parts(m_NumMeshRadial, 4), h As Double = Diameter / 4
        Dim cs(m) As Double
        For k As Integer = 0 To m : cs(k) = If(2 * k = m, 0, h * Math.Tan(Math.PI / 4 * (2 * k / m - 1))) : Next
        cs(0) = -h : cs(m) = h
        AddGrid(r, cs, cs, Thickness)
        ' The square's boundary counter-clockwise: right, top, left and bottom sides.
        Dim aSquare As New List(Of sPoint3D)
        For k As Integer = 0 To m - 1 : aSquare.Add(New sPoint3D(h, cs(k), 0)) : Next
        For k As Integer = 0 To m - 1 : aSquare.Add(New sPoint3D(cs(m - k), h, 0)) : Next
        For k As Integer = 0 To m - 1 : aSquare.Add(New sPoint3D(-h, cs(m - k), 0)) : Next
        For k As Integer = 0 To m - 1 : aSquare.Add(New sPoint3D(cs(k), -h, 0)) : Next
        ' The circle at the same angles as the square's points.
        Dim aCircle As New List(Of sPoint3D)
        For Each p As sPoint3D In aSquare : aCircle.Add(p.Unit().Times(Diameter / 2)) : Next
        Loft(r, aCircle, aSquare, m_MaxMeshSizeAve, Thickness)
        Return r
    End Function

End Class

''' <summary>
''' A circular plate with a circular hole: an annulus loft between the two circles.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("3c403790-a918-4e42-9aba-0c124caa6cbc")> _
Public Class cPlateCircleHoleCircle
    Inherits cTemplateComponent

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cPlateCircleHoleCircle)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    ''' <summary>Copies the dimensions from another cPlateCircleHoleCircle; from anything else it takes the defaults and its default Name.</summary>
    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        m_Category = eComponentCategories.PlatesCircular
        Dim Temp As cPlateCircleHoleCircle = TryCast(inValue, cPlateCircleHoleCircle)
        If (Temp Is Nothing = False) Then
            Diameter = Temp.Diameter : Thickness = Temp.Thickness : HoleDiameter = Temp.HoleDiameter
        Else
            Name = eComponentPlatesCircular.PlateCircleHoleCircle.ToString
            Diameter = 36 : Thickness = 0.5 : HoleDiameter = 12
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cPlateCircleHoleCircle(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Diameter"), cDescriptionAttribute("Outer diameter of the plate")>
    Public Property Diameter As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Shell thickness of the plate")>
    Public Property Thickness As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Hole Diameter"), cDescriptionAttribute("Diameter of the centred hole")>
    Public Property HoleDiameter As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        m_EndPlanes.Clear()
        Dim r As New cGMEntities
        Loft(r, CircleRing(New sPoint3D, ZDir, Diameter, m_NumMeshRadial), CircleRing(New sPoint3D, ZDir, HoleDiameter, m_NumMeshRadial), m_MaxMeshSizeAve, Thickness)
        Return r
    End Function

End Class

''' <summary>
''' A circular plate with a rectangular hole: a loft from the hole, sampled at the circle's angles, to the circle.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("574f3f4b-7bed-4166-9991-cd1e655ec5f4")> _
Public Class cPlateCircleHoleRectangle
    Inherits cTemplateComponent

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cPlateCircleHoleRectangle)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    ''' <summary>Copies the dimensions from another cPlateCircleHoleRectangle; from anything else it takes the defaults and its default Name.</summary>
    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        m_Category = eComponentCategories.PlatesCircular
        Dim Temp As cPlateCircleHoleRectangle = TryCast(inValue, cPlateCircleHoleRectangle)
        If (Temp Is Nothing = False) Then
            Diameter = Temp.Diameter : Thickness = Temp.Thickness : HoleWidth = Temp.HoleWidth : HoleLength = Temp.HoleLength
        Else
            Name = eComponentPlatesCircular.PlateCircleHoleRectangle.ToString
            Diameter = 36 : Thickness = 0.5 : HoleWidth = 12 : HoleLength = 8
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cPlateCircleHoleRectangle(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Diameter"), cDescriptionAttribute("Outer diameter of the plate")>
    Public Property Diameter As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Shell thickness of the plate")>
    Public Property Thickness As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Hole Width"), cDescriptionAttribute("Hole size along X")>
    Public Property HoleWidth As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Hole Length"), cDescriptionAttribute("Hole size along Y")>
    Public Property HoleLength As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        m_EndPlanes.Clear()
        Dim r As New cGMEntities
        Dim aCircle As List(Of sPoint3D) = CircleRing(New sPoint3D, ZDir, Diameter, m_NumMeshRadial)
        Loft(r, aCircle, RectangleAt(aCircle, HoleWidth, HoleLength), m_MaxMeshSizeAve, Thickness)
        Return r
    End Function

End Class
