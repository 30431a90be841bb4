Imports ZENLELIX.ZENLELIXCommon
Imports ZENLELIX.NAUtil.Gr3D

' Connections: the plate and the pipes share the nodes of the ring where they meet.

''' <summary>
''' A pipe standing on a rectangular plate: the plate in the XY plane, centred on the origin, is a loft
''' from the pipe's bottom ring to its outline; the pipe runs along +Z. End plane at the free pipe end.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("52c4ac22-c503-4548-a38c-7ed617609d59")> _
Public Class cConnectionPipeRectPlate
    Inherits cPipingConnection

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cConnectionPipeRectPlate)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    ''' <summary>Copies the dimensions from another cConnectionPipeRectPlate; from anything else it takes the defaults and its default Name.</summary>
    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        m_Category = eComponentCategories.Connections
        Dim Temp As cConnectionPipeRectPlate = TryCast(inValue, cConnectionPipeRectPlate)
        If (Temp Is Nothing = False) Then
            Diameter = Temp.Diameter : Thickness = Temp.Thickness : PipeLength = Temp.PipeLength : PlateWidth = Temp.PlateWidth : PlateLength = Temp.PlateLength : PlateThickness = Temp.PlateThickness
        Else
            Name = eComponentConnections.ConnectionPipeRectPlate.ToString
            Diameter = 12 : Thickness = 0.5 : PipeLength = 36 : PlateWidth = 36 : PlateLength = 36 : PlateThickness = 1
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cConnectionPipeRectPlate(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Diameter"), cDescriptionAttribute("Outer diameter of the pipe")>
    Public Property Diameter As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Shell thickness of the pipe")>
    Public Property Thickness As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Pipe Length"), cDescriptionAttribute("Length of the pipe above the plate, along Z")>
    Public Property PipeLength As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Plate Width"), cDescriptionAttribute("Plate size along X")>
    Public Property PlateWidth As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Plate Length"), cDescriptionAttribute("Plate size along Y")>
    Public Property PlateLength As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Plate Thickness"), cDescriptionAttribute("Shell thickness of the plate")>
    Public Property PlateThickness As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        Dim r As New cGMEntities
        Dim aRing As List(Of sPoint3D) = CircleRing(New sPoint3D, ZDir, Diameter, m_NumMeshRadial)
        Loft(r, RectangleAt(aRing, PlateWidth, PlateLength), aRing, m_MaxMeshSizeAve, PlateThickness)
        SetEndPlanes(m_EndPlanes, SweepStraight(r, aRing, ZDir, PipeLength, m_MeshSizeLong, Thickness))
        Return r
    End Function

End Class

''' <summary>
''' A pipe standing on a circular plate: as cConnectionPipeRectPlate with an annular plate.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("2956adfe-7d6a-4aca-bd85-985a9e4373d8")> _
Public Class cConnectionPipeCirclePlate
    Inherits cPipingConnection

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cConnectionPipeCirclePlate)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    ''' <summary>Copies the dimensions from another cConnectionPipeCirclePlate; from anything else it takes the defaults and its default Name.</summary>
    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        m_Category = eComponentCategories.Connections
        Dim Temp As cConnectionPipeCirclePlate = TryCast(inValue, cConnectionPipeCirclePlate)
        If (Temp Is Nothing = False) Then
            Diameter = Temp.Diameter : Thickness = Temp.Thickness : PipeLength = Temp.PipeLength : PlateDiameter = Temp.PlateDiameter : PlateThickness = Temp.PlateThickness
        Else
            Name = eComponentConnections.ConnectionPipeCirclePlate.ToString
            Diameter = 12 : Thickness = 0.5 : PipeLength = 36 : PlateDiameter = 36 : PlateThickness = 1
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cConnectionPipeCirclePlate(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Diameter"), cDescriptionAttribute("Outer diameter of the pipe")>
    Public Property Diameter As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Shell thickness of the pipe")>
    Public Property Thickness As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Pipe Length"), cDescriptionAttribute("Length of the pipe above the plate, along Z")>
    Public Property PipeLength As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Plate Diameter"), cDescriptionAttribute("Outer diameter of the plate")>
    Public Property PlateDiameter As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Plate Thickness"), cDescriptionAttribute("Shell thickness of the plate")>
    Public Property PlateThickness As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        Dim r As New cGMEntities
        Dim aRing As List(Of sPoint3D) = CircleRing(New sPoint3D, ZDir, Diameter, m_NumMeshRadial)
        Loft(r, CircleRing(New sPoint3D, ZDir, PlateDiameter, m_NumMeshRadial), aRing, m_MaxMeshSizeAve, PlateThickness)
        SetEndPlanes(m_EndPlanes, SweepStraight(r, aRing, ZDir, PipeLength, m_MeshSizeLong, Thickness))
        Return r
    End Function

End Class

''' <summary>
''' Two coaxial pipes along +X, the first from the origin, joined at x = Length1 by a flat annular
''' plate between their rings. Each pipe is swept from the joint outward; end planes at both free ends.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("7a92c0cf-62ce-413d-a661-be93568b00bc")> _
Public Class cConnectionPipePipe2
    Inherits cPipingConnection

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cConnectionPipePipe2)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    ''' <summary>Copies the dimensions from another cConnectionPipePipe2; from anything else it takes the defaults and its default Name.</summary>
    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        m_Category = eComponentCategories.Connections
        Dim Temp As cConnectionPipePipe2 = TryCast(inValue, cConnectionPipePipe2)
        If (Temp Is Nothing = False) Then
            Diameter1 = Temp.Diameter1 : Diameter2 = Temp.Diameter2 : Thickness = Temp.Thickness : Length1 = Temp.Length1 : Length2 = Temp.Length2
        Else
            Name = eComponentConnections.ConnectionPipePipe2.ToString
            Diameter1 = 12 : Diameter2 = 8 : Thickness = 0.5 : Length1 = 36 : Length2 = 36
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cConnectionPipePipe2(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Diameter 1"), cDescriptionAttribute("Outer diameter of the first pipe")>
    Public Property Diameter1 As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Diameter 2"), cDescriptionAttribute("Outer diameter of the second pipe")>
    Public Property Diameter2 As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Shell thickness of the pipes and the joining plate")>
    Public Property Thickness As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Length 1"), cDescriptionAttribute("Length of the first pipe")>
    Public Property Length1 As Double

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Length 2"), cDescriptionAttribute("Length of the second pipe")>
    Public Property Length2 As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        Dim r As New cGMEntities
        Dim aJoint As New sPoint3D(Length1, 0, 0)
        ' Both pipes are swept along +X, from the origin to the joint and on, so both walls face outward.
        Dim aStart As List(Of sPoint3D) = CircleRing(New sPoint3D, XDir, Diameter1, m_NumMeshRadial)
        Dim aRing1 As List(Of sPoint3D) = SweepStraight(r, aStart, XDir, Length1, m_MeshSizeLong, Thickness), aRing2 As List(Of sPoint3D) = CircleRing(aJoint, XDir, Diameter2, m_NumMeshRadial)
        Loft(r, aRing2, aRing1, m_MaxMeshSizeAve, Thickness)
        SetEndPlanes(m_EndPlanes, aStart, SweepStraight(r, aRing2, XDir, Length2, m_MeshSizeLong, Thickness))
        Return r
    End Function

End Class
