' Defines a base piping template component that holds mesh settings, end-thickening values, an
' object transformation and a list of end planes, and turns a locally built mesh into transformed
' geometry for display. Derived classes supply geometry by overriding GetLocalMesh.
' UpdateGeometricMesh must run first, because it stores the transformed mesh that
' GetGeometricMesh, UpdateDisplay, GetModelTriangles, GetModelLines and UpdateBounds all read.
' Those readers split the mesh by entity type and triangulate its polygons, then either push the
' result into a DirectX graphics model or return recoloured triangle and line collections. Copying
' runs through InitializeMeFrom from the copy constructors and Clone, and streaming writes one
' versioned block per class that ReadSelf reads back in the same order.
Imports System.ComponentModel
Imports ZENLELIX.ZENLELIXCommon
Imports ZENLELIX.NAUtil.Common
Imports ZENLELIX.NAUtil.Gr3D
Imports ZENLELIX.ExtendedTemplates.DX
Imports SharpDX

''' <summary>
''' The type converter routes property ordering through the nested PropertyNameSorter, whose sort
''' list is empty here.
''' </summary>
<TypeConverter(GetType(cTemplateComponent.PropertyNameSorter))> _
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("e24bf957-8438-4351-92ad-e9b7555885e2")> _
Public Class cTemplateComponent
    Inherits cBaseObject
#Region "Base Component Properties"
#Region "Initialization"

#Region "Class Version Control"
    ''' <summary>
    ''' Version number written to and checked against the stream; ReadSelf rejects any stored
    ''' version below 1 or above this value, so raising it needs a matching branch in ReadSelf.
    ''' </summary>
    Private Const s_ClassVersion As Integer = 1
#End Region ' Class Version Control

#Region "Construction / Destruction"

    ''' <summary>
    ''' Default construction runs full initialization by delegating to the Boolean constructor with
    ''' True.
    ''' </summary>
    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        ' Passes False to the base, following the same Boolean pattern as this constructor, so
        ' that only DoInitialize here decides whether Initialize runs.
        MyBase.New(False)
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cTemplateComponent)
        MyBase.New(False)
        ' InitializeMeFrom is overridable, so for a derived instance this call reaches the
        ' most-derived override, which chains down through MyBase to copy each level.
        Me.InitializeMeFrom(value)
    End Sub

#End Region ' Construction / Destruction

