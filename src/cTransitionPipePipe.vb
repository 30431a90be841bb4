Imports ZENLELIX.ZENLELIXCommon
Imports ZENLELIX.NAUtil.Common
Imports ZENLELIX.NAUtil.Gr3D

''' <summary>
''' A cone frustum along +X from Diameter1 at the origin to Diameter2 at x = Length.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("c1c527a6-b072-47dc-97b3-6a1f473ebc35")> _
Public Class cTransitionPipePipe
    Inherits cTemplateComponent

    Public Sub New()
        Me.New(True)
    End Sub

    ''' <summary>
    ''' With DoInitialize False no defaults are set, so the caller must fill the dimensions. The
    ''' copy constructor instead passes False to the base and then copies from its argument.
    ''' </summary>
    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cTransitionPipePipe)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

    ''' <summary>
    ''' Copies the four dimensions from another cTransitionPipePipe. Given any other model, it takes
    ''' the defaults and the Name from eComponentTransitions.
    ''' </summary>
    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)
        m_Category = eComponentCategories.Transitions
        Dim Temp As cTransitionPipePipe = TryCast(inValue, cTransitionPipePipe)
        If (Temp Is Nothing = False) Then
            Diameter1 = Temp.Diameter1 : Diameter2 = Temp.Diameter2 : Thickness = Temp.Thickness : Length = Temp.Length
        Else
            Name = eComponentTransitions.TransitionPipePipe.ToString : Diameter1 = 12 : Diameter2 = 8 : Thickness = 0.5 : Length = 24
        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        Return New cTransitionPipePipe(Me)
    End Function

    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Start Diameter"), cDescriptionAttribute("Outside diameter at the start (x = 0).")> _
    Public Property Diameter1 As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("End Diameter"), cDescriptionAttribute("Outside diameter at the end (x = Length).")> _
    Public Property Diameter2 As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Thickness"), cDescriptionAttribute("Wall thickness.")> _
    Public Property Thickness As Double
    <cCategoryAttribute("Geometry"), cDisplayNameAttribute("Length"), cDescriptionAttribute("Length along +X.")> _
    Public Property Length As Double

    ''' <summary>
    ''' Builds two rings with the same count and start angle, one at x = 0 and one at x = Length.
    ''' For a normal along +X the rings start on +Y, so AddRows pairs matching points along straight
    ''' generators of the cone.
    ''' </summary>
    Protected Overrides Function GetLocalMesh() As cGMEntities
        Dim aMesh As New cGMEntities
        Dim r0 As List(Of sPoint3D) = CircleRing(New sPoint3D, XDir, Diameter1, m_NumMeshRadial)
        Dim r1 As List(Of sPoint3D) = CircleRing(XDir.Times(Length), XDir, Diameter2, m_NumMeshRadial)
        ' For example, Length 24 with m_MeshSizeLong 5 gives ceil(4.8) = 5 rows. Each ring runs
        ' counter-clockwise about +X and is swept along +X, so the quads face outward.
        AddRows(aMesh, r0, r1, Parts(Length, m_MeshSizeLong), Thickness)
        ' The start ring goes first, then the end ring, so end plane 0 is at x = 0 and end plane 1
        ' is at x = Length.
        SetEndPlanes(m_EndPlanes, r0, r1)
        Return aMesh
    End Function

End Class
