''' <summary>
''' Serves as the base for bridge components built from a template project. It holds an origin
''' point, three rotation angles, an image name and a display colour, and supplies copying, cloning
''' and XML writing and reading of the origin and angles. Geometry comes from GetGeometicMesh, which
''' subclasses override; UpdateDisplay, GetTriangles and GetLines each call it, split the result
''' into triangles and lines, and colour them from the display settings. The point, frame, cable,
''' shell, solid and restraint getters, the snap sets and the bounds give empty results here, so a
''' subclass supplies only what it has.
''' </summary>
Public Class cBridgeComponent
    Inherits ZENLELIX.NAUtil.Common.cBaseObject
    Public BridgeObjectType As BridgeObjectTypes

    'these objects come from the template project, not from sap
    Protected m_RefStrElements As ZENLELIX.NAUtil.Common.cBaseObjectCollection
    ''' <summary>
    ''' Backing field for DisplayColor.
    ''' </summary>
    Protected m_Color As System.Drawing.Color


    Protected m_ImageName As String 'Name of the image to be used in the gui (it is saved in the resourcefiles when template project is created)
    ''' <summary>
    ''' Origin of the component, exposed by X0, Y0 and Z0, written to XML as Length values and
    ''' shifted by Move.
    ''' </summary>
    Protected m_X0 As Double
    Protected m_Y0 As Double
    Protected m_Z0 As Double
    ''' <summary>
    ''' Rotation angles about the X, Y and Z axes, written to XML as Angle values; Move leaves them
    ''' unchanged.
    ''' </summary>
    Protected m_AngX As Double
    Protected m_AngY As Double
    Protected m_AngZ As Double

    ''' <summary>
    ''' Default construction always runs Initialize, by way of New(True).
    ''' </summary>
    Public Sub New()
        Me.New(True)
    End Sub

    ''' <summary>
    ''' Passing False skips the Initialize call, so only the base constructor and the field defaults
    ''' apply.
    ''' </summary>
    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New()
        If DoInitialize = True Then
            Initialize()
        End If
    End Sub

    ''' <summary>
    ''' Copy constructor used by Clone: on top of what the base copy constructor takes from value,
    ''' it copies the name, the origin, the three angles and the image name.
    ''' </summary>
    Public Sub New(ByVal value As cBridgeComponent)
        MyBase.New(value)
        MyBase.Name = value.Name
        m_X0 = value.m_X0
        m_Y0 = value.m_Y0
        m_Z0 = value.m_Z0
        m_AngX = value.m_AngX
        m_AngY = value.m_AngY
        m_AngZ = value.m_AngZ
        m_ImageName = value.ImageName
    End Sub

    ''' <summary>
    ''' Copies the origin and angles from another component after the base has copied its part; the
    ''' Nothing guard skips this when there is nothing to copy from.
    ''' </summary>
    Protected Overrides Sub InitializeMeFrom(inValue As ZENLELIXCommon.cModelBase)
        MyBase.InitializeMeFrom(inValue)
        Dim aMe As cBridgeComponent = inValue
        If aMe Is Nothing = False Then
            With aMe
                Me.m_X0 = .m_X0
                Me.m_Y0 = .m_Y0
                Me.m_Z0 = .m_Z0
                Me.m_AngX = .m_AngX
                Me.m_AngY = .m_AngY
                Me.m_AngZ = .m_AngZ
            End With
        End If
    End Sub


    ''' <summary>
    ''' Returns a plain cBridgeComponent even when called on a subclass that does not override it.
    ''' </summary>
    Public Overrides Function Clone() As ZENLELIXCommon.cModelBase
        Return New cBridgeComponent(Me)
    End Function

    ''' <summary>
    ''' Browsable(False) keeps this property, and the coordinate, angle, sub-property and colour
    ''' properties below, out of property grids.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property ImageName As String
        Get
            Return m_ImageName
        End Get
        Set(value As String)
            m_ImageName = value
        End Set
    End Property


    <System.ComponentModel.Browsable(False)>
    Public Property X0() As Double
        Get
            ' Assigning to the property name sets the getter's return value, as Return would.
            X0 = m_X0
        End Get
        Set(ByVal Value As Double)
            m_X0 = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Y0() As Double
        Get
            Y0 = m_Y0
        End Get
        Set(ByVal Value As Double)
            m_Y0 = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property Z0() As Double
        Get
            Z0 = m_Z0
        End Get
        Set(ByVal Value As Double)
            m_Z0 = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property AngleAboutX() As Double
        Get
            AngleAboutX = m_AngX
        End Get
        Set(ByVal Value As Double)
            m_AngX = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property AngleAboutY() As Double
        Get
            AngleAboutY = m_AngY
        End Get
        Set(ByVal Value As Double)
            m_AngY = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property AngleAboutZ() As Double
        Get
            AngleAboutZ = m_AngZ
        End Get
        Set(ByVal Value As Double)
            m_AngZ = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes a node named inTag at indent inTab, with the six placement values one tab deeper and
    ''' each tagged with its unit kind. These tag names are the ones ExtractFromXMLStream matches,
    ''' so renaming one side breaks reading.
    ''' </summary>
    Public Overridable Sub AddToXMLStream(ByVal inStream As NAUtil.Common.cXMLStream, ByVal inTag As String, ByVal inTab As String)
        inStream.WriteNodeStart(inTag, inTab)
        With inStream
            .WriteValueLine("X0", m_X0, inTab & inStream.Tab, "Length")
            .WriteValueLine("Y0", m_Y0, inTab & inStream.Tab, "Length")
            .WriteValueLine("Z0", m_Z0, inTab & inStream.Tab, "Length")

            .WriteValueLine("AngleAboutX", m_AngX, inTab & inStream.Tab, "Angle")
            .WriteValueLine("AngleAboutY", m_AngY, inTab & inStream.Tab, "Angle")
            .WriteValueLine("AngleAboutZ", m_AngZ, inTab & inStream.Tab, "Angle")
            .WriteNodeEnd(inTag, inTab)
        End With
    End Sub


    ''' <summary>
    ''' Reads lines until it meets the line tagged inEndTag or the stream ends. Recognised tags
    ''' overwrite the matching field, unknown tags are skipped, and fields whose tags never appear
    ''' keep their current values. Because Select Case takes the first match, an inEndTag equal to
    ''' one of the six value tags would be read as that value instead of ending the loop.
    ''' </summary>
    Public Overridable Sub ExtractFromXMLStream(ByVal inStream As NAUtil.Common.cXMLStream, ByVal inEndTag As String)
        While inStream.EOF() = False
            inStream.ReadNextLine()

            Select Case inStream.TagText
                Case "X0"
                    m_X0 = inStream.ValDouble
                Case "Y0"
                    m_Y0 = inStream.ValDouble
                Case "Z0"
                    m_Z0 = inStream.ValDouble
                Case "AngleAboutX"
                    m_AngX = inStream.ValDouble
                Case "AngleAboutY"
                    m_AngY = inStream.ValDouble
                Case "AngleAboutZ"
                    m_AngZ = inStream.ValDouble
                Case inEndTag
                    Exit While
            End Select
        End While
    End Sub

    ''' <summary>
    ''' Each getter here returns a new empty collection on every call, so a component that overrides
    ''' none of them contributes no points, frames, cables, shells, solids or restraints.
    ''' </summary>
    Public Overridable Function GetPointObjects() As cSAPPoints
        Return New cSAPPoints()
    End Function

    Public Overridable Function GetFrameObjects() As List(Of cSAPFrame)
        Return New List(Of cSAPFrame)()
    End Function

    Public Overridable Function GetCableObjects() As List(Of cSAPCable)
        Return New List(Of cSAPCable)()
    End Function

    Public Overridable Function GetShellObjects() As cSAPShells
        Return New cSAPShells()
    End Function

    'returns the solid objects in the component
    Public Overridable Function GetSolidObjects() As List(Of cSAPSolid)
        Return New List(Of cSAPSolid)()
    End Function

    Public Overridable Function GetRestraints() As List(Of cSAPRestraint)
        Return New List(Of cSAPRestraint)()
    End Function

    ''' <summary>
    ''' The base getter returns Nothing and the setter discards its value, so callers must check for
    ''' Nothing unless a subclass overrides this.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Overridable Property SubPropertyObjects As List(Of cSubProperyObject)
        Get
            Return Nothing
        End Get
        Set(value As List(Of cSubProperyObject))

        End Set
    End Property


    ''' <summary>
    ''' Builds the outline of a hollow rectangle centred on the origin in the XY plane, with the
    ''' wall fixed at aOff = 1; points use indexes 1 to 11 and index 0 keeps its default. For inBx =
    ''' 10 and inBy = 4 the path runs round the outer corners (-5,-2), (5,-2), (5,2), (-5,2), steps
    ''' in to (-4,1), goes round the inner corners (4,1), (4,-1), (-4,-1) back to (-4,1), then out
    ''' to (-5,2) and down to (-5,-2). With inBx or inBy below 2 the inner corners cross past the
    ''' outer ones.
    ''' </summary>
    Protected Function GetPointsForXSSection(inBx As Double, inBy As Double) As NAUtil.Gr3D.sPoint3D()
        'returns the points necessary to define the box section from the given length on x and length on y

        Dim aPts(11) As NAUtil.Gr3D.sPoint3D
        Dim aOff As Double = 1  'must convert the box section to a frame section

        aPts(1) = New NAUtil.Gr3D.sPoint3D(-inBx / 2, -inBy / 2, 0)
        aPts(2) = New NAUtil.Gr3D.sPoint3D(+inBx / 2, -inBy / 2, 0)
        aPts(3) = New NAUtil.Gr3D.sPoint3D(+inBx / 2, +inBy / 2, 0)
        aPts(4) = New NAUtil.Gr3D.sPoint3D(-inBx / 2, +inBy / 2, 0)

        aPts(5) = New NAUtil.Gr3D.sPoint3D(-inBx / 2 + aOff, +inBy / 2 - aOff, 0)
        aPts(6) = New NAUtil.Gr3D.sPoint3D(+inBx / 2 - aOff, +inBy / 2 - aOff, 0)
        aPts(7) = New NAUtil.Gr3D.sPoint3D(+inBx / 2 - aOff, -inBy / 2 + aOff, 0)
        aPts(8) = New NAUtil.Gr3D.sPoint3D(-inBx / 2 + aOff, -inBy / 2 + aOff, 0)
        ''close the web
        aPts(9) = New NAUtil.Gr3D.sPoint3D(-inBx / 2 + aOff, +inBy / 2 - aOff, 0)
        ''close the section & the creep offset node
        aPts(10) = New NAUtil.Gr3D.sPoint3D(-inBx / 2, +inBy / 2, 0)
        aPts(11) = New NAUtil.Gr3D.sPoint3D(-inBx / 2, -inBy / 2, 0)

        Return aPts
    End Function

    ''' <summary>
    ''' Passes inBy before inBx to the cSAPFrameSection constructor, so the constructor's first size
    ''' argument receives the Y length.
    ''' </summary>
    Protected Function GetSAPLineSection(inName As String, inBx As Double, inBy As Double) As cSAPFrameSection
        Return New cSAPFrameSection(inName, inBy, inBx)
    End Function

    <System.ComponentModel.Browsable(False)>
    Public Overridable Property DisplayColor As System.Drawing.Color
        Get
            Return m_Color
        End Get
        Set(ByVal value As System.Drawing.Color)
            m_Color = value
        End Set
    End Property

    ''' <summary>
    ''' Builds one graphics model from the component's mesh and adds it to inDx. In Solid view the
    ''' model receives the triangles in the fill colour and the lines in the line colour; the other
    ''' view types leave it empty but still give it a material and add it. Always returns True.
    ''' </summary>
    Public Overridable Function UpdateDisplay(ByVal inDx As DX.cGraphicsDX, inDxModels As DX.cGraphicsModelCollection, ByVal inParentID As String, ByVal inDispSetting As cDisplaySettingsPiping) As Boolean
        Dim aModel As DX.cGraphicsModel
        ' For parent "Span1" and name "Deck" the ID is "Span1|Deck".
        Dim aID As String = inParentID & "|" & Name 'this has to be unique - not the components name
        Dim aGeom As NAUtil.Gr3D.cGMEntities = Me.GetGeometicMesh(inDispSetting)
        ' Splits the single mesh into its triangle and line entities so each can be drawn in its
        ' own colour.
        Dim aTriMesh As NAUtil.Gr3D.cGMEntities = aGeom.GetEntities(NAUtil.Gr3D.eGeomEntityTypes.Triangle)
        Dim aLineMesh As NAUtil.Gr3D.cGMEntities = aGeom.GetEntities(NAUtil.Gr3D.eGeomEntityTypes.Line)

        Dim aFillC As Color
        Dim aLineC As Color

        ' Fill and line colours come from the display settings, with blue passed for both colour
        ' arguments.
        Dim aDispOpt As NAUtil.Gr3D.cObjDisplayOpt = inDispSetting.GetObjectDisplayProps(Color.Blue, Color.Blue)
        Dim aPtsC As Boolean = inDispSetting.UsePointColors
        Dim aUseDevCordsOfPts As Boolean = inDispSetting.UseDevelopedCords
        Dim aFillC32 As Int32
        Dim aLineC32 As Int32

        aFillC = aDispOpt.FillColor
        aLineC = aDispOpt.LineColor

        ' ToArgb packs the colours into the Int32 form the model-building calls take, unlike the
        ' OLE form written in GetTriangles.
        aFillC32 = aFillC.ToArgb()
        aLineC32 = aLineC.ToArgb()

        ' A selected component has per-point colours switched off before the mesh is added.
        If Me.Selected = True Then
            aPtsC = False

        End If


        aModel = New DX.cGraphicsModel(aID, inDx.m_D3DDev)

        Select Case inDispSetting.ModelViewType
            Case NAUtil.Gr3D.eModelViewTypes.Solid
                Call mTemplatesMain.AddTrianglesToDXModelMesh(aModel, aTriMesh, aFillC32, aPtsC, True)
                Call mTemplatesMain.AddLinesToDXModel(aModel, aLineMesh, aLineC32, aPtsC, True)


            Case NAUtil.Gr3D.eModelViewTypes.Wire

            Case NAUtil.Gr3D.eModelViewTypes.Outline
            Case NAUtil.Gr3D.eModelViewTypes.HiddenAndSolid

        End Select

        ' The material is assigned with BridgeObjectTypes.None, whatever this component's
        ' BridgeObjectType is.
        inDispSetting.AssignMaterial(aModel, BridgeObjectTypes.None)
        inDx.GraphicsObjects.Models.Add(aModel)
        Return True
    End Function

    ''' <summary>
    ''' Returns the triangle entities of the component's mesh. Only in Solid view are they
    ''' recoloured with the fill colour; in other views they come back with whatever colour they
    ''' already had.
    ''' </summary>
    Public Function GetTriangles(ByVal inParentID As String, ByVal inDispSetting As cDisplaySettingsPiping) As NAUtil.Gr3D.cGMEntities
        Dim aID As String = inParentID & "|" & Name 'this has to be unique - not the components name
        Dim aGeom As NAUtil.Gr3D.cGMEntities = Me.GetGeometicMesh(inDispSetting)
        Dim aTriMesh As NAUtil.Gr3D.cGMEntities = aGeom.GetEntities(NAUtil.Gr3D.eGeomEntityTypes.Triangle)
        Dim aLineMesh As NAUtil.Gr3D.cGMEntities = aGeom.GetEntities(NAUtil.Gr3D.eGeomEntityTypes.Line)

        Dim aFillC As Color
        Dim aLineC As Color

        Dim aDispOpt As NAUtil.Gr3D.cObjDisplayOpt = inDispSetting.GetObjectDisplayProps(Color.Blue, Color.Blue)
        Dim aPtsC As Boolean = inDispSetting.UsePointColors
        Dim aUseDevCordsOfPts As Boolean = inDispSetting.UseDevelopedCords
        Dim aFillC32 As Int32
        Dim aLineC32 As Int32

        aFillC = aDispOpt.FillColor
        aLineC = aDispOpt.LineColor

        aFillC32 = aFillC.ToArgb()
        aLineC32 = aLineC.ToArgb()

        If Me.Selected = True Then
            aPtsC = False

        End If


        Select Case inDispSetting.ModelViewType
            Case NAUtil.Gr3D.eModelViewTypes.Solid

                For Each aTri As NAUtil.Gr3D.cGMTriangle In aTriMesh.Items
                    If aTri Is Nothing = False Then
                        ' Stored as an OLE colour (red in the low byte), the form the view's
                        ' ConvertIntegerToColor decodes. For example, opaque blue is 16711680.
                        aTri.Color = ColorTranslator.ToOle(aFillC)
                    End If
                Next


            Case NAUtil.Gr3D.eModelViewTypes.Wire

            Case NAUtil.Gr3D.eModelViewTypes.Outline
            Case NAUtil.Gr3D.eModelViewTypes.HiddenAndSolid

        End Select


        Return aTriMesh
    End Function

    ''' <summary>
    ''' Counterpart of GetTriangles for line entities, recoloured with the line colour in Solid view
    ''' only.
    ''' </summary>
    Public Function GetLines(ByVal inParentID As String, ByVal inDispSetting As cDisplaySettingsPiping) As NAUtil.Gr3D.cGMEntities
        Dim aID As String = inParentID & "|" & Name 'this has to be unique - not the components name
        Dim aGeom As NAUtil.Gr3D.cGMEntities = Me.GetGeometicMesh(inDispSetting)
        Dim aTriMesh As NAUtil.Gr3D.cGMEntities = aGeom.GetEntities(NAUtil.Gr3D.eGeomEntityTypes.Triangle)
        Dim aLineMesh As NAUtil.Gr3D.cGMEntities = aGeom.GetEntities(NAUtil.Gr3D.eGeomEntityTypes.Line)

        Dim aFillC As Color
        Dim aLineC As Color

        Dim aDispOpt As NAUtil.Gr3D.cObjDisplayOpt = inDispSetting.GetObjectDisplayProps(Color.Blue, Color.Blue)
        Dim aPtsC As Boolean = inDispSetting.UsePointColors
        Dim aUseDevCordsOfPts As Boolean = inDispSetting.UseDevelopedCords
        Dim aFillC32 As Int32
        Dim aLineC32 As Int32

        aFillC = aDispOpt.FillColor
        aLineC = aDispOpt.LineColor

        aFillC32 = aFillC.ToArgb()
        aLineC32 = aLineC.ToArgb()

        If Me.Selected = True Then
            aPtsC = False

        End If


        Select Case inDispSetting.ModelViewType
            Case NAUtil.Gr3D.eModelViewTypes.Solid

                For Each aLine As NAUtil.Gr3D.cGMLine In aLineMesh.Items
                    If aLine Is Nothing = False Then
                        ' Stored as an OLE colour, as in GetTriangles.
                        aLine.Color = ColorTranslator.ToOle(aLineC)
                    End If
                Next


            Case NAUtil.Gr3D.eModelViewTypes.Wire

            Case NAUtil.Gr3D.eModelViewTypes.Outline
            Case NAUtil.Gr3D.eModelViewTypes.HiddenAndSolid

        End Select


        Return aLineMesh
    End Function


    'This name is displayed in the selection boxes throughout the system
    Public Overridable Function NameForSelection() As String
        Return Me.Name()
    End Function

    Public Overridable Function GetGeometicMesh(ByVal inDispSetting As NAUtil.Gr3D.cDisplaySettings) As NAUtil.Gr3D.cGMEntities
        ' The base mesh is empty, so UpdateDisplay, GetTriangles and GetLines produce nothing for
        ' a component that does not override this.
        Return New NAUtil.Gr3D.cGMEntities(0)

    End Function

    ''' <summary>
    ''' Snap points and lines are empty in the base, so nothing on a plain component can be snapped
    ''' to.
    ''' </summary>
    Public Overridable Function GetPointsForSnap() As NAUtil.Gr3D.cGMEntities
        Return New NAUtil.Gr3D.cGMEntities

    End Function


    Public Overridable Function GetLinesForSnap() As NAUtil.Gr3D.cGMEntities
        Return New NAUtil.Gr3D.cGMEntities

    End Function


    ''' <summary>
    ''' The base leaves inB unchanged, so a plain component does not widen the bounds.
    ''' </summary>
    Public Overridable Sub UpdateBounds(ByRef inB As NAUtil.Gr3D.sBounds3D)

    End Sub


    ''' <summary>
    '''Transform runs a matrix on the component
    ''' </summary>
    ''' <param name="inMat"></param>
    ''' <remarks></remarks>
    Public Overridable Sub Transform(inMat As NAUtil.Gr3D.sMatrix)

    End Sub

    ''' <summary>
    ''' Shifts only the stored origin and leaves the angles untouched; origin (1, 2, 3) moved by
    ''' (0.5, 0, -1) becomes (1.5, 2, 2).
    ''' </summary>
    Public Overridable Sub Move(inDx As Double, inDy As Double, ByVal inDz As Double)

        m_X0 += inDx
        m_Y0 += inDy
        m_Z0 += inDz
    End Sub

End Class