#Region "Initialize From another instance"

    ''' <summary>
    ''' Copies this class's fields when inValue is a cTemplateComponent. In every other case,
    ''' including Nothing or another cModelBase type, it falls back to the defaults below; the base
    ''' part is always handled first by MyBase.
    ''' </summary>
    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)

        Dim bDoDefaults As Boolean = True
        If (inValue Is Nothing = False) Then

            Dim Temp As cTemplateComponent = TryCast(inValue, cTemplateComponent)
            If (Temp Is Nothing = False) Then
                bDoDefaults = False

                ' Copy here - ONLY base class data members
                m_Image = Temp.m_Image
                m_CloseEnds = Temp.m_CloseEnds
                m_CloseHole = Temp.m_CloseHole
                ' The transformation is cloned rather than shared, so moving or rotating the copy
                ' leaves the source untouched; the image string is simply assigned.
                m_Transformation = Temp.m_Transformation.Clone
                m_MaxMeshSizeAve = Temp.m_MaxMeshSizeAve
                m_NumMeshRadial = Temp.m_NumMeshRadial
                m_MeshSizeLong = Temp.m_MeshSizeLong

                m_HaveEndThickining = Temp.m_HaveEndThickining
                m_EndThickness = Temp.m_EndThickness
                m_ThickenedLength = Temp.m_ThickenedLength

                ' A copy starts with an empty end-plane list instead of the source's planes, and
                ' m_Mesh is not copied, so the copy has no geometry until UpdateGeometricMesh runs
                ' on it.
                m_EndPlanes = New List(Of cComponentEndPlane)
            End If
        End If

        ' Defaults apply to a fresh object and to copies from a non-matching type: 24 radial
        ' divisions, 10 for both mesh sizes, thickening off, and thickness and thickened length of
        ' 2.
        If (bDoDefaults = True) Then
            m_Image = "No_Image_Available"
            m_CloseEnds = False
            m_CloseHole = False
            m_Transformation = New cObjectTransformation
            m_MaxMeshSizeAve = 10
            m_NumMeshRadial = 24
            m_MeshSizeLong = 10


            m_HaveEndThickining = False
            m_EndThickness = 2
            m_ThickenedLength = 2

            m_EndPlanes = New List(Of cComponentEndPlane)
        End If
    End Sub

    ''' <summary>
    ''' Clone goes through the copy constructor, so it yields a cTemplateComponent filled by
    ''' InitializeMeFrom; a derived class overrides it to keep its own type.
    ''' </summary>
    Public Overrides Function Clone() As cModelBase
        Return New cTemplateComponent(Me)
    End Function

#End Region ' Initialize From another instance

#End Region ' Initialization

#Region "Overrides"

#End Region ' Overrides

#End Region 'Base Component Properties

#Region "General Parameters"

    ''' <summary>
    ''' This class never assigns the category; ComponentCategory returns whatever a derived class
    ''' stores, or else the enum's default value.
    ''' </summary>
    Protected m_Category As eComponentCategories
    Protected m_Image As String
    Protected m_CloseEnds As Boolean
    Protected m_CloseHole As Boolean

    ''' <summary>
    ''' UpdateGeometricMesh reads the mirror, scale, rotation and offset values from this object.
    ''' The Transformation property hands out this same object, so edits through it take effect on
    ''' the next mesh update.
    ''' </summary>
    Protected m_Transformation As cObjectTransformation

    ' Mesh
    Protected m_Mesh As cGMEntities 'Final mesh will be created here
    ''' <summary>
    ''' UpdateGeometricMesh transforms each plane alongside the mesh, then lets it add its points
    ''' into m_Mesh.
    ''' </summary>
    Protected m_EndPlanes As List(Of cComponentEndPlane) ' Individual 'Plates' that will be used to create the final mesh

    Protected m_MaxMeshSizeAve As Double ' (Inches)


    Protected m_NumMeshRadial As Integer
    Protected m_MeshSizeLong As Double

    Protected m_HaveEndThickining As Boolean
    Protected m_EndThickness As Double
    Protected m_ThickenedLength As Double

#Region "Properties"

    ''' <summary>
    ''' Browsable(False) keeps these properties out of the standard property grid; each is a plain
    ''' wrapper over its field and accepts any value without checks.
    ''' </summary>
    <Browsable(False)> _
    Public Property Image() As String
        Get
            Return m_Image
        End Get
        Set(ByVal value As String)
            m_Image = value
        End Set
    End Property


    <Browsable(False)> _
    Public Property Transformation() As cObjectTransformation
        Get
            Return m_Transformation
        End Get
        Set(ByVal value As cObjectTransformation)
            m_Transformation = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the live end-plane list itself; planes added through it are used by the next
    ''' UpdateGeometricMesh, which needs the list to be non-Nothing because it reads Count.
    ''' </summary>
    <Browsable(False)> _
    Public Property EndMeshes() As List(Of cComponentEndPlane)
        Get
            Return m_EndPlanes
        End Get
        Set(ByVal value As List(Of cComponentEndPlane))
            m_EndPlanes = value
        End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property ComponentCategory() As eComponentCategories
        Get
            Return m_Category
        End Get
    End Property


    ''' <summary>
    ''' Overridable, unlike the neighbouring properties, so a derived class may replace its get and
    ''' set.
    ''' </summary>
    <Browsable(False)> _
    Public Overridable Property NumMeshRadial() As Integer
        Get
            Return m_NumMeshRadial
        End Get
        Set(ByVal value As Integer)
            m_NumMeshRadial = value
        End Set
    End Property


    <Browsable(False)> _
    Public Property MeshSizeLong() As Double
        Get
            Return m_MeshSizeLong
        End Get
        Set(ByVal value As Double)
            m_MeshSizeLong = value
        End Set
    End Property

    <Browsable(False)> _
    Public Property HaveEndThickining() As Boolean
        Get
            Return m_HaveEndThickining
        End Get
        Set(ByVal value As Boolean)
            m_HaveEndThickining = value
        End Set
    End Property

    <Browsable(False)> _
    Public Property EndThickness() As Double
        Get
            Return m_EndThickness
        End Get
        Set(ByVal value As Double)
            m_EndThickness = value
        End Set
    End Property

    <Browsable(False)> _
    Public Property ThickenedLength() As Double
        Get
            Return m_ThickenedLength
        End Get
        Set(ByVal value As Double)
            m_ThickenedLength = value
        End Set
    End Property

    <Browsable(False)> _
    Public Property MaxMeshSizeAve() As Double
        Get
            Return m_MaxMeshSizeAve
        End Get
        Set(ByVal value As Double)
            m_MaxMeshSizeAve = value
        End Set
    End Property

