Imports ZENLELIX.ZENLELIXCommon
Imports ZENLELIX.NAUtil.Common
Imports ZENLELIX.NAUtil.Gr3D

' Pipe and tube components. Each builds its mesh in local coordinates from a ring at the origin
' normal to +X (mComponentMesh) and puts an end plane at both open ends.

''' <summary>
''' A straight pipe from the origin along +X.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("d2ea39ff-455b-45bf-9e57-fd0957d270b5")> _
Public Class cPipeStraight
    Inherits cTemplateComponent

    ''' <summary>
    ''' Delegates to New(True), so a component made with no arguments always has Initialize run on
    ''' it.
    ''' </summary>
    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        ' The base is built with False; Initialize is called here only when DoInitialize is True.
        ' New(False) therefore returns an instance on which this class has run neither Initialize
        ' nor InitializeMeFrom, and filling it is left to the caller.
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    ''' <summary>
    ''' Skips Initialize and hands the source straight to InitializeMeFrom, so the dimensions come
    ''' from value rather than from the defaults. Clone depends on this constructor.
    ''' </summary>
    Public Sub New(ByVal value As cPipeStraight)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    ''' <summary>
    ''' The base copy runs first, then the category is set, then the dimensions are either copied or
    ''' defaulted. When inValue is Nothing or any type other than cPipeStraight, TryCast gives
    ''' Nothing and the Else branch runs. A component of another type that also has a Diameter
    ''' therefore contributes no dimensions here.
    ''' </summary>
    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        m_Category = eComponentCategories.Pipes
        Dim Temp As cPipeStraight = TryCast(inValue, cPipeStraight)
        If (Temp Is Nothing = False) Then
            Diameter = Temp.Diameter : Thickness = Temp.Thickness : Length = Temp.Length
        Else
            ' Defaults: a pipe of diameter 12 and wall 0.5, 60 long. Name is written only on this
            ' branch, so on the copy branch Name stays as it was after MyBase.InitializeMeFrom.
            Name = eComponentPipes.PipeStraight.ToString : Diameter = 12 : Thickness = 0.5 : Length = 60
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        ' Goes through the copy constructor, so the clone is a new cPipeStraight carrying this
        ' one's dimensions, not a shared reference.
        Return New cPipeStraight(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Diameter"), cDescriptionAttribute("Outside diameter of the pipe.")> _
    Public Property Diameter As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Wall thickness.")> _
    Public Property Thickness As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Length"), cDescriptionAttribute("Length along +X.")> _
    Public Property Length As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        Dim aMesh As New cGMEntities
        ' The start ring has m_NumMeshRadial points around the origin, in the plane normal to
        ' XDir. It is both the first end ring and the ring the sweep starts from.
        Dim r0 As List(Of sPoint3D) = CircleRing(New sPoint3D, XDir, Diameter, m_NumMeshRadial)
        ' r0 is the first end ring and the ring SweepStraight returns is the second. With the
        ' defaults the two end centres sit at x = 0 and x = 60.
        SetEndPlanes(m_EndPlanes, r0, SweepStraight(aMesh, r0, XDir, Length, m_MeshSizeLong, Thickness))
        Return aMesh
    End Function

End Class

''' <summary>
''' A pipe bent on an arc in the XY plane: it starts at the origin heading +X and turns toward +Y.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("d56ebeba-09ee-4297-bfc8-21ef5f5cdf5a")> _
Public Class cPipeBentArc
    Inherits cTemplateComponent

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cPipeBentArc)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        m_Category = eComponentCategories.Pipes
        Dim Temp As cPipeBentArc = TryCast(inValue, cPipeBentArc)
        If (Temp Is Nothing = False) Then
            Diameter = Temp.Diameter : Thickness = Temp.Thickness : BendRadius = Temp.BendRadius : BendAngle = Temp.BendAngle
        Else
            ' Defaults: diameter 12, wall 0.5, bend radius 36 and a quarter turn of 90 degrees.
            Name = eComponentPipes.PipeBentArc.ToString : Diameter = 12 : Thickness = 0.5 : BendRadius = 36 : BendAngle = 90
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cPipeBentArc(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Diameter"), cDescriptionAttribute("Outside diameter of the pipe.")> _
    Public Property Diameter As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Wall thickness.")> _
    Public Property Thickness As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Bend Radius"), cDescriptionAttribute("Radius of the bend, measured to the pipe axis.")> _
    Public Property BendRadius As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Bend Angle"), cDescriptionAttribute("Angle the bend turns through, in degrees, toward +Y.")> _
    Public Property BendAngle As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        Dim aMesh As New cGMEntities
        Dim r0 As List(Of sPoint3D) = CircleRing(New sPoint3D, XDir, Diameter, m_NumMeshRadial)
        ' The arc centre YDir.Times(BendRadius) is (0, BendRadius, 0): one radius from the start
        ' ring's centre, on the +Y side, which is why the pipe turns toward +Y. Because the centre
        ' is derived from BendRadius, it and the radius argument always agree. With the defaults,
        ' the centre is (0,36,0) and after 90 degrees the free end is centred at (36,36,0),
        ' heading +Y.
        SetEndPlanes(m_EndPlanes, r0, SweepArc(aMesh, r0, YDir.Times(BendRadius), BendAngle, BendRadius, m_MeshSizeLong, Thickness))
        Return aMesh
    End Function

End Class

''' <summary>
''' A U-bend: a leg along +X, a 180 degree arc toward +Y and a leg back along -X.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("8eeaca68-dd1f-45a6-bfc5-3ec6be83cd8a")> _
Public Class cPipeSingleUBend
    Inherits cTemplateComponent

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cPipeSingleUBend)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        m_Category = eComponentCategories.Pipes
        Dim Temp As cPipeSingleUBend = TryCast(inValue, cPipeSingleUBend)
        If (Temp Is Nothing = False) Then
            Diameter = Temp.Diameter : Thickness = Temp.Thickness : BendRadius = Temp.BendRadius : LegLength = Temp.LegLength
        Else
            ' Defaults: diameter 12, wall 0.5, bend radius 24 and legs of 36.
            Name = eComponentPipes.PipeSingleUBend.ToString : Diameter = 12 : Thickness = 0.5 : BendRadius = 24 : LegLength = 36
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cPipeSingleUBend(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Diameter"), cDescriptionAttribute("Outside diameter of the pipe.")> _
    Public Property Diameter As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Wall thickness.")> _
    Public Property Thickness As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Bend Radius"), cDescriptionAttribute("Radius of the bend, measured to the pipe axis.")> _
    Public Property BendRadius As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Leg Length"), cDescriptionAttribute("Length of each straight leg.")> _
    Public Property LegLength As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        Dim aMesh As New cGMEntities
        Dim r0 As List(Of sPoint3D) = CircleRing(New sPoint3D, XDir, Diameter, m_NumMeshRadial)
        ' r1 is the ring at x = LegLength. The arc and the return leg each start from the ring the
        ' step before returned, so the three segments are chained on shared rings and must be
        ' built in this order.
        Dim r1 As List(Of sPoint3D) = SweepStraight(aMesh, r0, XDir, LegLength, m_MeshSizeLong, Thickness)
        ' The centre (LegLength, BendRadius, 0) lies one radius on the +Y side of r1's centre.
        ' Turning 180 degrees about it brings the ring to (LegLength, 2·BendRadius, 0), heading
        ' -X.
        Dim r2 As List(Of sPoint3D) = SweepArc(aMesh, r1, New sPoint3D(LegLength, BendRadius, 0), 180, BendRadius, m_MeshSizeLong, Thickness)
        ' The return leg runs LegLength along -X. With the defaults the free ends are centred at
        ' (0,0,0) and (0,48,0): parallel legs, 2·BendRadius apart, both ending at x = 0.
        SetEndPlanes(m_EndPlanes, r0, SweepStraight(aMesh, r2, XDir.Times(-1), LegLength, m_MeshSizeLong, Thickness))
        Return aMesh
    End Function

End Class

''' <summary>
''' An S-bend: leg 1 along +X, an arc of +BendAngle, an arc of -BendAngle and leg 2 along +X.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("8973563e-b7d2-4b6a-b062-1fd9dbf5c6e9")> _
Public Class cPipeUnequalSBend
    Inherits cTemplateComponent

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cPipeUnequalSBend)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        m_Category = eComponentCategories.Pipes
        Dim Temp As cPipeUnequalSBend = TryCast(inValue, cPipeUnequalSBend)
        If (Temp Is Nothing = False) Then
            Diameter = Temp.Diameter : Thickness = Temp.Thickness : BendRadius = Temp.BendRadius : BendAngle = Temp.BendAngle : Leg1Length = Temp.Leg1Length : Leg2Length = Temp.Leg2Length
        Else
            ' Defaults: diameter 12, wall 0.5, bend radius 24, bend angle 45, leg 1 of 24 and leg
            ' 2 of 48.
            Name = eComponentPipes.PipeUnequalSBend.ToString : Diameter = 12 : Thickness = 0.5 : BendRadius = 24 : BendAngle = 45 : Leg1Length = 24 : Leg2Length = 48
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cPipeUnequalSBend(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Diameter"), cDescriptionAttribute("Outside diameter of the pipe.")> _
    Public Property Diameter As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Wall thickness.")> _
    Public Property Thickness As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Bend Radius"), cDescriptionAttribute("Radius of the bend, measured to the pipe axis.")> _
    Public Property BendRadius As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Bend Angle"), cDescriptionAttribute("Angle the bend turns through, in degrees, toward +Y.")> _
    Public Property BendAngle As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Leg 1 Length"), cDescriptionAttribute("Length of the first leg, along +X.")> _
    Public Property Leg1Length As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Leg 2 Length"), cDescriptionAttribute("Length of the second leg.")> _
    Public Property Leg2Length As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        Dim aMesh As New cGMEntities
        Dim r0 As List(Of sPoint3D) = CircleRing(New sPoint3D, XDir, Diameter, m_NumMeshRadial)
        ' c1 lies one radius on the +Y side of the end of leg 1, as in the U-bend, so the first
        ' arc turns toward +Y.
        Dim c1 As New sPoint3D(Leg1Length, BendRadius, 0)
        ' The second arc turns back about a centre on the other side, 2 radii from the first.
        Dim c2 As sPoint3D = c1.Plus(YDir.Times(-2 * BendRadius).Rotated(eAxisDirections.Zaxis, BendAngle))
        ' Worked with the defaults: c1 = (24,24,0) and c2 = c1 + 48·(sin45, -cos45, 0) ≈ (57.94,
        ' -9.94, 0). The ring after arc 1 lies midway between them, at about (40.97, 7.03, 0). Arc
        ' 2 ends at c2 + (0,24,0) ≈ (57.94, 14.06, 0). Leg 2 then reaches x ≈ 105.94, and the
        ' total sideways offset is 2·BendRadius·(1 − cos BendAngle) ≈ 14.06.
        Dim r1 As List(Of sPoint3D) = SweepStraight(aMesh, r0, XDir, Leg1Length, m_MeshSizeLong, Thickness)
        Dim r2 As List(Of sPoint3D) = SweepArc(aMesh, r1, c1, BendAngle, BendRadius, m_MeshSizeLong, Thickness)
        ' The negative angle undoes the first turn, so r3 faces +X again and leg 2 can be swept
        ' along XDir. Leg 2 is parallel to leg 1 but shifted in Y.
        Dim r3 As List(Of sPoint3D) = SweepArc(aMesh, r2, c2, -BendAngle, BendRadius, m_MeshSizeLong, Thickness)
        ' As in the other bends, r0 and the ring after leg 2 are the two open ends. Intermediate
        ' rings r1 to r3 are joints only and get no end plane.
        SetEndPlanes(m_EndPlanes, r0, SweepStraight(aMesh, r3, XDir, Leg2Length, m_MeshSizeLong, Thickness))
        Return aMesh
    End Function

End Class

''' <summary>
''' Two straight pipe legs meeting at a mitre; leg 2 is turned by BendAngle toward +Y.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("4ecae1f7-ed2b-45ec-addc-e1992e89af1c")> _
Public Class cPipeBentSharply
    Inherits cTemplateComponent

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cPipeBentSharply)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        m_Category = eComponentCategories.Pipes
        Dim Temp As cPipeBentSharply = TryCast(inValue, cPipeBentSharply)
        If (Temp Is Nothing = False) Then
            Diameter = Temp.Diameter : Thickness = Temp.Thickness : Leg1Length = Temp.Leg1Length : Leg2Length = Temp.Leg2Length : BendAngle = Temp.BendAngle
        Else
            ' Defaults: diameter 12, wall 0.5, two legs of 36 and a 90 degree turn.
            Name = eComponentPipes.PipeBentSharply.ToString : Diameter = 12 : Thickness = 0.5 : Leg1Length = 36 : Leg2Length = 36 : BendAngle = 90
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cPipeBentSharply(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Diameter"), cDescriptionAttribute("Outside diameter of the pipe.")> _
    Public Property Diameter As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Wall thickness.")> _
    Public Property Thickness As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Leg 1 Length"), cDescriptionAttribute("Length of the first leg, along +X.")> _
    Public Property Leg1Length As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Leg 2 Length"), cDescriptionAttribute("Length of the second leg.")> _
    Public Property Leg2Length As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Bend Angle"), cDescriptionAttribute("Angle the bend turns through, in degrees, toward +Y.")> _
    Public Property BendAngle As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        Dim aMesh As New cGMEntities
        Dim r0 As List(Of sPoint3D) = CircleRing(New sPoint3D, XDir, Diameter, m_NumMeshRadial)
        ' SweepMitred builds leg 1, the mitre and leg 2 from r0 in one call and returns only the
        ' free end ring. No bend centre or radius is involved, so the turn has no arc. With the
        ' defaults, leg 1 ends at x = 36 and leg 2 runs 36 toward +Y from there.
        SetEndPlanes(m_EndPlanes, r0, SweepMitred(aMesh, r0, Leg1Length, BendAngle, Leg2Length, m_MeshSizeLong, Thickness))
        Return aMesh
    End Function

End Class

''' <summary>
''' A straight rectangular tube from the origin along +X.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("fb41180b-e3ef-46ab-b11c-434b0d5c8610")> _
Public Class cTubeStraight
    Inherits cTemplateComponent

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cTubeStraight)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        ' Tubes, unlike the circular pipe classes above, which all use the Pipes category.
        m_Category = eComponentCategories.Tubes
        Dim Temp As cTubeStraight = TryCast(inValue, cTubeStraight)
        If (Temp Is Nothing = False) Then
            Width = Temp.Width : Height = Temp.Height : Thickness = Temp.Thickness : Length = Temp.Length
        Else
            ' Defaults: a tube 8 wide, 6 high, with a 0.375 wall and 60 long.
            Name = eComponentTubes.TubeStraight.ToString : Width = 8 : Height = 6 : Thickness = 0.375 : Length = 60
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cTubeStraight(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Width"), cDescriptionAttribute("Outside width of the tube (along Y at the start).")> _
    Public Property Width As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Height"), cDescriptionAttribute("Outside height of the tube (along Z at the start).")> _
    Public Property Height As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Wall thickness.")> _
    Public Property Thickness As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Length"), cDescriptionAttribute("Length along +X.")> _
    Public Property Length As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        Dim aMesh As New cGMEntities
        ' Width lies along Y and Height along Z at the start. Unlike CircleRing, RectangleRing is
        ' given the mesh size m_MaxMeshSizeAve rather than the radial point count m_NumMeshRadial.
        Dim r0 As List(Of sPoint3D) = RectangleRing(New sPoint3D, XDir, Width, Height, m_MaxMeshSizeAve)
        ' Same two end rings as the straight pipe: r0 at the origin and the ring returned after
        ' Length along +X.
        SetEndPlanes(m_EndPlanes, r0, SweepStraight(aMesh, r0, XDir, Length, m_MeshSizeLong, Thickness))
        Return aMesh
    End Function

End Class

''' <summary>
''' Two straight rectangular tube legs meeting at a mitre; leg 2 is turned by BendAngle toward +Y.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("fa6ac1da-6740-4279-9826-2ca6e47d560e")> _
Public Class cTubeBentSharply
    Inherits cTemplateComponent

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cTubeBentSharply)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        ' Also a Tubes component; otherwise the copy and default logic matches cPipeBentSharply,
        ' with Width and Height in place of Diameter.
        m_Category = eComponentCategories.Tubes
        Dim Temp As cTubeBentSharply = TryCast(inValue, cTubeBentSharply)
        If (Temp Is Nothing = False) Then
            Width = Temp.Width : Height = Temp.Height : Thickness = Temp.Thickness : Leg1Length = Temp.Leg1Length : Leg2Length = Temp.Leg2Length : BendAngle = Temp.BendAngle
        Else
            ' Defaults: 8 by 6 section, 0.375 wall, two legs of 36 and a 90 degree turn.
            Name = eComponentTubes.TubeBentSharply.ToString : Width = 8 : Height = 6 : Thickness = 0.375 : Leg1Length = 36 : Leg2Length = 36 : BendAngle = 90
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cTubeBentSharply(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Width"), cDescriptionAttribute("Outside width of the tube (along Y at the start).")> _
    Public Property Width As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Height"), cDescriptionAttribute("Outside height of the tube (along Z at the start).")> _
    Public Property Height As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Wall thickness.")> _
    Public Property Thickness As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Leg 1 Length"), cDescriptionAttribute("Length of the first leg, along +X.")> _
    Public Property Leg1Length As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Leg 2 Length"), cDescriptionAttribute("Length of the second leg.")> _
    Public Property Leg2Length As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Bend Angle"), cDescriptionAttribute("Angle the bend turns through, in degrees, toward +Y.")> _
    Public Property BendAngle As Double

    Protected Overrides Function GetLocalMesh() As cGMEntities
        Dim aMesh As New cGMEntities
        Dim r0 As List(Of sPoint3D) = RectangleRing(New sPoint3D, XDir, Width, Height, m_MaxMeshSizeAve)
        ' Only the starting ring differs from cPipeBentSharply. The same SweepMitred call and the
        ' same pair of end rings follow: r0 at the origin and the free end after leg 2.
        SetEndPlanes(m_EndPlanes, r0, SweepMitred(aMesh, r0, Leg1Length, BendAngle, Leg2Length, m_MeshSizeLong, Thickness))
        Return aMesh
    End Function

End Class
