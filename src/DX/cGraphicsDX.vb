' Sets up and holds the state of a Managed DirectX (Direct3D) renderer for a structural model. It
' covers the device, vertex buffers, textures, fonts, camera, zoom, snap and selection data.
' initializeDevice is the entry point: it picks a depth-stencil format, chooses creation flags
' from the adapter caps and creates the device. It then sets render and texture states, loads
' textures and geometry, and builds the projection and view matrices through
' InitializeProjectMatrix. The matrices depend on the camera fields and StructureSize, so these
' must be set beforehand. The shader and effect toggles need the device to exist first; the
' properties just store values for other code to read.
Imports ZENLELIX.ZENLELIXCommon
Imports System.Drawing
Imports System.Math
Imports System.Collections.Generic
Imports Microsoft.DirectX


Namespace DX
<ZENLELIXCommon.cClassIDAttribute("50488968-FE01-4686-9AC0-EBE6E660ABF6")>
Partial Public Class cGraphicsDX
	Implements IDisposable

    Public Const MaxColors As Integer = 24 'maximum number of colors

    ''' <summary>
    ''' Created by initializeDevice, and every buffer, shader and effect in this class is built from
    ''' this instance, so the shader and effect toggles must not switch on before it exists.
    ''' WithEvents lets the class handle the device's events.
    ''' </summary>
    Public WithEvents m_D3DDev As Microsoft.DirectX.Direct3D.Device
    Dim m_D3DHelp As Microsoft.DirectX.Direct3D.D3DX
    Dim matCube1, matCube2 As Microsoft.DirectX.Matrix
    Dim matView As Microsoft.DirectX.Matrix
    Dim matProj As Microsoft.DirectX.Matrix
    Dim texCube1, texCube2 As Microsoft.DirectX.Direct3D.Texture
    Dim texRebar, texConcrete, texSteel, texUserRebar, texMenu As Microsoft.DirectX.Direct3D.Texture
    Dim vbCubeG, vbCubeSelection, vbCubeSnap, vbCubeHandle, vbACubeHandle As Microsoft.DirectX.Direct3D.VertexBuffer
    Dim vbTempLines, vbTempTriangles, vbAxesLines As Microsoft.DirectX.Direct3D.VertexBuffer
    Dim vbMenu As Microsoft.DirectX.Direct3D.VertexBuffer

    Dim vbLine As Microsoft.DirectX.Direct3D.VertexBuffer
    Dim vbLegendLine As Microsoft.DirectX.Direct3D.VertexBuffer
    Dim vbLegendTriangle As Microsoft.DirectX.Direct3D.VertexBuffer

    Dim vbRebarLine As Microsoft.DirectX.Direct3D.VertexBuffer
    Dim vbRebarTriangle As Microsoft.DirectX.Direct3D.VertexBuffer()      'for displaying selected rebar when user clicks on control area lines
    Dim vbTendonTriangle As Microsoft.DirectX.Direct3D.VertexBuffer()      'for displaying selected rebar when user clicks on control area lines
    Dim vbTransparent As Microsoft.DirectX.Direct3D.VertexBuffer    'transparent effect.
    Dim vbCube As Microsoft.DirectX.Direct3D.VertexBuffer

    'vertexbuffers for snap
    Public vbSAFEHorizonLine As Microsoft.DirectX.Direct3D.VertexBuffer
    Public NumberSafeHorizonLines As Integer
    Public vbSAFETriangleFloor As Microsoft.DirectX.Direct3D.VertexBuffer
    Public vbSAFETriangleTendons As Microsoft.DirectX.Direct3D.VertexBuffer
    Public vbSAFETriangleSlabRebars As Microsoft.DirectX.Direct3D.VertexBuffer
    Public vbSAFETriangle As Microsoft.DirectX.Direct3D.VertexBuffer
    Public vbSAFETriangleReverse As Microsoft.DirectX.Direct3D.VertexBuffer
    Public NumberSafeTriangles As Integer
    Public NumberSafeTendonTriangles As Integer
    Public NumberSafeFloorTriangles As Integer
    Public NumberSafeSlabRebarTriangles As Integer

    'Vertex buffers to draw concrete surface.
    Dim myConcSurface As Microsoft.DirectX.Direct3D.VertexBuffer
    Dim myConcTrianglesNumber As Integer
    Dim myConcVertex As Microsoft.DirectX.Vector3()
    Dim myConcNorms As Microsoft.DirectX.Vector3()
    Dim myConcColors As Integer()

    'Vertex buffers to draw tendon surface.
    Dim myTendSurface As Microsoft.DirectX.Direct3D.VertexBuffer
    Dim myTendTrianglesNumber As Integer
    Dim myTendVertex As Microsoft.DirectX.Vector3()
    Dim myTendNorms As Microsoft.DirectX.Vector3()
    Dim myTendColors As Integer()

    Dim Rebar As modStrRebar.strDXRebar()
    Dim NumberRebarPoints As Integer()
    Dim NumberRebarTriangles As Integer()
    Dim RebarPolyPoints As Microsoft.DirectX.Vector3()

    Dim Tendon As modStrRebar.strDXRebar()
    Dim NumberTendonPoints As Integer()
    Dim NumberTendonTriangles As Integer()
    Dim TendonPolyPoints As Microsoft.DirectX.Vector3()

    ' Fonts we are going to use
    Dim fntOut As Microsoft.DirectX.Direct3D.Font
    Dim sfntOut As Microsoft.DirectX.Direct3D.Font

    Dim FontSizeForSnapAndDrafting As Single

    Dim DXFontHeight As Single
    Dim DXFontName As String

    Dim mSymbolStyles As System.Collections.Generic.List(Of cSymbolStyle)
    Dim mSymbolFonts As System.Collections.Generic.List(Of Microsoft.DirectX.Direct3D.Font)

    Private fntSymbol As Microsoft.DirectX.Direct3D.Font

    ''' <summary>
    ''' Set to Environment.TickCount (milliseconds) at the end of a successful device setup, so it
    ''' is the baseline for any later frame timing.
    ''' </summary>
    Dim lastFrameUpdate As Integer

    ' scene state
    Dim cube1Angle As Single, cube2Angle As Single
    Private Const cube1Speed As Single = 50.0F
    Private Const cube2Speed As Single = 75.0F
    Private Const cube1Size As Single = 2.0F
    Private Const cube2Size As Single = 4.0F


    ''' <summary>
    ''' Set True in initializeDevice before the shadow and post-effect steps run, so a failure in
    ''' those later steps still lands in the Catch, which sets it back to False.
    ''' </summary>
    Dim m_InitOkay As Boolean
    Dim m_LastFPSCheck As Integer
    Private Const m_FPSProfileSpeed As Integer = 200   'Number of ms between frames
    Dim m_CurrCnt As Integer, m_FrameRate As Integer
    Dim m_DevInfo As String, m_DispInfo As String
    ''' <summary>
    ''' Copied from m_OrthoView each time initializeDevice starts, so it records the view the device
    ''' was last built for.
    ''' </summary>
    Public m_PreviousOrthoView As Integer

    Dim m_RenderWireframe As Boolean
    Dim m_RenderTextures As Boolean

    Dim m_BackFaceCulling As Boolean
    Dim m_DrawFPS As Boolean
    Dim m_ShowFrameRate As Boolean

    Dim m_Eye As Microsoft.DirectX.Vector3
    Dim m_Focus As Microsoft.DirectX.Vector3
    Dim m_Camera As Vector3
    ''' <summary>
    ''' A value of zero forces the orthographic branch in InitializeProjectMatrix even when the view
    ''' is not ISO or ISO2.
    ''' </summary>
    Dim m_AperAngle As Double
    Dim m_MinFarDistanceLimit As Double
    Dim m_MaxNearDistanceLimit As Double
    Dim m_DX As Single
    Dim m_DY As Single
    Dim m_ZoomWidth As Single
    Dim m_ZoomHeight As Single
    ''' <summary>
    ''' World units per pixel of the target control, computed from the projection extents. The zoom
    ''' width and height above are the control size multiplied by this factor.
    ''' </summary>
    Dim m_ZoomFactor As Single
    ''' <summary>
    ''' Compared against eOrtho.ISO, eOrtho.ISO2 and zero. These choose the ambient light level in
    ''' initializeDevice and the projection branch in InitializeProjectMatrix.
    ''' </summary>
    Dim m_OrthoView As Integer

    Dim IsUserPlaneActive As Boolean   'must be false if the oriantation of user plane view is not equal to plan/elev/screen.
    Dim IsUserPlaneWithAxes As Boolean


    Dim m_UseAntiAliasing As Boolean
    Dim m_PlanAngle As Double
    Dim m_ElevAngle As Double
    Dim m_CameraDistance As Double
    ''' <summary>
    ''' When True, initializeDevice requires a D24S8 depth-stencil format, skips the alpha-blend
    ''' setup, creates the four-vertex square buffer and turns on linear vertex fog.
    ''' </summary>
    Dim DoVolumeShadowMap As Boolean
    ''' <summary>
    ''' Textures are loaded at device setup only if at least one of the concrete, rebar or tendon
    ''' texture flags is True.
    ''' </summary>
    Dim DxShowConcreteTexture As Boolean
    Dim DXShowConcreteMetallicTexture As Boolean
    Dim DxShowRebarTexture As Boolean
    Dim DxShowTendonTexture As Boolean
    Dim DXShowRebarMetallicTexture As Boolean

    Dim DXEdgeDetection As Boolean

    Dim ModelDatum As Double
    Dim DxStereoScene As Boolean

    ''' <summary>
    ''' InitializeProjectMatrix reads this form's width when the view is zero and all extents are
    ''' nonzero, so it must be assigned before that call.
    ''' </summary>
    Dim rTarget As Form
    Dim rTarget2 As PictureBox

    Dim bWindowed As Boolean
    Dim iFontSize As Single

    'Additions
    Dim TSprite As Microsoft.DirectX.Direct3D.Sprite
    Dim matw As Microsoft.DirectX.Matrix
    Dim matv As Microsoft.DirectX.Matrix
    Dim matp As Microsoft.DirectX.Matrix
    Dim shadowVolume As cShadowVolume
    ''' <summary>
    ''' Four-vertex buffer in the TransformedColored layout, created in the Default pool only when
    ''' DoVolumeShadowMap is on, and rebuilt if it has been disposed.
    ''' </summary>
    Dim squareVertexBuffer As Microsoft.DirectX.Direct3D.VertexBuffer
    Dim airplane As cGraphicsMesh
    ''' <summary>
    ''' Supplies the fog colour set on the device when the volume-shadow path enables fog.
    ''' </summary>
    Private fogColor As System.Drawing.Color

    Public TendonStartPointIndex As Integer
    Public TendonEndPointIndex As Integer

    Dim m_LengthFactor As Double


    Dim m_DXPreviousEye As Vector3
    Dim m_DXPreviousFocus As Vector3
    Dim m_DXPreviousCurrentDX As Single
    Dim m_DXPreviousCurrentDY As Single
    Dim m_DXPreviousHeight As Single
    Dim m_DXPreviousWidth As Single
    Dim m_DXPreviousZoomFactor As Single

    Dim m_StructureSize As StrStructureSize

    Public MainMaterial As Direct3D.Material
    Public MainLights As List(Of cDXLight)
    Dim deviceSetting As Microsoft.DirectX.Direct3D.PresentParameters

    ''' <summary>
    ''' Holds the result of InitializeDevicePostEffect. That call runs only when multisampling was
    ''' not chosen; otherwise this is forced to False.
    ''' </summary>
    Dim PixelShaderSupported As Boolean

    Dim MeshH As Direct3D.Mesh
    Dim quad As Direct3D.Mesh
    Dim target1 As Direct3D.Texture
    Dim target2 As Direct3D.Texture
    Dim target3 As Direct3D.Texture
    Dim TargetZ As Direct3D.Surface
    Dim myEffect As Direct3D.Effect
    Dim h_transformH As Direct3D.EffectHandle
    Dim h_worldH As Direct3D.EffectHandle
    Dim h_cameraH As Direct3D.EffectHandle
    Dim h_distanceH As Direct3D.EffectHandle
    Dim h_texture1H As Direct3D.EffectHandle
    Dim h_texture2H As Direct3D.EffectHandle


    Dim myEffect2 As Direct3D.Effect
    Dim h_transformH2 As Direct3D.EffectHandle
    Dim h_worldH2 As Direct3D.EffectHandle
    Dim h_lightDirectionH2 As Direct3D.EffectHandle
    Dim h_viewDirectionH2 As Direct3D.EffectHandle


    Dim oldViewport As Direct3D.Viewport
    Dim myViewport As Direct3D.Viewport
    Dim oldBackBuffer As Direct3D.Surface
    Dim oldDepthBuffer As Direct3D.Surface
    Dim technique As Direct3D.EffectHandle
    Dim technique2 As Direct3D.EffectHandle
    ''' <summary>
    ''' Cleared at the end of a successful initializeDevice.
    ''' </summary>
    Dim deviceLost As Boolean

    Public msh As Microsoft.DirectX.Direct3D.Mesh

    Dim m_meshes As DX3dMeshes

    Dim m_GraphicsObjects As cGraphicsModelCollection

    Dim m_MouseHoverEnabled As Boolean
    Dim m_DXDrawingIn3D As Boolean
    Dim m_ClickCount As Integer
    Dim m_ToolIsDrawing As Boolean
    Dim m_ToolDrawingMouseMoviung As Boolean
    Dim m_ClickCountForOneEdge As Integer


    Dim m_BackGroundColor As Color
    Dim m_Enabled As Boolean
    Dim m_PresentParameters As Direct3D.PresentParameters
    Dim m_MouseHoverModelIndex As Integer

    Dim Shader1 As cVertexShader1
    Dim m_Shader1Active As Boolean
    Dim m_Shader1Color As Vector4
    Dim Shader2 As cVertexShader2
    Dim m_Shader2Active As Boolean
    Dim m_Shader2Color As Vector4

    Dim Effect1 As cEffect1
    Dim m_Effect1Active As Boolean
    Dim m_Effect1PassActive As Boolean

    Dim CalculateVMatrixForFullZoom() As Boolean

    Public SnapModel As cDXSnapModel
    Dim m_SnapisOn As Boolean
    Dim m_SnapEdgeIndex As Integer
    Dim m_SnapPtIndex As Integer
    Dim m_SnapStyleIndex As Integer
    Dim m_SnapRelativeDistance As Double
    Dim m_ShowSnap As Boolean

    Dim DrawWin As Boolean
    Dim WinX1 As Single
    Dim WinX2 As Single
    Dim WinY1 As Single
    Dim WinY2 As Single
    Dim WinClr As Integer

    Dim m_Elevation As Double
    Public DXSnapLines As Double(,)
    Public DXNumberSnapLines As Integer
    Public DXNumberSnapTexts As Integer
    Public DXSnapTexts As String()
    Public DXSnapTextsCoord As Double(,)

    Public DXBlinkerLines As Double(,)
    Public DXNumberBlinkerLines As Integer

    Public DXSelectionLines As Double(,)
    Public DXNumberSelectionLines As Integer

    Dim m_ShowScreenAxes As Boolean

    Dim _AddLightBetweenEyeAndFocus As Boolean

    Dim _DrawLineSelection As Boolean
    Dim _DrawPolyLineSelection As Boolean
    Dim _DrawPolygonSelection As Boolean
    Dim _MouseDownList As List(Of Point)

#Region " IDisposable Support "
    Private disposedValue As Boolean          ' To detect redundant calls

    Dim AxesCenter As Vector3
    Dim AxesCenterX As Vector3
    Dim AxesCenterZ As Vector3
    Dim AxesCenterY As Vector3

    'temp lines.. these lines do not save into database, used a
    'graphiscs to create and later convert it to elements.
    Dim DXTempLines As Double(,)
    Dim DXNumberTempLines As Integer
    Dim DXNumberTempTexts As Integer
    Dim DXTempTexts As String()
    Dim DXTempTextsCoord As Double(,)

    Dim DXTempTriangles As Double(,)
    Dim DXNumberTempTriangles As Integer
#End Region
#Region " Graphics Initialization"

    ''' <summary>
    ''' Toggles the first vertex shader on and off. The shader object is created only on the first
    ''' switch-on and kept afterwards, so turning it off only clears the flag. For example, calls
    ''' one, two and three give on (shader created), off, then on again with the same shader.
    ''' </summary>
    Sub InitilizeShader1()

        If m_Shader1Active = False Then
            m_Shader1Active = True
            If Shader1 Is Nothing Then
                Shader1 = New cVertexShader1(m_D3DDev)
            End If
        Else
            m_Shader1Active = False
        End If

    End Sub

    ''' <summary>
    ''' Same toggle pattern as InitilizeShader1, for the second vertex shader: created lazily once
    ''' from m_D3DDev and reused on every later switch-on.
    ''' </summary>
    Sub InitilizeShader2()

        If m_Shader2Active = False Then
            m_Shader2Active = True
            If Shader2 Is Nothing Then
                Shader2 = New cVertexShader2(m_D3DDev)
            End If
        Else
            m_Shader2Active = False
        End If

    End Sub

    ''' <summary>
    ''' Same toggle pattern for the effect object: the first activation builds it from m_D3DDev, and
    ''' deactivating leaves the instance alive for reuse.
    ''' </summary>
    Sub InitilizeEffect1()
        If m_Effect1Active = False Then
            m_Effect1Active = True
            If Effect1 Is Nothing Then
                Effect1 = New cEffect1(m_D3DDev)
            End If
        Else
            m_Effect1Active = False
        End If

    End Sub

    ''' <summary>
    ''' Builds the Direct3D device on Target. win is passed ByRef and gets its depth-stencil fields
    ''' written here, so the caller's copy reflects the chosen format. Any failure leaves m_InitOkay
    ''' False and surfaces as one generic exception.
    ''' </summary>
    Private Sub initializeDevice(ByVal Target As System.Windows.Forms.Control, ByRef win As Direct3D.PresentParameters)
        ' Reset Tendon control points
        TendonStartPointIndex = 0
        TendonEndPointIndex = 0

        m_PreviousOrthoView = m_OrthoView


        Dim caps As Direct3D.Caps
        Dim createFlags As Direct3D.CreateFlags

        Try
            ' Shadow volumes need a stencil buffer, so D24S8 is the only format accepted here. If
            ' it is not supported, the Throw is caught below and replaced with the generic
            ' message.
            If DoVolumeShadowMap Then
                If Not Direct3D.Manager.CheckDepthStencilMatch(0, Microsoft.DirectX.Direct3D.DeviceType.Hardware, win.BackBufferFormat, win.BackBufferFormat, Microsoft.DirectX.Direct3D.DepthFormat.D24S8) Then
                    Throw New Exception("Direct3D Adapter does not support 16bit depth buffers. This sample requires a depth buffer with at least 16bits of precision")
                Else
                    win.AutoDepthStencilFormat = Microsoft.DirectX.Direct3D.DepthFormat.D24S8
                    win.EnableAutoDepthStencil = True
                End If
            Else
                ' Without shadows, the formats are tried in a fixed order: D32, D32SingleLockable,
                ' D24X4S4, D24SingleS8, D24X8. The first match wins. For example, an adapter
                ' lacking both 32-bit formats but supporting D24X4S4 gets D24X4S4. If none match,
                ' an exception is thrown.
                If Direct3D.Manager.CheckDepthStencilMatch(0, Microsoft.DirectX.Direct3D.DeviceType.Hardware, win.BackBufferFormat, win.BackBufferFormat, Microsoft.DirectX.Direct3D.DepthFormat.D32) Then
                    win.AutoDepthStencilFormat = Microsoft.DirectX.Direct3D.DepthFormat.D32
                    win.EnableAutoDepthStencil = True
                ElseIf (Direct3D.Manager.CheckDepthStencilMatch(0, Microsoft.DirectX.Direct3D.DeviceType.Hardware, win.BackBufferFormat, win.BackBufferFormat, Microsoft.DirectX.Direct3D.DepthFormat.D32SingleLockable)) Then
                    win.AutoDepthStencilFormat = Microsoft.DirectX.Direct3D.DepthFormat.D32SingleLockable
                    win.EnableAutoDepthStencil = True
                ElseIf (Direct3D.Manager.CheckDepthStencilMatch(0, Microsoft.DirectX.Direct3D.DeviceType.Hardware, win.BackBufferFormat, win.BackBufferFormat, Microsoft.DirectX.Direct3D.DepthFormat.D24X4S4)) Then
                    win.AutoDepthStencilFormat = Microsoft.DirectX.Direct3D.DepthFormat.D24X4S4
                    win.EnableAutoDepthStencil = True
                ElseIf (Direct3D.Manager.CheckDepthStencilMatch(0, Microsoft.DirectX.Direct3D.DeviceType.Hardware, win.BackBufferFormat, win.BackBufferFormat, Microsoft.DirectX.Direct3D.DepthFormat.D24SingleS8)) Then
                    win.AutoDepthStencilFormat = Microsoft.DirectX.Direct3D.DepthFormat.D24SingleS8
                    win.EnableAutoDepthStencil = True
                ElseIf (Direct3D.Manager.CheckDepthStencilMatch(0, Microsoft.DirectX.Direct3D.DeviceType.Hardware, win.BackBufferFormat, win.BackBufferFormat, Microsoft.DirectX.Direct3D.DepthFormat.D24X8)) Then
                    win.AutoDepthStencilFormat = Microsoft.DirectX.Direct3D.DepthFormat.D24X8
                    win.EnableAutoDepthStencil = True
                Else
                    Throw New Exception("Direct3D Adapter does not support 16bit depth buffers. This sample requires a depth buffer with at least 16bits of precision")
                End If

            End If
            ' The result decides both whether the MultiSampleAntiAlias render state is set and
            ' whether the post-effect setup is attempted at the end.
            Dim MultiSample As Boolean = TryMultiSampling(Target, win)
            caps = Direct3D.Manager.GetDeviceCaps(0, Microsoft.DirectX.Direct3D.DeviceType.Hardware)
            ' When hardware transform and lighting is supported but a pure device is not, the
            ' device gets hardware vertex processing without the pure flag.
            If caps.DeviceCaps.SupportsHardwareTransformAndLight Then
                ' A pure device is requested only together with hardware vertex processing.
                ' MultiThreaded and FpuPreserve appear in all three flag sets; FpuPreserve keeps
                ' Direct3D from lowering the FPU's double-precision mode.
                If caps.DeviceCaps.SupportsPureDevice Then
                    createFlags = Direct3D.CreateFlags.PureDevice Or Direct3D.CreateFlags.HardwareVertexProcessing Or Direct3D.CreateFlags.MultiThreaded Or Direct3D.CreateFlags.FpuPreserve
                Else
                    createFlags = Direct3D.CreateFlags.HardwareVertexProcessing Or Direct3D.CreateFlags.MultiThreaded Or Direct3D.CreateFlags.FpuPreserve
                End If
            Else
                createFlags = Direct3D.CreateFlags.SoftwareVertexProcessing Or Direct3D.CreateFlags.MultiThreaded Or Direct3D.CreateFlags.FpuPreserve
            End If
            m_D3DDev = CreateDeviceWithConditions(Target, MultiSample, win, createFlags)

            ' Guards against a null device so that none of the render-state assignments below run
            ' on Nothing.
            If m_D3DDev Is Nothing Then
                Throw New System.Exception("device was not allocated")
            End If


            m_D3DDev.RenderState.ZBufferEnable = True
            ' Always makes every pixel pass the depth test. The non-shadow branch below replaces
            ' this with LessEqual, but the shadow branch does not, so under DoVolumeShadowMap the
            ' Always comparison stays in force.
            m_D3DDev.RenderState.ZBufferFunction = Direct3D.Compare.Always

            'Should the app render the scene with lighting enabled?
            m_D3DDev.RenderState.Lighting = True

            ' ISO views get a black ambient light so only the scene lights shade the model; other
            ' views get a mid-grey ambient of 94 per channel.
            If m_OrthoView = eOrtho.ISO Or m_OrthoView = eOrtho.ISO2 Then
                m_D3DDev.RenderState.Ambient = System.Drawing.Color.FromArgb(0, 0, 0)
            Else
                m_D3DDev.RenderState.Ambient = System.Drawing.Color.FromArgb(94, 94, 94)
            End If

            ' Standard transparency blending: result = source × alpha + destination × (1 − alpha).
            ' For example, a source alpha of 0.25 keeps 75% of what is already drawn.
            If Not DoVolumeShadowMap Then
                m_D3DDev.RenderState.AlphaBlendEnable = True
                m_D3DDev.RenderState.AlphaBlendOperation = Direct3D.BlendOperation.Add
                m_D3DDev.RenderState.AlphaDestinationBlend = Direct3D.Blend.InvSourceAlpha
                m_D3DDev.RenderState.AlphaSourceBlend = Direct3D.Blend.SourceColor
                m_D3DDev.RenderState.BlendOperation = Direct3D.BlendOperation.Add

                m_D3DDev.RenderState.AlphaTestEnable = True
                m_D3DDev.RenderState.SourceBlend = Direct3D.Blend.SourceAlpha
                m_D3DDev.RenderState.DestinationBlend = Direct3D.Blend.InvSourceAlpha


                m_D3DDev.RenderState.ZBufferEnable = True
                m_D3DDev.RenderState.ZBufferFunction = Direct3D.Compare.LessEqual
                m_D3DDev.RenderState.ZBufferWriteEnable = True


                ' Stage 0 multiplies the texture colour by the vertex diffuse colour, so lit,
                ' coloured geometry tints its texture.
                m_D3DDev.TextureState(0).ColorArgument1 = Direct3D.TextureArgument.TextureColor
                m_D3DDev.TextureState(0).ColorArgument2 = Direct3D.TextureArgument.Diffuse
                m_D3DDev.TextureState(0).ColorOperation = Direct3D.TextureOperation.Modulate


                m_D3DDev.SamplerState(0).MinFilter = Direct3D.TextureFilter.Linear
                m_D3DDev.SamplerState(0).MagFilter = Direct3D.TextureFilter.Linear


            End If

            If MultiSample Then
                m_D3DDev.RenderState.MultiSampleAntiAlias = True
            End If
            ' The back-buffer format is passed on so the textures are loaded to match the surface
            ' being drawn to.
            If DxShowConcreteTexture Or DxShowRebarTexture Or DxShowTendonTexture Then
                loadTextures(win.BackBufferFormat)
            End If

            'Create geometry.
            LoadGeometry()

            ' Filled ByRef by InitializeProjectMatrix with the eye-to-focus distance, which later
            ' becomes the fog start.
            Dim dist As Single = 0

            'initialize projection matrix
            ' Set up the projection matrix, a simple perspective
            ' projection matrix is fine:
            InitializeProjectMatrix(Target, dist)

            'Initialize world matrix.
            m_D3DDev.Transform.World = Matrix.Identity

            Dim s As New StringFormat()
            s.Alignment = StringAlignment.Center
            s.LineAlignment = StringAlignment.Center

            ' get the time we initalized our device
            lastFrameUpdate = Environment.TickCount

            ' grab the driver's name so we can display it later
            m_DevInfo = Direct3D.Manager.Adapters(0).Information.Description

            ' Save off the success state 
            m_InitOkay = True


            ' Default-pool buffers do not survive device loss, so the buffer is recreated when
            ' missing or disposed. ShadowCreated is both attached to the Created event and called
            ' once directly, so the buffer is filled now and again whenever it is recreated.
            If DoVolumeShadowMap Then
                If squareVertexBuffer Is Nothing Then
                    squareVertexBuffer = New Direct3D.VertexBuffer(GetType(ShadowVertex), 4, m_D3DDev, Microsoft.DirectX.Direct3D.Usage.WriteOnly, Direct3D.CustomVertex.TransformedColored.Format, Direct3D.Pool.Default)
                    AddHandler squareVertexBuffer.Created, AddressOf ShadowCreated
                    ShadowCreated(squareVertexBuffer, Nothing)
                ElseIf squareVertexBuffer.Disposed Then
                    squareVertexBuffer = New Direct3D.VertexBuffer(GetType(ShadowVertex), 4, m_D3DDev, Microsoft.DirectX.Direct3D.Usage.WriteOnly, Direct3D.CustomVertex.TransformedColored.Format, Microsoft.DirectX.Direct3D.Pool.Default)
                    AddHandler squareVertexBuffer.Created, AddressOf ShadowCreated
                    ShadowCreated(squareVertexBuffer, Nothing)
                End If


                m_D3DDev.Material = InitMaterial(Color.White)

                m_D3DDev.TextureState(0).ColorArgument1 = Direct3D.TextureArgument.TextureColor
                m_D3DDev.TextureState(0).ColorArgument2 = Direct3D.TextureArgument.Diffuse
                m_D3DDev.TextureState(0).ColorOperation = Direct3D.TextureOperation.Modulate


                m_D3DDev.SamplerState(0).MinFilter = Direct3D.TextureFilter.Linear
                m_D3DDev.SamplerState(0).MagFilter = Direct3D.TextureFilter.Linear

                m_D3DDev.RenderState.ZBufferEnable = True

                m_D3DDev.RenderState.DitherEnable = True
                m_D3DDev.RenderState.SpecularEnable = False

                Dim vecEyeThree As New Vector3(0, 10, -20)
                Dim vecAtThree As New Vector3(0, 0, 0)
                Dim vecUpThree As New Vector3(0, 1, 0)
                Dim matView3 As Matrix = Matrix.Identity
                matView3 = Matrix.LookAtLH(vecEyeThree, vecAtThree, vecUpThree)

                ' Projection Matrix
                Dim aspectRatio As Single = m_D3DDev.PresentationParameters.BackBufferWidth / m_D3DDev.PresentationParameters.BackBufferHeight
                Dim matProj3 As Matrix = Matrix.PerspectiveFovLH(1.0F / 4.0F * Math.PI, aspectRatio, 1.0F, 1000.0F)


                ' Linear vertex fog runs from the eye distance to 1000 units beyond it. For
                ' example, dist = 250 fogs from 250 to 1250.
                Dim fogStart As Single = dist
                Dim fogEnd As Single = dist + 1000

                m_D3DDev.RenderState.FogEnable = True
                m_D3DDev.RenderState.FogColor = fogColor

                m_D3DDev.RenderState.FogTableMode = Direct3D.FogMode.None
                m_D3DDev.RenderState.FogVertexMode = Direct3D.FogMode.Linear
                m_D3DDev.RenderState.RangeFogEnable = False

                m_D3DDev.RenderState.FogStart = fogStart
                m_D3DDev.RenderState.FogEnd = fogEnd

                m_D3DDev.Lights(0).Enabled = True

                m_D3DDev.RenderState.Lighting = True
            End If

            deviceLost = False

            ' Post-effect setup is tried only without multisampling; with multisampling on, pixel
            ' shaders are recorded as unsupported without checking.
            If Not MultiSample Then
                PixelShaderSupported = InitializeDevicePostEffect(Target, win)
            Else
                PixelShaderSupported = False
            End If

        Catch ex As Exception
            ' Set these to false since initialization did not complete
            m_InitOkay = False

            Throw New System.Exception("Could not initialize graphics engine.")
        End Try
    End Sub

    ''' <summary>
    ''' Sets texture stage 0 for a reflective look. Texture coordinates come from the camera-space
    ''' reflection vector with a four-component transform, and the addressing is mirrored in U,
    ''' mirrored once in V and clamped in W.
    ''' </summary>
    Private Sub InitializeMetalicTexture()
        m_D3DDev.SetTextureStageState(0, Direct3D.TextureStageStates.ColorOperation, Direct3D.TextureOperation.AddSigned)

        m_D3DDev.SetTextureStageState(0, Direct3D.TextureStageStates.ColorArgument1, Direct3D.TextureArgument.TextureColor)

        m_D3DDev.SetTextureStageState(0, Direct3D.TextureStageStates.ColorArgument2, Direct3D.TextureArgument.Current)

        ' Make TextureFilters a "Least Common Denominator" for cards that may not have mip maps on cube maps or linear filtering

        m_D3DDev.SamplerState(0).MinFilter = Microsoft.DirectX.Direct3D.TextureFilter.Linear
        m_D3DDev.SamplerState(0).MagFilter = Microsoft.DirectX.Direct3D.TextureFilter.Linear
        m_D3DDev.SamplerState(0).AddressU = Microsoft.DirectX.Direct3D.TextureAddress.Mirror
        m_D3DDev.SamplerState(0).AddressV = Microsoft.DirectX.Direct3D.TextureAddress.MirrorOnce
        m_D3DDev.SamplerState(0).AddressW = Microsoft.DirectX.Direct3D.TextureAddress.Clamp
        ' This later assignment replaces the AddSigned operation set at the top, so the stage
        ' finally outputs the texture colour alone.
        m_D3DDev.TextureState(0).ColorOperation = Direct3D.TextureOperation.SelectArg1


        m_D3DDev.TextureState(0).ColorArgument1 = Direct3D.TextureArgument.TextureColor
        m_D3DDev.TextureState(0).TextureCoordinateIndex = Direct3D.TextureCoordinateIndex.CameraSpaceReflectionVector
        m_D3DDev.TextureState(0).TextureTransform = Direct3D.TextureTransform.Count4
    End Sub


    ''' <summary>
    ''' Sets the projection and view matrices for Target. It chooses orthographic when the view is
    ''' ISO or ISO2 or the aperture angle is zero, and perspective otherwise. The extents it chooses
    ''' also set the zoom factor that later zooms rely on. dist is returned ByRef for the caller's
    ''' fog setup.
    ''' </summary>
    Private Sub InitializeProjectMatrix(ByVal Target As System.Windows.Forms.Control, ByRef dist As Single)
        Dim Left As Single
        Dim Right As Single
        Dim Top As Single
        Dim Bottom As Single
        Dim zFar As Single
        dist = GetSuitableEyeDistanceFromFocus(zFar)

        If m_OrthoView = eOrtho.ISO Or m_OrthoView = eOrtho.ISO2 Or m_AperAngle = 0 Then
            ' Structure extents are padded by 20%. For example, xMin = 0 and xMax = 10 give Xlen =
            ' 12, so Left = -6 and Right = 6.
            Dim Xlen As Double = (-m_StructureSize.xMin + m_StructureSize.xMax) * 1.2
            Dim Ylen As Double = (-m_StructureSize.yMin + m_StructureSize.yMax) * 1.2
            ' View zero uses half the structure diagonal as the square frame size and scales the
            ' shorter side by the control's aspect ratio. For example, Zlen = 20 on an 800×600
            ' control gives Left -10, Right 10, Top 7.5, Bottom -7.5.
            If m_OrthoView = 0 Then
                Dim Zlen As Double = m_StructureSize.GetDiagonal / 2
                ' A zero extent means there is nothing to frame. In that case the frustum is the
                ' control's own pixel size, giving a zoom factor of 1.
                If Xlen = 0 Or Ylen = 0 Or Zlen = 0 Then
                    Left = -Target.Width / 2
                    Right = Target.Width / 2
                    Top = Target.Height / 2
                    Bottom = -Target.Height / 2
                ElseIf rTarget.Width > Target.Height Then
                    Left = -Zlen / 2
                    Right = Zlen / 2
                    Top = Zlen / 2 / Target.Width * Target.Height
                    Bottom = -Zlen / 2 / Target.Width * Target.Height
                Else
                    Left = -Zlen / 2 / Target.Height * Target.Width
                    Right = Zlen / 2 / Target.Height * Target.Width
                    Top = Zlen / 2
                    Bottom = -Zlen / 2
                End If
            Else
                ' Other orthographic views map the padded X and Y extents directly, without aspect
                ' correction, so the picture can stretch when the control's shape differs from the
                ' structure's.
                If Xlen = 0 Or Ylen = 0 Then
                    Left = -Target.Width / 2
                    Right = Target.Width / 2
                    Top = Target.Height / 2
                    Bottom = -Target.Height / 2
                Else
                    Left = -Xlen / 2
                    Right = Xlen / 2
                    Top = Ylen / 2
                    Bottom = -Ylen / 2
                End If


            End If

            ' Right-handed orthographic projection with a near plane of 0.1 and the eye distance
            ' as the far plane.
            m_D3DDev.Transform.Projection = Microsoft.DirectX.Matrix.OrthoOffCenterRH(Left, Right, Bottom, Top, 0.1F, dist)
        Else

            ' GetProjectionMatrixValuesFor3D fills the extents and zFar. zFar is then passed in
            ' the near-plane slot of PerspectiveOffCenterRH, and dist in the far-plane slot.
            GetProjectionMatrixValuesFor3D(Target.Height, Target.Width, Left, Right, Top, Bottom, zFar)
            m_D3DDev.Transform.Projection = Microsoft.DirectX.Matrix.PerspectiveOffCenterRH(Left, Right, Bottom, Top, zFar, dist)

        End If


        ' Find the Zoom Factor for later zooms of the model
        m_ZoomFactor = (-Left + Right) / Target.Width
        m_ZoomHeight = Target.Height * m_ZoomFactor
        m_ZoomWidth = Target.Width * m_ZoomFactor

        'Initialize view matrix.
        m_D3DDev.Transform.View = LookAt(m_Eye, m_Focus)
    End Sub

    Public Property ShowScreenAxes() As Boolean
        Get
            ShowScreenAxes = m_ShowScreenAxes
        End Get
        Set(ByVal value As Boolean)
            m_ShowScreenAxes = value
        End Set
    End Property

    Public Property MouseHoverModelIndex() As Integer
        Get
            MouseHoverModelIndex = m_MouseHoverModelIndex
        End Get
        Set(ByVal m_MouseHoverModelIndex As Integer)
            ' The setter parameter has the same name as the field, so the Me. qualifier is what
            ' makes the value reach the field. Without it, the parameter would be assigned to
            ' itself.
            Me.m_MouseHoverModelIndex = m_MouseHoverModelIndex
        End Set
    End Property

    Public Property [PresentParameters]() As Direct3D.PresentParameters
        Get
            PresentParameters = m_PresentParameters
        End Get
        Set(ByVal m_PresentParameters As Direct3D.PresentParameters)
            Me.m_PresentParameters = m_PresentParameters
        End Set
    End Property

    Public Property Enabled() As Boolean
        Get
            Enabled = m_Enabled
        End Get
        Set(ByVal m_Enabled As Boolean)
            Me.m_Enabled = m_Enabled
        End Set
    End Property


    ''' <summary>
    ''' Read by InitializeProjectMatrix. Setting it only stores the value; the projection changes on
    ''' the next call to that method.
    ''' </summary>
    Public Property [StructureSize]() As StrStructureSize
        Get
            'Return structure size
            StructureSize = m_StructureSize
        End Get
        Set(ByVal m_StructureSize As StrStructureSize)
            Me.m_StructureSize = m_StructureSize
        End Set
    End Property

    ''' <summary>
    ''' Stored only; nothing here applies it to the device.
    ''' </summary>
    Public Property BackGroundColor() As Color
        Get
            BackGroundColor = m_BackGroundColor
        End Get
        Set(ByVal m_BackGroundColor As Color)
            Me.m_BackGroundColor = m_BackGroundColor
        End Set
    End Property

    Public Property DXDrawingIn3D() As Boolean
        Get
            DXDrawingIn3D = m_DXDrawingIn3D
        End Get
        Set(ByVal m_DXDrawingIn3D As Boolean)
            Me.m_DXDrawingIn3D = m_DXDrawingIn3D
        End Set
    End Property


    Public Property ToolIsDrawing() As Boolean
        Get
            ToolIsDrawing = m_ToolIsDrawing
        End Get
        Set(ByVal m_ToolIsDrawing As Boolean)
            Me.m_ToolIsDrawing = m_ToolIsDrawing
        End Set
    End Property


#End Region


End Class


End Namespace