#End Region 'Properties


#End Region 'Component Parameters

    ''' <summary>
    ''' Reads a block opened by ReadStart, checks the stored version, then lets the base read its
    ''' data, mirroring the order WriteSelf used.
    ''' </summary>
    Protected Overrides Sub ReadSelf(ByVal stream As ZENLELIXCommon.IStreamRead)
        ''////// ************* >>>>>>>>>>>>>>> BEWARE <<<<<<<<<<<<<<< ************* //////
        'This routine may need to be overridden to read in or modify your derived class's data.
        'Be sure to call MyBase.ReadSelf(stream) at the exact location your base class resides at.
        ''////// ************* >>>>>>>>>>>>>>> ------- <<<<<<<<<<<<<<< ************* //////

        If (stream Is Nothing = True) Then Throw New cException(ZENLELIXCommon.cException.eType.NullReference)

        With stream
            .ReadStart()

            Dim readVersion As Integer
            .Read("s_ClassVersion", readVersion)

            ' Only versions from 1 to s_ClassVersion pass: with s_ClassVersion 1, a stored 0 or 2
            ' throws StreamVersionNotSupported before any base data is read.
            If (readVersion <= 0 OrElse readVersion > s_ClassVersion) Then Throw New cException(cException.eType.StreamVersionNotSupported)

            ' Each supported version chooses how the rest of the block is read; version 1 holds
            ' only the base-class data.
            If (readVersion <= 1) Then
                MyBase.ReadSelf(stream)
            Else
                Throw New cException(cException.eType.StreamVersionNotSupported)
            End If

            .ReadEnd()
        End With
    End Sub

    Protected Overrides Sub WriteSelf(ByVal stream As ZENLELIXCommon.IStreamWrite)
        ''////// ************* >>>>>>>>>>>>>>> BEWARE <<<<<<<<<<<<<<< ************* //////
        'This routine may need to be overridden to output your derived class's data.
        'Be sure to call MyBase.WriteSelf(stream) at the exact location your base class resides at.
        ''////// ************* >>>>>>>>>>>>>>> ------- <<<<<<<<<<<<<<< ************* //////


        If (stream Is Nothing = True) Then Throw New cException(ZENLELIXCommon.cException.eType.NullReference)

        ' Me.GetType gives the runtime type, so when cPipingConnection.WriteSelf calls this, the
        ' inner block is tagged with the cPipingConnection name as well.
        stream.WriteStart(Me.GetType.ToString)

        stream.Write("s_ClassVersion", s_ClassVersion)

        With stream
            ' Only the version and the base-class data go between WriteStart and WriteEnd, so
            ' ReadSelf must read exactly that sequence.
            MyBase.WriteSelf(stream)

            .WriteEnd()
        End With
    End Sub

