' Holds the state that a Direct3D rendering engine keeps between frames, and manages the engine's
' lifetime. The constructor first assigns defaults. It then builds windowed present parameters
' from the target PictureBox, sets up a gray material and four lights from the eye and focus, and
' derives the view angles. Last, it creates the device and the fonts and mesh store that are built
' on it. Most properties are plain accessors over shared fields; a few push render states straight
' to the device and require a successful initialization first. The selection and blinker line
' tables grow by one column per added line, a single snapshot of eye, focus, pan and zoom can be
' stored, restored, exported and imported, and disposal releases every device resource before
' forcing a garbage collection.
Option Strict Off
Option Explicit On
Imports System
Imports Microsoft.DirectX.Direct3D
Imports Dex3 = Microsoft.DirectX
Imports Microsoft.DirectX
Imports System.Math
Imports System.Drawing
Imports System.Collections.Generic
Imports ZENLELIX.ZENLELIXCommon

Namespace DX
    Partial Public Class cGraphicsDX
        Property ToolDrawingMouseIsMoving() As Boolean
            Get
                ' Plain flag in m_ToolDrawingMouseMoviung; reading or writing it triggers nothing
                ' else.
                Return m_ToolDrawingMouseMoviung
            End Get
            Set(value As Boolean)
                m_ToolDrawingMouseMoviung = value
            End Set
        End Property


        ''' <summary>
        ''' ClickCount and ClickCountForOneEdge are separate counters; setting one does not reset
        ''' the other.
        ''' </summary>
        Property ClickCount() As Integer
            Get
                Return m_ClickCount
            End Get
            Set(value As Integer)
                m_ClickCount = value
            End Set
        End Property


        Property ClickCountForOneEdge() As Integer
            Get
                Return m_ClickCountForOneEdge
            End Get
            Set(value As Integer)
                m_ClickCountForOneEdge = value
            End Set
        End Property

        Property MouseHoverEnabled() As Boolean
            Get
                Return m_MouseHoverEnabled
            End Get
            Set(value As Boolean)
                m_MouseHoverEnabled = value
            End Set
        End Property

        ''' <summary>
        ''' Read-only, so callers can change the collection's contents but cannot swap the
        ''' collection. It is created once in the constructor and disposed by DisposeAll.
        ''' </summary>
        Public ReadOnly Property GraphicsObjects() As cGraphicsModelCollection
            Get
                Return m_GraphicsObjects
            End Get
        End Property
        ''' <summary>    
        ''' Gets or sets the model to be rendered    
        ''' </summary>    
        Public Property Meshes() As DX3dMeshes
            Get
                ' Returns the store that the constructor built on the device; after ReleaseMemory
                ' this is Nothing until a new store is assigned.
                Return m_meshes
            End Get
            Set(ByVal value As DX3dMeshes)
                ' Assigning replaces only the reference; the meshes of the previous store are not
                ' disposed here.
                m_meshes = value
            End Set
        End Property

        ''' <summary>    
        ''' Gets or sets whether number of samples used for antialiasing (if antialiasing is supported)    
        ''' </summary>    
        Property UseAntiAliasing() As Boolean
            Get
                ' Only stored; changing it does not touch the device or the present parameters.
                Return m_UseAntiAliasing
            End Get
            Set(ByVal value As Boolean)
                m_UseAntiAliasing = value
            End Set
        End Property


        Property AddLightBetweenEyeAndFocus() As Boolean
            Get
                ' The constructor sets this to True; only the flag is kept here.
                Return _AddLightBetweenEyeAndFocus
            End Get
            Set(value As Boolean)
                _AddLightBetweenEyeAndFocus = value
            End Set
        End Property
        ''' <summary>    
        ''' Gets or sets the current ApertureAngle    
        ''' </summary>    
        Property ApertureAngle() As Double
            Get
                ' Shares m_AperAngle with CurrentAperAngle, so writing either property changes
                ' both. The constructor seeds it from ApertureAngle1.
                Return m_AperAngle
            End Get

            Set(value As Double)
                m_AperAngle = value
            End Set
        End Property


        ''' <summary>    
        ''' Gets or sets whether wireframe mode is active    
        ''' </summary>    
        Public Property wireframe() As Boolean
            Get
                Return m_RenderWireframe
            End Get
            Set(ByVal value As Boolean)
                ' While m_InitOkay is False the device may not exist, so this setter throws
                ' instead of touching it. The constructor itself only ever assigns False to this
                ' flag.
                If Not m_InitOkay Then
                    Throw New System.Exception("Unable to change to wireframe rendering: engine was not properly initialized")
                End If
                m_RenderWireframe = value
                ' The fill mode is written to the device at once, so the change applies to the
                ' next draw calls without rebuilding anything.
                If value Then
                    m_D3DDev.RenderState.FillMode = FillMode.WireFrame
                Else
                    m_D3DDev.RenderState.FillMode = FillMode.Solid
                End If
            End Set
        End Property

        Property MinFarDistanceLimit() As Double
            Get
                Return m_MinFarDistanceLimit
            End Get
            Set(value As Double)
                ' Stored as given; the constructor seeds it from its MinFarDistanceLimit argument.
                m_MinFarDistanceLimit = value
            End Set
        End Property
        ''' <summary>    
        ''' Gets or sets whether textures should be rendered    
        ''' </summary>    
        Public Property useTextures() As Boolean
            Get
                Return m_RenderTextures
            End Get
            Set(ByVal value As Boolean)
                ' Unlike wireframe, this setter only records the flag after the guard; textures
                ' switch only where drawing code reads m_RenderTextures.
                If Not m_InitOkay Then
                    Throw New System.Exception("Unable to change texture rendering: engine was not properly initialized")
                End If
                m_RenderTextures = value
            End Set
        End Property

        ''' <summary>    
        ''' Gets or sets whether to render the back faces or not    
        ''' </summary>    
        Public Property backFaceCulling() As Boolean
            Get
                Return m_BackFaceCulling
            End Get
            Set(ByVal value As Boolean)
                If Not m_InitOkay Then
                    Throw New System.Exception("Unable to change back face culling status: engine was not properly initialized")
                End If
                m_BackFaceCulling = value

                ' Cull.CounterClockwise drops triangles whose screen winding is counterclockwise.
                ' Under Direct3D's default clockwise-front convention these are the back faces.
                ' Cull.None draws both sides.
                If (value) Then
                    m_D3DDev.RenderState.CullMode = Cull.CounterClockwise
                Else
                    m_D3DDev.RenderState.CullMode = Cull.None
                End If
            End Set
        End Property
        Public Property ZoomFactorX() As Single
            Get
                ' Part of the single snapshot that StorePreviousValues takes and
                ' RestorePreviousValues puts back.
                Return m_ZoomFactor
            End Get
            Set(value As Single)
                m_ZoomFactor = value
            End Set
        End Property

        Property drawFrameRate() As Boolean
            Get
                Return m_DrawFPS
            End Get
            Set(value As Boolean)
                ' Same guard as the other render-option setters; only the flag changes after it.
                If Not m_InitOkay Then
                    Throw New System.Exception("Unable to change frame-rate rendering: engine was not properly initialized")
                End If
                m_DrawFPS = value
            End Set
        End Property

        Public Property CurrentAperAngle() As Double
            Get
                ' Second name for m_AperAngle; see ApertureAngle.
                Return m_AperAngle
            End Get
            Set(value As Double)
                m_AperAngle = value
            End Set
        End Property


        ''' <summary>
        ''' Stored separately from eye and focus. Setting EyePosition or FocusPosition does not
        ''' recompute this vector; the constructor fills it once through GetCameraVector.
        ''' </summary>
        Public Property CameraPosition() As Vector3
            Get
                Return m_Camera
            End Get
            Set(ByVal value As Vector3)
                m_Camera = value
            End Set
        End Property

        Public Property EyePosition() As Vector3
            Get
                ' Plain store. Plan and elevation angles are derived from eye and focus only in
                ' InitializeAngles, so changing the eye here leaves m_PlanAngle and m_ElevAngle as
                ' they were.
                Return m_Eye
            End Get
            Set(ByVal value As Vector3)
                m_Eye = value
            End Set
        End Property

        Public Property FocusPosition() As Vector3
            Get
                Return m_Focus
            End Get
            Set(ByVal value As Vector3)
                m_Focus = value
            End Set
        End Property

        Property DXProjection() As Single
            Get
                ' Saved and restored with the view snapshot, together with DyProjection,
                ' DXZoomHeight and DXZoomWidth.
                Return m_DX
            End Get
            Set(value As Single)
                m_DX = value
            End Set
        End Property

        Property DyProjection() As Single
            Get
                Return m_DY
            End Get
            Set(value As Single)
                m_DY = value
            End Set
        End Property

        Property DXZoomHeight() As Single
            Get
                Return m_ZoomHeight
            End Get
            Set(value As Single)
                m_ZoomHeight = value
            End Set
        End Property

        Property DXZoomWidth() As Single
            Get
                Return m_ZoomWidth
            End Get
            Set(value As Single)
                m_ZoomWidth = value
            End Set
        End Property

        Property WindowClr() As Integer
            Get
                Return WinClr
            End Get
            Set(value As Integer)
                WinClr = value
            End Set
        End Property

        Property DrawWindowBox() As Boolean
            Get
                Return DrawWin
            End Get
            Set(value As Boolean)
                DrawWin = value
            End Set
        End Property

        Property DrawLineSelection() As Boolean
            Get
                ' The line, polyline and polygon selection flags are independent fields; nothing
                ' here prevents more than one from being True at once.
                Return _DrawLineSelection
            End Get

            Set(value As Boolean)
                _DrawLineSelection = value
            End Set
        End Property

        Property DrawPolyLineSelection() As Boolean
            Get
                Return _DrawPolyLineSelection
            End Get

            Set(value As Boolean)
                _DrawPolyLineSelection = value
            End Set
        End Property

        Property DrawPolygonSelection() As Boolean
            Get
                Return _DrawPolygonSelection
            End Get

            Set(value As Boolean)
                _DrawPolygonSelection = value
            End Set
        End Property

        Property MouseDownList() As List(Of System.Drawing.Point)
            Get
                ' Returns the list object itself, so points a caller adds go into the shared list.
                ' The constructor starts it empty.
                Return _MouseDownList
            End Get
            Set(value As List(Of System.Drawing.Point))
                _MouseDownList = value
            End Set
        End Property


        Public ReadOnly Property IsDeviceLost() As Boolean
            Get
                ' PresentDevice sets this when Present throws DeviceLostException and clears it on
                ' its next call.
                Return deviceLost
            End Get
        End Property

        ''' <summary>
        ''' The four window coordinates are independent fields; nothing here keeps them ordered, so
        ''' X1 may exceed X2.
        ''' </summary>
        Property WindowX1() As Single
            Get
                Return WinX1
            End Get
            Set(value As Single)
                WinX1 = value
            End Set
        End Property

        Property WindowX2() As Single
            Get
                Return WinX2
            End Get
            Set(value As Single)
                WinX2 = value
            End Set
        End Property

        Property WindowY1() As Single
            Get
                Return WinY1
            End Get
            Set(value As Single)
                WinY1 = value
            End Set
        End Property

        Property WindowY2() As Single
            Get
                Return WinY2
            End Get
            Set(value As Single)
                WinY2 = value
            End Set
        End Property

        Property SymbolStyles() As List(Of cSymbolStyle)
            Get
                Return mSymbolStyles
            End Get
            Set(value As List(Of cSymbolStyle))
                mSymbolStyles = value
            End Set
        End Property

        Property SymbolFonts() As List(Of Microsoft.DirectX.Direct3D.Font)
            Get
                ' ReleaseMemory disposes each font in this list that is not Nothing and sets its
                ' slot to Nothing, but it keeps the list and its count.
                Return mSymbolFonts
            End Get
            Set(value As List(Of Microsoft.DirectX.Direct3D.Font))
                mSymbolFonts = value
            End Set
        End Property

        Property D3Device() As Device
            Get
                Return m_D3DDev
            End Get
            Set(value As Device)
                ' Assigning replaces only the reference and does not dispose the previous device;
                ' ReleaseMemory disposes whichever device is held at that time.
                m_D3DDev = value
            End Set
        End Property

        Public Property Elevation() As Double
            Get
                ' Independent of m_ElevAngle, which InitializeAngles computes; neither updates the
                ' other.
                Return m_Elevation
            End Get
            Set(ByVal value As Double)
                m_Elevation = value
            End Set
        End Property

        ''' <summary>
        ''' Resets the selection table: the count goes to 0 and the array shrinks to its single
        ''' column 0, which the add method never fills.
        ''' </summary>
        Public Sub DXInitializeSelectionLines()
            DXNumberSelectionLines = 0
            ' Preserve can change only the last dimension. That is why lines are stored as columns
            ' and the value rows form the first dimension.
            ReDim Preserve DXSelectionLines(7, 0)
        End Sub

        ''' <summary>
        ''' Appends one line. The count is raised first and then used as the column, so lines occupy
        ''' columns 1 to DXNumberSelectionLines. Rows 1-3 hold x1, y1, z1, rows 4-6 hold x2, y2, z2,
        ''' row 7 holds clr, and row 0 stays unused. After two calls on a reset table the array is
        ''' (7, 2), with the lines in columns 1 and 2.
        ''' </summary>
        Public Sub DXAddOneSelectionLine(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, ByVal clr As Integer)
            DXNumberSelectionLines = DXNumberSelectionLines + 1
            ' Each call copies the whole array to grow it by one column, so adding n lines costs
            ' work that grows with n squared.
            ReDim Preserve DXSelectionLines(7, DXNumberSelectionLines)
            DXSelectionLines(1, DXNumberSelectionLines) = x1
            DXSelectionLines(2, DXNumberSelectionLines) = y1
            DXSelectionLines(3, DXNumberSelectionLines) = z1
            DXSelectionLines(4, DXNumberSelectionLines) = x2
            DXSelectionLines(5, DXNumberSelectionLines) = y2
            DXSelectionLines(6, DXNumberSelectionLines) = z2
            DXSelectionLines(7, DXNumberSelectionLines) = clr
        End Sub

        ''' <summary>
        ''' Same layout as the selection table but with ten rows; the count returns to 0 and one
        ''' column remains.
        ''' </summary>
        Public Sub DXInitializeBlinkerLines()
            DXNumberBlinkerLines = 0
            ReDim Preserve DXBlinkerLines(10, 0)
        End Sub

        ''' <summary>
        ''' Rows 1-7 match the selection table; row 8 holds Thick, row 9 LineType and row 10 alpha.
        ''' Each line lands in column DXNumberBlinkerLines after the increment.
        ''' </summary>
        Public Sub DXAddOneBlinkerLine(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, ByVal clr As Integer, ByVal Thick As Integer, ByVal LineType As Integer, ByVal alpha As Integer)
            DXNumberBlinkerLines = DXNumberBlinkerLines + 1
            ReDim Preserve DXBlinkerLines(10, DXNumberBlinkerLines)
            DXBlinkerLines(1, DXNumberBlinkerLines) = x1
            DXBlinkerLines(2, DXNumberBlinkerLines) = y1
            DXBlinkerLines(3, DXNumberBlinkerLines) = z1
            DXBlinkerLines(4, DXNumberBlinkerLines) = x2
            DXBlinkerLines(5, DXNumberBlinkerLines) = y2
            DXBlinkerLines(6, DXNumberBlinkerLines) = z2
            DXBlinkerLines(7, DXNumberBlinkerLines) = clr
            DXBlinkerLines(8, DXNumberBlinkerLines) = Thick
            DXBlinkerLines(9, DXNumberBlinkerLines) = LineType
            DXBlinkerLines(10, DXNumberBlinkerLines) = alpha
        End Sub

        Public Sub New(ByVal ipw As Integer, ByVal Target As System.Windows.Forms.PictureBox, ByVal eye1 As Vector3, ByVal focus1 As Vector3, ByVal orthoview1 As Integer, ByVal ApertureAngle1 As Double, ByVal MinFarDistanceLimit As Double, ByVal MaxNearDistanceLimit As Double)
            ' The defaults are assigned before the Try, so a failed initialization still leaves
            ' every flag at a known value.
            FontSizeForSnapAndDrafting = 10.0F
            DXFontHeight = 10.0F
            DXFontName = "Arial"
            m_InitOkay = False
            m_RenderWireframe = False
            m_RenderTextures = True
            m_BackFaceCulling = True
            m_DrawFPS = True
            m_ShowFrameRate = True
            m_MaxNearDistanceLimit = 1.0
            m_OrthoView = 0
            m_UseAntiAliasing = True
            DoVolumeShadowMap = False
            DxShowConcreteTexture = False
            DXEdgeDetection = False
            DxStereoScene = False
            iFontSize = 10.0F
            shadowVolume = New cShadowVolume()
            squareVertexBuffer = Nothing
            airplane = New cGraphicsMesh()
            fogColor = Color.White
            deviceSetting = New PresentParameters()
            PixelShaderSupported = False
            myViewport = New Viewport()
            deviceLost = False
            Shader1 = Nothing
            m_Shader1Color = New Vector4(0.14F, 0.92F, 0.7F, 1.0F)
            Shader2 = Nothing
            m_Shader2Color = New Vector4(1.0F, 1.0F, 1.0F, 1.0F)
            Effect1 = Nothing
            m_Effect1PassActive = False
            m_SnapisOn = False
            m_ShowSnap = False
            m_ShowScreenAxes = False
            ' Created before the Try, so the list exists even if device setup fails.
            MouseDownList = New List(Of System.Drawing.Point)
            disposedValue = False
            Try
                Dim pp As New PresentParameters()
                ' Windowed mode with one back buffer in the current display format of adapter 0.
                ' Copy keeps the back buffer contents after Present, and Immediate presents
                ' without waiting for the vertical retrace.
                pp.Windowed = True
                bWindowed = True
                pp.SwapEffect = SwapEffect.Copy
                pp.BackBufferCount = 1
                pp.BackBufferFormat = Manager.Adapters(0).CurrentDisplayMode.Format
                ' The back buffer takes the PictureBox client size at this moment, so the target
                ' should already have its final size when it is passed in.
                pp.BackBufferWidth = Target.ClientSize.Width
                pp.BackBufferHeight = Target.ClientSize.Height
                pp.PresentationInterval = PresentInterval.Immediate
                ' Example: a 640 by 480 client area gives "[WINDOWED] 640x480 " followed by the
                ' format name.
                m_DispInfo = "[WINDOWED] " & Target.ClientSize.Width.ToString() & "x" & Target.ClientSize.Height.ToString() & " " & pp.BackBufferFormat.ToString()
                m_Eye = eye1
                m_Focus = focus1
                ' Eye and focus must be stored before this call and before InitializeAngles,
                ' because both read them.
                m_Camera = GetCameraVector()
                m_AperAngle = ApertureAngle1
                m_MinFarDistanceLimit = MinFarDistanceLimit
                m_MaxNearDistanceLimit = MaxNearDistanceLimit
                m_OrthoView = orthoview1
                ' One mid-gray material whose ambient, diffuse and specular parts are equal.
                MainMaterial = New Material()
                MainMaterial.Ambient = Color.FromArgb(255, 128, 128, 128)
                MainMaterial.Diffuse = Color.FromArgb(255, 128, 128, 128)
                MainMaterial.Specular = Color.FromArgb(255, 128, 128, 128)
                MainLights = New List(Of cDXLight)

                Dim light1 As New cDXLight()
                ' Direction from the eye toward the focus, taken as the negated eye-minus-focus
                ' offset; its length is read before normalizing. Example: eye (0,0,10) and focus
                ' at the origin give (0,0,-10), lightDist 100 and the unit direction (0,0,-1).
                Dim lightDir As New Vector3(-(m_Eye.X - m_Focus.X), -(m_Eye.Y - m_Focus.Y), -(m_Eye.Z - m_Focus.Z))
                Dim lightDist As Single = lightDir.Length() * 10.0F
                lightDir.Normalize()
                light1.Enabled = True
                light1.LightType = LightType.Directional
                ' Orthographic view 3 dims both directional lights to a dark gray of 16; every
                ' other value uses full white.
                If m_OrthoView = 3 Then
                    light1.Ambient = Color.FromArgb(255, 16, 16, 16)
                    light1.Diffuse = Color.FromArgb(255, 16, 16, 16)
                    light1.Specular = Color.FromArgb(255, 16, 16, 16)
                    light1.Direction = lightDir
                Else
                    light1.Ambient = Color.FromArgb(255, 255, 255, 255)
                    light1.Diffuse = Color.FromArgb(255, 255, 255, 255)
                    light1.Specular = Color.FromArgb(255, 255, 255, 255)
                    light1.Direction = lightDir
                End If
                MainLights.Add(light1)

                Dim light2 As New cDXLight()
                ' The second directional light mirrors the first in X and Y but keeps Z. A first
                ' direction of (-1,0,0) gives (1,0,0), while (0,0,-1) stays unchanged.
                Dim lightDir2 As New Vector3(-lightDir.X, -lightDir.Y, lightDir.Z)
                lightDir2.Normalize()
                light2.Enabled = True
                light2.LightType = LightType.Directional
                If m_OrthoView = 3 Then
                    light2.Ambient = Color.FromArgb(255, 16, 16, 16)
                    light2.Diffuse = Color.FromArgb(255, 16, 16, 16)
                    light2.Specular = Color.FromArgb(255, 16, 16, 16)
                    light2.Direction = lightDir2
                Else
                    light2.Ambient = Color.FromArgb(255, 255, 255, 255)
                    light2.Diffuse = Color.FromArgb(255, 255, 255, 255)
                    light2.Specular = Color.FromArgb(255, 255, 255, 255)
                    light2.Direction = lightDir2
                End If
                MainLights.Add(light2)

                Dim light3 As New cDXLight()
                light3.Enabled = True
                light3.LightType = LightType.Point
                light3.Diffuse = Color.FromArgb(255, 228, 228, 228)
                light3.Specular = Color.FromArgb(255, 228, 228, 228)
                light3.Ambient = Color.FromArgb(255, 228, 228, 228)
                light3.Position = New Vector3(m_Eye.X, m_Eye.Y, m_Eye.Z)
                ' The range starts at twice the structure diagonal but is raised to at least 1.1
                ' times lightDist. With lightDist 100 and a diagonal of 40, the range becomes 110
                ' instead of 80.
                light3.Range = CSng(m_StructureSize.GetDiagonal() * 2.0)
                light3.InnerConeAngle = 0.5F
                light3.OuterConeAngle = 1.0F
                light3.Falloff = 1.0F
                light3.Attenuation0 = 1.0F
                If light3.Range < lightDist * 1.1 Then
                    light3.Range = CSng(lightDist * 1.1)
                End If
                MainLights.Add(light3)

                Dim light4 As New cDXLight()
                light4.Enabled = True
                light4.LightType = LightType.Point
                light4.Diffuse = Color.FromArgb(255, 255, 255, 255)
                light4.Specular = Color.FromArgb(255, 255, 255, 255)
                light4.Ambient = Color.FromArgb(255, 255, 255, 255)
                ' The fourth light sits at the eye mirrored in X and Y. Its range starts at one
                ' diagonal instead of two, with the same floor of 1.1 times lightDist.
                light4.Position = New Vector3(-m_Eye.X, -m_Eye.Y, m_Eye.Z)
                light4.Range = CSng(m_StructureSize.GetDiagonal())
                light4.InnerConeAngle = 0.5F
                light4.OuterConeAngle = 1.0F
                light4.Falloff = 1.0F
                light4.Attenuation0 = 1.0F
                If light4.Range < lightDist * 1.1 Then
                    light4.Range = CSng(lightDist * 1.1)
                End If
                MainLights.Add(light4)

                AddLightBetweenEyeAndFocus = True
                ' Computes m_CameraDistance and the plan and elevation angles from the eye and
                ' focus stored above.
                InitializeAngles()
                rTarget2 = Target
                ' initializeDevice produces m_D3DDev, which must exist before the fonts and the
                ' mesh store below are built on it.
                initializeDevice(Target, pp)
                ' iFontSize is reused for three fonts in turn: DXFontHeight for the regular Arial
                ' text font, FontSizeForSnapAndDrafting for the bold font in DXFontName, then 30
                ' for the Wingdings symbols. It keeps the value 30 afterwards.
                iFontSize = DXFontHeight
                fntOut = New Microsoft.DirectX.Direct3D.Font(m_D3DDev, New System.Drawing.Font("Arial", iFontSize, System.Drawing.FontStyle.Regular))
                iFontSize = FontSizeForSnapAndDrafting
                sfntOut = New Microsoft.DirectX.Direct3D.Font(m_D3DDev, New System.Drawing.Font(DXFontName, iFontSize, System.Drawing.FontStyle.Bold))
                iFontSize = 30.0F
                fntSymbol = New Microsoft.DirectX.Direct3D.Font(m_D3DDev, New System.Drawing.Font("Wingdings", iFontSize, System.Drawing.FontStyle.Bold))
                m_meshes = New DX3dMeshes(m_D3DDev)
                m_GraphicsObjects = New cGraphicsModelCollection()
                m_BackGroundColor = Color.White
                m_Enabled = True
                ' Keeps the present parameters that were used to create the device.
                m_PresentParameters = pp
                SnapModel = New cDXSnapModel()
                Shader1 = Nothing
                m_Shader1Active = False
            Catch ex As Exception
                ' Any exception inside the Try, including one from device creation, is replaced by
                ' this generic exception, so callers see only its message.
                m_InitOkay = False
                Throw New System.Exception("Could not initialize graphics engine")
            End Try
        End Sub

        ''' <summary>
        ''' Derives the camera distance and the plan and elevation angles from eye and focus. dx, dy
        ''' and dz come from eye minus focus only when no user plane is active; otherwise they keep
        ''' their default of zero. Example: eye (3,4,12) with focus at the origin gives dist 13 and
        ''' horizDist 5, and the elevation then comes from CalCulateAngle2(12, 5). The function
        ''' always returns True.
        ''' </summary>
        Private Function InitializeAngles() As Boolean
            Dim eyePos As Vector3 = EyePosition
            Dim focusPos As Vector3 = FocusPosition
            Dim dist As Double = Sqrt((eyePos.X - focusPos.X) ^ 2 + (eyePos.Y - focusPos.Y) ^ 2 + (eyePos.Z - focusPos.Z) ^ 2)
            m_CameraDistance = dist
            Dim planAngle As Double
            Dim elevAngle As Double
            Dim dx As Double
            Dim dy As Double
            Dim dz As Double
            If Not IsUserPlaneActive Then
                dx = eyePos.X - focusPos.X
                dy = eyePos.Y - focusPos.Y
                dz = eyePos.Z - focusPos.Z
            End If
            Dim horizDist As Double = Sqrt(dx ^ 2 + dy ^ 2)
            elevAngle = 0
            Try
                elevAngle = Acos(dz / dist)
            Catch ex As Exception
            End Try
            ' The plan angle comes from the horizontal offsets, and the elevation from the
            ' vertical offset measured against the horizontal distance.
            planAngle = CalCulateAngle2(dx, dy)
            elevAngle = CalCulateAngle2(dz, horizDist)
            m_PlanAngle = planAngle
            m_ElevAngle = elevAngle
            Return True
        End Function

        ''' <summary>
        ''' Puts back the snapshot taken by StorePreviousValues: eye, focus, DX, DY, and zoom
        ''' height, width and factor. The camera vector and the angles are not touched, so anything
        ''' that depends on them must be recomputed after restoring.
        ''' </summary>
        Private Sub RestorePreviousValues()
            m_Eye = m_DXPreviousEye
            m_Focus = m_DXPreviousFocus
            m_DX = m_DXPreviousCurrentDX
            m_DY = m_DXPreviousCurrentDY
            m_ZoomHeight = m_DXPreviousHeight
            m_ZoomWidth = m_DXPreviousWidth
            m_ZoomFactor = m_DXPreviousZoomFactor
        End Sub

        ''' <summary>
        ''' Copies the current view values into the m_DXPrevious fields and overwrites any earlier
        ''' snapshot; there is a single slot, not a stack.
        ''' </summary>
        Private Sub StorePreviousValues()
            m_DXPreviousEye = m_Eye
            m_DXPreviousFocus = m_Focus
            m_DXPreviousCurrentDX = m_DX
            m_DXPreviousCurrentDY = m_DY
            m_DXPreviousHeight = m_ZoomHeight
            m_DXPreviousWidth = m_ZoomWidth
            m_DXPreviousZoomFactor = m_ZoomFactor
        End Sub

        ''' <summary>
        ''' Exports the stored snapshot, not the live view, as an sDXSettings value, so it can be
        ''' handed to another instance.
        ''' </summary>
        Public Function GetPreviousValues() As sDXSettings
            Return New sDXSettings With {
                .m_DXPreviousEye = m_DXPreviousEye,
                .m_DXPreviousFocus = m_DXPreviousFocus,
                .m_DXPreviousCurrentDX = m_DXPreviousCurrentDX,
                .m_DXPreviousCurrentDY = m_DXPreviousCurrentDY,
                .m_DXPreviousHeight = m_DXPreviousHeight,
                .m_DXPreviousWidth = m_DXPreviousWidth,
                .m_DXPreviousZoomFactor = m_DXPreviousZoomFactor}
        End Function

        ''' <summary>
        ''' Imports a snapshot into the m_DXPrevious fields only; the live view changes only when
        ''' RestorePreviousValues runs afterwards.
        ''' </summary>
        Public Sub SetPreviousValues(ByVal inSetting As sDXSettings)
            m_DXPreviousEye = inSetting.m_DXPreviousEye
            m_DXPreviousFocus = inSetting.m_DXPreviousFocus
            m_DXPreviousCurrentDX = inSetting.m_DXPreviousCurrentDX
            m_DXPreviousCurrentDY = inSetting.m_DXPreviousCurrentDY
            m_DXPreviousHeight = inSetting.m_DXPreviousHeight
            m_DXPreviousWidth = inSetting.m_DXPreviousWidth
            m_DXPreviousZoomFactor = inSetting.m_DXPreviousZoomFactor
        End Sub

        ''' <summary>
        ''' Resources are freed only when disposing is True and only on the first call.
        ''' disposedValue is set in every case, so any later call does nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                    DisposeAll()
                End If
            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' SuppressFinalize follows the cleanup because the resources have already been
            ' released explicitly.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Releases the render targets, effect, sprite, mesh, quad, saved back and depth surfaces
        ''' and the shaders, then the model collection, then everything in ReleaseMemory, including
        ''' the device. Because it is public, a direct call bypasses the disposedValue guard in
        ''' Dispose.
        ''' </summary>
        Public Sub DisposeAll()
            If target1 IsNot Nothing Then
                target1.Dispose()
            End If
            If target2 IsNot Nothing Then
                target2.Dispose()
            End If
            If target3 IsNot Nothing Then
                target3.Dispose()
            End If
            If TargetZ IsNot Nothing Then
                TargetZ.Dispose()
            End If
            If myEffect IsNot Nothing Then
                myEffect.Dispose()
            End If
            If TSprite IsNot Nothing Then
                TSprite.Dispose()
                TSprite = Nothing
            End If
            If MeshH IsNot Nothing Then
                MeshH.Dispose()
            End If
            If quad IsNot Nothing Then
                quad.Dispose()
            End If
            If oldBackBuffer IsNot Nothing Then
                oldBackBuffer.Dispose()
            End If
            If oldDepthBuffer IsNot Nothing Then
                oldDepthBuffer.Dispose()
            End If
            If Shader1 IsNot Nothing Then
                Shader1.Dispose()
            End If
            If Shader2 IsNot Nothing Then
                Shader2.Dispose()
            End If
            m_GraphicsObjects.Dispose()
            ReleaseMemory()
            ' Forces a full collection and waits for pending finalizers, so memory from the
            ' released objects is reclaimed before the call returns.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Sub

        ''' <summary>
        ''' Frees the per-structure vertex data and every device resource held in fields. Each
        ''' emptied array is left as a one-element array rather than Nothing.
        ''' </summary>
        Private Sub ReleaseMemory()
            Dim i As Integer
            If vbRebarTriangle IsNot Nothing Then
                ' These loops dispose elements from index 1 upward; element 0 is not disposed.
                For i = 1 To UBound(vbRebarTriangle, 1)
                    vbRebarTriangle(i).Dispose()
                Next
                vbRebarTriangle = Nothing
            End If
            If vbTendonTriangle IsNot Nothing Then
                For i = 1 To UBound(vbTendonTriangle, 1)
                    vbTendonTriangle(i).Dispose()
                Next
                vbTendonTriangle = Nothing
            End If
            ' Recreating the arrays with one element lets later code call UBound on them without a
            ' Nothing check.
            ReDim vbRebarTriangle(0)
            ReDim vbTendonTriangle(0)
            ReDim myConcVertex(0)
            ReDim myConcNorms(0)
            ReDim myConcColors(0)
            ReDim myTendVertex(0)
            ReDim myTendNorms(0)
            ReDim myTendColors(0)
            ReDim Rebar(0)
            ReDim NumberRebarPoints(0)
            ReDim NumberRebarTriangles(0)
            ReDim RebarPolyPoints(0)
            ReDim Tendon(0)
            ReDim NumberTendonPoints(0)
            ReDim NumberTendonTriangles(0)
            ReDim TendonPolyPoints(0)
            ' Everything inside this Try is released in order. Any exception stops the sequence
            ' and is discarded, so the resources after the failing one stay held.
            Try
                If m_D3DDev IsNot Nothing Then
                    m_D3DDev.Dispose()
                    m_D3DDev = Nothing
                End If
                If vbCubeG IsNot Nothing Then
                    vbCubeG.Dispose()
                    vbCubeG = Nothing
                End If
                If vbCubeSnap IsNot Nothing Then
                    vbCubeSnap.Dispose()
                    vbCubeSnap = Nothing
                End If
                If vbCubeSelection IsNot Nothing Then
                    vbCubeSelection.Dispose()
                    vbCubeSelection = Nothing
                End If
                If vbTempLines IsNot Nothing Then
                    vbTempLines.Dispose()
                    vbTempLines = Nothing
                End If
                If vbAxesLines IsNot Nothing Then
                    vbAxesLines.Dispose()
                    vbAxesLines = Nothing
                End If
                If vbTempTriangles IsNot Nothing Then
                    vbTempTriangles.Dispose()
                    vbTempTriangles = Nothing
                End If
                If vbCubeHandle IsNot Nothing Then
                    vbCubeHandle.Dispose()
                    vbCubeHandle = Nothing
                End If
                If vbACubeHandle IsNot Nothing Then
                    vbACubeHandle.Dispose()
                    vbACubeHandle = Nothing
                End If
                If vbMenu IsNot Nothing Then
                    vbMenu.Dispose()
                    vbMenu = Nothing
                End If
                If vbLine IsNot Nothing Then
                    vbLine.Dispose()
                    vbLine = Nothing
                End If
                If vbLegendLine IsNot Nothing Then
                    vbLegendLine.Dispose()
                    vbLegendLine = Nothing
                End If
                If vbLegendTriangle IsNot Nothing Then
                    vbLegendTriangle.Dispose()
                    vbLegendTriangle = Nothing
                End If
                If vbRebarLine IsNot Nothing Then
                    vbRebarLine.Dispose()
                    vbRebarLine = Nothing
                End If
                If vbTransparent IsNot Nothing Then
                    vbTransparent.Dispose()
                    vbTransparent = Nothing
                End If
                If vbCube IsNot Nothing Then
                    vbCube.Dispose()
                    vbCube = Nothing
                End If
                If vbSAFEHorizonLine IsNot Nothing Then
                    vbSAFEHorizonLine.Dispose()
                    vbSAFEHorizonLine = Nothing
                End If
                If vbSAFETriangle IsNot Nothing Then
                    vbSAFETriangle.Dispose()
                    vbSAFETriangle = Nothing
                End If
                If vbSAFETriangleTendons IsNot Nothing Then
                    vbSAFETriangleTendons.Dispose()
                    vbSAFETriangleTendons = Nothing
                End If
                If vbSAFETriangleSlabRebars IsNot Nothing Then
                    vbSAFETriangleSlabRebars.Dispose()
                    vbSAFETriangleSlabRebars = Nothing
                End If
                If vbSAFETriangleFloor IsNot Nothing Then
                    vbSAFETriangleFloor.Dispose()
                    vbSAFETriangleFloor = Nothing
                End If
                If vbSAFETriangleReverse IsNot Nothing Then
                    vbSAFETriangleReverse.Dispose()
                    vbSAFETriangleReverse = Nothing
                End If
                If myConcSurface IsNot Nothing Then
                    myConcSurface.Dispose()
                    myConcSurface = Nothing
                End If
                If myTendSurface IsNot Nothing Then
                    myTendSurface.Dispose()
                    myTendSurface = Nothing
                End If
                If fntOut IsNot Nothing Then
                    fntOut.Dispose()
                    fntOut = Nothing
                End If
                If fntSymbol IsNot Nothing Then
                    fntSymbol.Dispose()
                    fntSymbol = Nothing
                End If
                ' Each font is disposed and its slot set to Nothing, but the list keeps its
                ' length.
                If mSymbolFonts IsNot Nothing Then
                    For fontIndex As Integer = 0 To mSymbolFonts.Count - 1
                        If mSymbolFonts(fontIndex) IsNot Nothing Then
                            mSymbolFonts(fontIndex).Dispose()
                            mSymbolFonts(fontIndex) = Nothing
                        End If
                    Next
                End If
                If sfntOut IsNot Nothing Then
                    sfntOut.Dispose()
                    sfntOut = Nothing
                End If
                If texCube1 IsNot Nothing Then
                    texCube1.Dispose()
                    texCube1 = Nothing
                End If
                If texCube2 IsNot Nothing Then
                    texCube2.Dispose()
                    texCube2 = Nothing
                End If
                If texRebar IsNot Nothing Then
                    texRebar.Dispose()
                    texRebar = Nothing
                End If
                If texConcrete IsNot Nothing Then
                    texConcrete.Dispose()
                    texConcrete = Nothing
                End If
                If texSteel IsNot Nothing Then
                    texSteel.Dispose()
                    texSteel = Nothing
                End If
                If texUserRebar IsNot Nothing Then
                    texUserRebar.Dispose()
                    texUserRebar = Nothing
                End If
                If texMenu IsNot Nothing Then
                    texMenu.Dispose()
                    texMenu = Nothing
                End If
                ' shadowVolume is disposed but the field keeps its reference, unlike the fields
                ' around it.
                If shadowVolume IsNot Nothing Then
                    shadowVolume.Dispose()
                End If
                If squareVertexBuffer IsNot Nothing Then
                    squareVertexBuffer.Dispose()
                    squareVertexBuffer = Nothing
                End If
                If airplane IsNot Nothing Then
                    airplane.Dispose()
                    airplane = Nothing
                End If
                If msh IsNot Nothing Then
                    msh.Dispose()
                    msh = Nothing
                End If
                If m_meshes IsNot Nothing Then
                    ' Each mesh in the store's Data list is disposed, then the list is cleared and
                    ' the store reference dropped.
                    For Each oneMesh As Mesh In m_meshes.Data
                        oneMesh.Dispose()
                    Next
                    m_meshes.Data.Clear()
                    m_meshes = Nothing
                End If
                SnapModel = Nothing
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Presents the back buffer. After a lost device one Present is skipped: the call clears
        ''' deviceLost and returns, so the next call tries Present again. A DeviceLostException from
        ''' Present sets deviceLost, which IsDeviceLost reports to callers.
        ''' </summary>
        Private Sub PresentDevice()
            If deviceLost Then
                deviceLost = False
                Return
            End If
            Try
                m_D3DDev.Present()
            Catch ex As DeviceLostException
                deviceLost = True
            End Try
        End Sub

    End Class

End Namespace