#Region "IDxDrawable Implementation"


    ''' <summary>
    ''' Builds one graphics model named after the component from the current geometric mesh and adds
    ''' it to inDx.GraphicsObjects. It returns False and adds nothing when no mesh exists, which is
    ''' the case before UpdateGeometricMesh first runs.
    ''' </summary>
    Public Overridable Function UpdateDisplay(ByVal inDx As cGraphicsDX, ByVal inDS As cDisplaySettingsPiping) As Boolean

        Dim ModelName As String = MyBase.Name
        Dim Mesh As cGMEntities = GetGeometricMesh()
        Dim Poly As cGMEntities = Nothing
        Dim Triangles As cGMEntities = Nothing
        Dim Lines As cGMEntities = Nothing
        Dim Points As cGMEntities = Nothing
        Dim Texts As cGMEntities = Nothing


        If (Mesh Is Nothing = False) Then

            Poly = Mesh.GetEntities(eGeomEntityTypes.Polygon_3D)
            Triangles = Mesh.GetEntities(eGeomEntityTypes.Triangle_3D)
            Lines = Mesh.GetEntities(eGeomEntityTypes.Line_3D)
            Points = Mesh.GetEntities(eGeomEntityTypes.Point_3D)
            Texts = Mesh.GetEntities(eGeomEntityTypes.eText)


            ' Colours are converted with ToArgb here, so opaque red becomes &HFFFF0000.
            ' GetModelTriangles and GetModelLines store OLE colours instead, where the same red is
            ' 255.
            Dim objDispOpt As cObjDisplayOpt = inDS.GetObjectDisplayProps()
            Dim usePointColor As Boolean = objDispOpt.UsePointColor
            Dim fillColor As Integer = objDispOpt.FillColor.ToArgb
            Dim lineColor As Integer = objDispOpt.LineColor.ToArgb

            usePointColor = False

            Dim resultsModel As New cGraphicsModel(ModelName, inDx.m_D3DDev)

            ' Each polygon is split into triangles. Those that pass CheckNormalValid join the
            ' collection of existing Triangle_3D entities, and the polygon's edge lines join the
            ' Line_3D collection, so both kinds are drawn through the same calls below.
            If Poly.Count > 0 Then
                For iCnt As Integer = 1 To Poly.Count

                    Dim MeshTemp As cGMPolygon = Poly(iCnt)

                    Dim TriangleP() As cGMTriangle = MeshTemp.GetTriangles(True)
                    ' Fix triangle normals to account for plate normals

                    For iCnt2 As Integer = 1 To (TriangleP.Count - 1)
                        If TriangleP(iCnt2).CheckNormalValid Then
                            Triangles.Add(TriangleP(iCnt2))
                        End If
                    Next

                    Lines.Add(MeshTemp.GetEdgeLines())
                Next
            End If


            ' Each kind is added only when present, so a mesh with no entities still yields an
            ' empty model that receives a material, is added to the scene and is reported as True.
            If (Triangles.Count > 0) Then
                xGraphicsSupport.AddTrianglesToDXModelMesh(resultsModel, Triangles, fillColor, usePointColor, True)
            End If
            If (Lines.Count > 0) Then
                xGraphicsSupport.AddLinesToDXModel(resultsModel, Lines, lineColor, usePointColor, True)
            End If
            If (Texts.Count > 0) Then
                xGraphicsSupport.AddTextsToDXModel(resultsModel, Texts)
            End If

            resultsModel.AssignMaterial(inDS)
            inDx.GraphicsObjects.Add(resultsModel)

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the mesh's Triangle_3D entities plus the valid triangles of every polygon. It
    ''' returns Nothing when there is no mesh, and also when the mesh has no polygons, even if it
    ''' holds plain triangles.
    ''' </summary>
    Public Function GetModelTriangles(ByVal inDS As cDisplaySettingsPiping) As cGMEntities
        Dim ModelName As String = MyBase.Name
        Dim Mesh As cGMEntities = GetGeometricMesh()
        Dim Poly As cGMEntities = Nothing
        Dim Triangles As cGMEntities = Nothing
        Dim Lines As cGMEntities = Nothing
        Dim Points As cGMEntities = Nothing
        Dim Texts As cGMEntities = Nothing


        If (Mesh Is Nothing = False) Then

            Poly = Mesh.GetEntities(eGeomEntityTypes.Polygon_3D)
            Triangles = Mesh.GetEntities(eGeomEntityTypes.Triangle_3D)
            Lines = Mesh.GetEntities(eGeomEntityTypes.Line_3D)
            Points = Mesh.GetEntities(eGeomEntityTypes.Point_3D)
            Texts = Mesh.GetEntities(eGeomEntityTypes.eText)


            Dim objDispOpt As cObjDisplayOpt = inDS.GetObjectDisplayProps()
            Dim usePointColor As Boolean = objDispOpt.UsePointColor
            Dim fillColor As Integer = objDispOpt.FillColor.ToArgb
            Dim lineColor As Integer = objDispOpt.LineColor.ToArgb


            If Poly.Count > 0 Then
                For iCnt As Integer = 1 To Poly.Count

                    Dim MeshTemp As cGMPolygon = Poly(iCnt)

                    Dim TempT() As cGMTriangle = MeshTemp.GetTriangles(True)

                    ' Fix triangle normals to account for plate normals

                    For iCnt2 As Integer = 1 To (TempT.Count - 1)
                        If TempT(iCnt2).CheckNormalValid Then
                            ' Stored as an OLE colour (red in the low byte), the form the
                            ' preview's ConvertIntegerToColor decodes; opaque black is 0.
                            TempT(iCnt2).Color = ColorTranslator.ToOle(objDispOpt.FillColor)
                            ' Only triangles produced from polygons are recoloured; triangles
                            ' already in the mesh keep their own colour.
                            Triangles.Add(TempT(iCnt2))
                        End If
                    Next
                Next

                Return Triangles
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the mesh's Line_3D entities together with each polygon's edge lines, or Nothing when
    ''' there is no mesh or the mesh has no polygons.
    ''' </summary>
    Public Function GetModelLines(ByVal inDS As cDisplaySettingsPiping) As cGMEntities
        Dim ModelName As String = MyBase.Name
        Dim Mesh As cGMEntities = GetGeometricMesh()
        Dim Poly As cGMEntities = Nothing
        Dim Triangles As cGMEntities = Nothing
        Dim Lines As cGMEntities = Nothing
        Dim Points As cGMEntities = Nothing
        Dim Texts As cGMEntities = Nothing


        If (Mesh Is Nothing = False) Then

            Poly = Mesh.GetEntities(eGeomEntityTypes.Polygon_3D)
            Triangles = Mesh.GetEntities(eGeomEntityTypes.Triangle_3D)
            Lines = Mesh.GetEntities(eGeomEntityTypes.Line_3D)
            Points = Mesh.GetEntities(eGeomEntityTypes.Point_3D)
            Texts = Mesh.GetEntities(eGeomEntityTypes.eText)


            Dim objDispOpt As cObjDisplayOpt = inDS.GetObjectDisplayProps()
            Dim usePointColor As Boolean = objDispOpt.UsePointColor
            Dim fillColor As Integer = objDispOpt.FillColor.ToArgb
            Dim lineColor As Integer = objDispOpt.LineColor.ToArgb


            If Poly.Count > 0 Then
                For iCnt As Integer = 1 To Poly.Count

                    Dim MeshTemp As cGMPolygon = Poly(iCnt)

                    Lines.Add(MeshTemp.GetEdgeLines())
                Next

                ' Fix line color
                For Each tLine As cGMLine In Lines.Items
                    ' Every non-null line in the collection, including lines already in the mesh,
                    ' gets the display line colour in OLE form.
                    If tLine Is Nothing = False Then
                        tLine.Color = ColorTranslator.ToOle(objDispOpt.LineColor)
                    End If
                Next

                Return Lines
            End If
        End If

        Return Nothing
    End Function

#End Region ' IDxDrawable Implementation

#Region "Geometric Mesh"
    ''' <summary>
    ''' Rebuilds m_Mesh from GetLocalMesh and applies the transformation in a fixed order: mirrors,
    ''' scale, rotations about X, Y and Z in that sequence, then the move. Rotations do not commute,
    ''' so reordering them changes the result, and a zero angle skips its rotation call.
    ''' </summary>
    Public Overridable Sub UpdateGeometricMesh()
        ' Make the mesh
        m_Mesh = GetLocalMesh()

        ' TRANSFORMATION
        ' Mirror
        If (Transformation.MirrorXY = True) Then m_Mesh.MirrorAboutAxis(eMirrorPlaneTypes.XYPlane, True)
        If (Transformation.MirrorXZ = True) Then m_Mesh.MirrorAboutAxis(eMirrorPlaneTypes.XZPlane, True)
        If (Transformation.MirrorYZ = True) Then m_Mesh.MirrorAboutAxis(eMirrorPlaneTypes.YZPlane, True)

        ' Scale
        m_Mesh.Scale(Transformation.Sx, Transformation.Sy, Transformation.Sz)

        ' Rotate
        If (Transformation.Rx <> 0) Then m_Mesh.Rotate(eAxisDirections.Xaxis, Transformation.Rx)
        If (Transformation.Ry <> 0) Then m_Mesh.Rotate(eAxisDirections.Yaxis, Transformation.Ry)
        If (Transformation.Rz <> 0) Then m_Mesh.Rotate(eAxisDirections.Zaxis, Transformation.Rz)

        ' Move
        m_Mesh.Move(Transformation.Dx, Transformation.Dy, Transformation.Dz)


        ' For each end plane, strip out the points, and then transform them and add the transformed points into the mesh.
        Dim aTol As Double = 0.1 * xApp.ApproxLFactor

        ' Get array of bases that have been created and add them to the end points of the component
        For i As Integer = 0 To (m_EndPlanes.Count - 1)

            ' TRANSFORMATION
            ' Scale
            m_EndPlanes(i).Scale(Transformation.Sx, Transformation.Sy, Transformation.Sz)

            ' Mirror
            If (Transformation.MirrorXY = True) Then m_EndPlanes(i).MirrorAboutAxis(eMirrorPlaneTypes.XYPlane, True)
            If (Transformation.MirrorXZ = True) Then m_EndPlanes(i).MirrorAboutAxis(eMirrorPlaneTypes.XZPlane, True)
            If (Transformation.MirrorYZ = True) Then m_EndPlanes(i).MirrorAboutAxis(eMirrorPlaneTypes.YZPlane, True)

            ' Rotate
            If (Transformation.Rx <> 0) Then m_EndPlanes(i).Rotate(eAxisDirections.Xaxis, Transformation.Rx)
            If (Transformation.Ry <> 0) Then m_EndPlanes(i).Rotate(eAxisDirections.Yaxis, Transformation.Ry)
            If (Transformation.Rz <> 0) Then m_EndPlanes(i).Rotate(eAxisDirections.Zaxis, Transformation.Rz)
            ' Move
            m_EndPlanes(i).Move(Transformation.Dx, Transformation.Dy, Transformation.Dz)
            ' Each plane adds its points to the already transformed m_Mesh after its own
            ' transform, so both are in the same coordinates. The tolerance aTol is 0.1 times
            ' xApp.ApproxLFactor, for example 0.2 for a factor of 2.
            m_EndPlanes(i).AddPointsAtPlane(m_Mesh, aTol)
        Next

    End Sub

    ''' <summary>
    ''' 'm_Mesh returned here has correct rotation and scale
    ''' </summary>
    Public Overridable Function GetGeometricMesh() As cGMEntities
        Return m_Mesh
    End Function

    ''' <summary>
    ''' The base version returns an empty collection, so a component that does not override it gets
    ''' a mesh with no entities and draws nothing.
    ''' </summary>
    Protected Overridable Function GetLocalMesh() As cGMEntities
        Return New cGMEntities()
    End Function


    ''' <summary>
    ''' Extends inB, passed ByRef, by the current mesh; with no mesh yet the bounds are left
    ''' unchanged.
    ''' </summary>
    Public Overridable Sub UpdateBounds(ByRef inB As sBounds3D)
        Dim tMesh As cGMEntities = GetGeometricMesh()
        If tMesh Is Nothing = False Then
            tMesh.UpdateBounds(inB)
        End If
    End Sub

#End Region ' Geometric Mesh

#Region "SubPropertyObjects"

    ''' <summary>
    ''' The base returns Nothing and discards assignments; the property is Overridable so a derived
    ''' class can supply sub-objects.
    ''' </summary>
    <Browsable(False)> _
    Public Overridable Property SubPropertyObjects() As List(Of cSubProperyObject)
        Get
            Return Nothing
        End Get
        Set(ByVal value As List(Of cSubProperyObject))

        End Set
    End Property
#End Region

    ''' <summary>
    ''' The component's name is its display text, the same value UpdateDisplay uses to name the
    ''' graphics model.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return MyBase.Name
    End Function

    ''' <summary>
    ''' With an empty SortOrder, the sorter is given no explicit order for this class's properties.
    ''' </summary>
    Public Class PropertyNameSorter
        Inherits cPropertyNameSorterBase
        Public Sub New()
            MyBase.New()
            Me.SortOrder = New String() {
                }
        End Sub
    End Class

    ''' <summary>
    ''' These nested attributes differ from their bases only through MyType, which associates each
    ''' applied attribute with cTemplateComponent.
    ''' </summary>
    Public Class cDescriptionAttribute
        Inherits cDescriptionAttributeBase

        Public Sub New(ByVal Description As String)
            MyBase.New(Description)
        End Sub

        Protected Overrides ReadOnly Property MyType() As System.Type
            Get
                Return GetType(cTemplateComponent)
            End Get
        End Property
    End Class

    Public Class cCategoryAttribute
        Inherits cCategoryAttributeBase

        Public Sub New(ByVal CategoryData As String)
            MyBase.New(CategoryData)
        End Sub

        Protected Overrides ReadOnly Property MyType() As System.Type
            Get
                Return GetType(cTemplateComponent)
            End Get
        End Property
        ''' <summary>
        ''' Translates the category text through cI18N.GT, passing this class's full type name as
        ''' the second argument.
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                'Change to your general class type lookup when you clone this file,
                'not the specific reader...
                Return cI18N.GT(MyBase.Category, MyType.FullName)
            End Get
        End Property
    End Class

    Public Class cDisplayNameAttribute
        Inherits cDisplayNameAttributeBase

        Public Sub New(ByVal DisplayText As String)
            MyBase.New(DisplayText)
        End Sub

        Protected Overrides ReadOnly Property MyType() As System.Type
            Get
                Return GetType(cTemplateComponent)
            End Get
        End Property
    End Class

    Public Class cUserTableAttribute
        Inherits cUserTableAttributeBase

        ''' <summary>
        ''' RepeatFieldAtTableBreaks defaults to False, and all three values go straight to the base
        ''' attribute.
        ''' </summary>
        Public Sub New(ByVal DefaultUserFieldName As String, ByVal ShowField As Boolean, Optional ByVal RepeatFieldAtTableBreaks As Boolean = False)
            MyBase.New(DefaultUserFieldName, ShowField, RepeatFieldAtTableBreaks)
        End Sub

        Protected Overrides ReadOnly Property MyType() As System.Type
            Get
                Return GetType(cTemplateComponent)
            End Get
        End Property
    End Class


End Class 'cTemplateComponent



''' <summary>
''' A connection component that inherits all template data and geometry behaviour unchanged; it
''' overrides construction, copying, cloning and streaming to keep its own type and its own
''' versioned stream block.
''' </summary>
<TypeConverter(GetType(cPipingConnection.PropertyNameSorter))> _
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("3d93e10c-8c64-46c2-952c-df76dd1241df")> _
Public Class cPipingConnection
    Inherits cTemplateComponent

#Region "Initialization"

#Region "Class Version Control"
    ''' <summary>
    ''' Versioned independently of cTemplateComponent; each class checks only its own number against
    ''' its own block.
    ''' </summary>
    Private Const s_ClassVersion As Integer = 1
#End Region ' Class Version Control

#Region "Construction / Destruction"

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        ' Initialize runs once, chosen here, because the base is constructed with False.
        If (DoInitialize = True) Then Me.Initialize()
    End Sub

    Public Sub New(ByVal value As cPipingConnection)
        MyBase.New(False)
        Me.InitializeMeFrom(value)
    End Sub

#End Region ' Construction / Destruction

#Region "Initialize From another instance"

    ''' <summary>
    ''' The base override copies all template fields first; this level has no fields of its own, so
    ''' both the copy branch and the default branch are empty.
    ''' </summary>
    Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
        MyBase.InitializeMeFrom(inValue)

        Dim bDoDefaults As Boolean = True
        If (inValue Is Nothing = False) Then

            Dim Temp As cPipingConnection = TryCast(inValue, cPipingConnection)
            If (Temp Is Nothing = False) Then
                bDoDefaults = False

                ' Copy here - data members of component
            End If
        End If

        If (bDoDefaults = True) Then

        End If
    End Sub

    Public Overrides Function Clone() As cModelBase
        ' Building through the copy constructor keeps the clone a cPipingConnection, where the
        ' inherited Clone would return a plain cTemplateComponent.
        Return New cPipingConnection(Me)
    End Function

#End Region ' Initialize From another instance

#End Region ' Initialization

#Region "Overrides"

#End Region ' Overrides

    Protected Overrides Sub ReadSelf(ByVal stream As ZENLELIXCommon.IStreamRead)
        ''////// ************* >>>>>>>>>>>>>>> BEWARE <<<<<<<<<<<<<<< ************* //////
        'This routine may need to be overridden to read in or modify your derived class's data.
        'Be sure to call MyBase.ReadSelf(stream) at the exact location your base class resides at.
        ''////// ************* >>>>>>>>>>>>>>> ------- <<<<<<<<<<<<<<< ************* //////

        If (stream Is Nothing = True) Then Throw New cException(ZENLELIXCommon.cException.eType.NullReference)

        With stream
            .ReadStart()

            Dim readVersion As Integer
            .Read("s_ClassVersion", readVersion)

            ' Same accepted range as the base: with s_ClassVersion 1, only a stored 1 passes.
            If (readVersion <= 0 OrElse readVersion > s_ClassVersion) Then Throw New cException(cException.eType.StreamVersionNotSupported)

            If (readVersion <= 1) Then
                MyBase.ReadSelf(stream)
            Else
                Throw New cException(cException.eType.StreamVersionNotSupported)
            End If

            .ReadEnd()
        End With
    End Sub

    Protected Overrides Sub WriteSelf(ByVal stream As ZENLELIXCommon.IStreamWrite)
        ''////// ************* >>>>>>>>>>>>>>> BEWARE <<<<<<<<<<<<<<< ************* //////
        'This routine may need to be overridden to output your derived class's data.
        'Be sure to call MyBase.WriteSelf(stream) at the exact location your base class resides at.
        ''////// ************* >>>>>>>>>>>>>>> ------- <<<<<<<<<<<<<<< ************* //////


        If (stream Is Nothing = True) Then Throw New cException(ZENLELIXCommon.cException.eType.NullReference)

        stream.WriteStart(Me.GetType.ToString)

        stream.Write("s_ClassVersion", s_ClassVersion)

        With stream
            ' The base WriteSelf opens its own nested block here. The stream then holds this
            ' block's version, followed by the base block with its version and data, and ReadSelf
            ' unwinds them in that order.
            MyBase.WriteSelf(stream)

            .WriteEnd()
        End With
    End Sub

    Public Class PropertyNameSorter
        Inherits cPropertyNameSorterBase
        Public Sub New()
            MyBase.New()
            Me.SortOrder = New String() {
                }
        End Sub
    End Class

    ''' <summary>
    ''' As in cTemplateComponent, these attributes change only MyType, which here returns
    ''' cPipingConnection.
    ''' </summary>
    Public Class cDescriptionAttribute
        Inherits cDescriptionAttributeBase

        Public Sub New(ByVal Description As String)
            MyBase.New(Description)
        End Sub

        Protected Overrides ReadOnly Property MyType() As System.Type
            Get
                Return GetType(cPipingConnection)
            End Get
        End Property
    End Class

    Public Class cCategoryAttribute
        Inherits cCategoryAttributeBase

        Public Sub New(ByVal CategoryData As String)
            MyBase.New(CategoryData)
        End Sub

        Protected Overrides ReadOnly Property MyType() As System.Type
            Get
                Return GetType(cPipingConnection)
            End Get
        End Property
        ''' <summary>
        ''' Looks up the translated category through cI18N.GT with cPipingConnection's full type
        ''' name.
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                'Change to your general class type lookup when you clone this file,
                'not the specific reader...
                Return cI18N.GT(MyBase.Category, MyType.FullName)
            End Get
        End Property
    End Class

    Public Class cDisplayNameAttribute
        Inherits cDisplayNameAttributeBase

        Public Sub New(ByVal DisplayText As String)
            MyBase.New(DisplayText)
        End Sub

        Protected Overrides ReadOnly Property MyType() As System.Type
            Get
                Return GetType(cPipingConnection)
            End Get
        End Property
    End Class

    Public Class cUserTableAttribute
        Inherits cUserTableAttributeBase

        ''' <summary>
        ''' RepeatFieldAtTableBreaks defaults to False, and the values pass unchanged to the base
        ''' attribute.
        ''' </summary>
        Public Sub New(ByVal DefaultUserFieldName As String, ByVal ShowField As Boolean, Optional ByVal RepeatFieldAtTableBreaks As Boolean = False)
            MyBase.New(DefaultUserFieldName, ShowField, RepeatFieldAtTableBreaks)
        End Sub

        Protected Overrides ReadOnly Property MyType() As System.Type
            Get
                Return GetType(cPipingConnection)
            End Get
        End Property
    End Class

#Region "Properties"



#End Region ' Properties

End Class 'cPipingConnection
