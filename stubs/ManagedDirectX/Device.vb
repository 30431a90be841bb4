' Stands in for Managed DirectX 1.1: the Direct3D device, its states, the adapter queries and the
' exceptions. The device keeps what it is given; whatever would draw or present does nothing.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Global.Microsoft.DirectX

    Public Class DirectXException
        Inherits Exception
    End Class

End Namespace

Namespace Global.Microsoft.DirectX.Direct3D

    Public Class DeviceLostException
        Inherits DirectXException
    End Class

    Public Class DeviceNotResetException
        Inherits DirectXException
    End Class

    Public Class Device
        Implements IDisposable
        Private ReadOnly m_Window As Control
        Private m_Params As PresentParameters
        Private ReadOnly m_BackBuffer As New Surface()
        Private m_RenderTarget As Surface = m_BackBuffer

        Public Event DeviceLost As EventHandler
        Public Event DeviceReset As EventHandler
        Public Event DeviceResizing As CancelEventHandler
        Public Event Disposing As EventHandler

        Public Sub New(adapter As Integer, deviceType As DeviceType, renderWindow As Control,
                behaviorFlags As CreateFlags, ParamArray presentationParameters As PresentParameters())
            m_Window = renderWindow
            SetParameters(presentationParameters(0))
        End Sub

        Public Sub New(adapter As Integer, deviceType As DeviceType, renderWindowHandle As IntPtr,
                behaviorFlags As CreateFlags, ParamArray presentationParameters As PresentParameters())
            ' Control.FromHandle gives Nothing for a window that is not a .NET control, and zero
            ' back buffer sizes then stay zero, where Direct3D takes any window's client size.
            Me.New(adapter, deviceType, Control.FromHandle(renderWindowHandle), behaviorFlags, presentationParameters)
        End Sub

        ' A back buffer size of 0 takes the window's client size; the viewport covers the back buffer.
        Private Sub SetParameters(p As PresentParameters)
            m_Params = p
            If p.BackBufferWidth = 0 AndAlso m_Window IsNot Nothing Then p.BackBufferWidth = m_Window.ClientSize.Width
            If p.BackBufferHeight = 0 AndAlso m_Window IsNot Nothing Then p.BackBufferHeight = m_Window.ClientSize.Height
            Viewport = New Viewport With {.Width = p.BackBufferWidth, .Height = p.BackBufferHeight, .MaxZ = 1}
        End Sub

        Public Sub Reset(ParamArray presentationParameters As PresentParameters())
            ' Direct3D puts render states, transforms and the render target back to their defaults
            ' on Reset; here they all keep their values.
            SetParameters(presentationParameters(0))
            RaiseEvent DeviceReset(Me, EventArgs.Empty)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            RaiseEvent Disposing(Me, EventArgs.Empty)
        End Sub

        Public ReadOnly Property RenderState As New RenderStateManager()
        Public ReadOnly Property Transform As New Transforms()
        Public ReadOnly Property Lights As New StateCollection(Of Light)
        Public ReadOnly Property SamplerState As New StateCollection(Of SamplerStateManager)
        Public ReadOnly Property TextureState As New StateCollection(Of TextureStateManager)
        Public Property Viewport As Viewport
        Public Property Material As Material
        Public Property VertexFormat As VertexFormats
        Public Property VertexShader As VertexShader
        Public Property PixelShader As PixelShader
        Public Property VertexDeclaration As VertexDeclaration
        Public Property Indices As IndexBuffer
        Public Property DepthStencilSurface As New Surface()

        Public ReadOnly Property PresentationParameters As PresentParameters
            Get
                Return m_Params
            End Get
        End Property

        Public ReadOnly Property DeviceCaps As Caps
            Get
                Return Manager.GetDeviceCaps(0, DeviceType.Hardware)
            End Get
        End Property

        Public Function GetBackBuffer(swapChain As Integer, backBuffer As Integer, backBufferType As BackBufferType) As Surface
            Return m_BackBuffer
        End Function

        Public Function GetRenderTarget(renderTargetIndex As Integer) As Surface
            Return m_RenderTarget
        End Function

        Public Sub SetRenderTarget(renderTargetIndex As Integer, renderTarget As Surface)
            ' Direct3D also sets the viewport to the size of the new target; here Viewport is left
            ' as it was.
            m_RenderTarget = renderTarget
        End Sub

        Public Sub SetTransform(state As TransformType, matrix As Matrix)
            ' Only the world matrix is kept; View and Projection set through this method are
            ' dropped, where Direct3D stores them and Transform shows them.
            If state = TransformType.World Then Transform.World = matrix
        End Sub

        ''' <summary>
        ''' This never throws DeviceLostException or DeviceNotResetException, so a lost device is
        ''' never reported.
        ''' </summary>
        Public Sub TestCooperativeLevel()
        End Sub

        Public Sub Clear(flags As ClearFlags, color As Color, zdepth As Single, stencil As Integer)
        End Sub

        Public Sub Clear(flags As ClearFlags, color As Integer, zdepth As Single, stencil As Integer)
        End Sub

        Public Sub BeginScene()
        End Sub

        Public Sub EndScene()
        End Sub

        Public Sub Present()
        End Sub

        Public Sub SetStreamSource(streamNumber As Integer, streamData As VertexBuffer, offsetInBytes As Integer)
        End Sub

        Public Sub DrawPrimitives(primitiveType As PrimitiveType, startVertex As Integer, primitiveCount As Integer)
        End Sub

        Public Sub DrawIndexedPrimitives(primitiveType As PrimitiveType, baseVertex As Integer,
                minVertexIndex As Integer, numVertices As Integer, startIndex As Integer, primCount As Integer)
        End Sub

        Public Sub DrawUserPrimitives(primitiveType As PrimitiveType, primitiveCount As Integer, vertexStreamZeroData As Object)
        End Sub

        Public Sub SetTexture(stage As Integer, texture As Texture)
        End Sub

        ''' <summary>
        ''' These setters store nothing, so TextureState and SamplerState do not show values set
        ''' through them, as they would in Managed DirectX.
        ''' </summary>
        Public Sub SetTextureStageState(stage As Integer, state As TextureStageStates, value As Integer)
        End Sub

        Public Sub SetSamplerState(sampler As Integer, state As SamplerStageStates, value As Integer)
        End Sub

        Public Sub SetVertexShaderConstant(startRegister As Integer, constantData As Vector4)
        End Sub
    End Class

    ' Device.Lights, SamplerState and TextureState: one entry per index, made on first use.
    Public Class StateCollection(Of T As New)
        Private ReadOnly m_Items As New Dictionary(Of Integer, T)

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                If Not m_Items.ContainsKey(index) Then m_Items(index) = New T()
                Return m_Items(index)
            End Get
        End Property
    End Class

    Public Class Transforms
        Public Property World As Matrix = Matrix.Identity
        Public Property View As Matrix = Matrix.Identity
        Public Property Projection As Matrix = Matrix.Identity
    End Class

    Public Class Light
        Public [Type] As LightType
        Public Diffuse, Specular, Ambient As Color
        Public Position, Direction As Vector3
        Public Range, Falloff, Attenuation0, InnerConeAngle, OuterConeAngle As Single
        Public Enabled As Boolean
    End Class

    Public Class SamplerStateManager
        Public MinFilter, MagFilter As TextureFilter
        Public AddressU, AddressV, AddressW As TextureAddress
    End Class

    Public Class TextureStateManager
        Public ColorOperation, AlphaOperation As TextureOperation
        Public ColorArgument1, ColorArgument2, AlphaArgument1, AlphaArgument2 As TextureArgument
        Public TextureCoordinateIndex As Integer
        Public TextureTransform As TextureTransform
    End Class

    Public Class RenderStateManager
        ''' <summary>
        ''' These are plain fields that start at zero or False, not at Direct3D's defaults such as
        ''' Lighting and ZBufferWriteEnable True, ZBufferFunction LessEqual and CullMode
        ''' CounterClockwise.
        ''' </summary>
        Public Lighting, ZBufferEnable, ZBufferWriteEnable, AlphaBlendEnable, AlphaTestEnable, StencilEnable,
               TwoSidedStencilMode, FogEnable, RangeFogEnable, SpecularEnable, MultiSampleAntiAlias,
               AntiAliasedLineEnable, DitherEnable As Boolean
        Public ZBufferFunction, StencilFunction, CounterClockwiseStencilFunction As Compare
        Public CullMode As Cull
        Public FillMode As FillMode
        Public ShadeMode As ShadeMode
        Public Ambient, BlendFactor, FogColor As Color
        Public AmbientColor, ReferenceStencil, StencilMask, StencilWriteMask As Integer
        Public SourceBlend, DestinationBlend, AlphaSourceBlend, AlphaDestinationBlend As Blend
        Public BlendOperation, AlphaBlendOperation As BlendOperation
        Public StencilFail, StencilZBufferFail, StencilPass, CounterClockwiseStencilFail,
               CounterClockwiseStencilZBufferFail, CounterClockwiseStencilPass As StencilOperation
        Public FogStart, FogEnd, PointSize, DepthBias, SlopeScaleDepthBias As Single
        Public FogTableMode, FogVertexMode As FogMode
    End Class

    Public Class PresentParameters
        Public Windowed, EnableAutoDepthStencil As Boolean
        Public SwapEffect As SwapEffect
        Public BackBufferCount, BackBufferWidth, BackBufferHeight, MultiSampleQuality As Integer
        Public BackBufferFormat As Format
        Public AutoDepthStencilFormat As DepthFormat
        Public MultiSample As MultiSampleType
        Public PresentationInterval As PresentInterval
    End Class

    Public Structure Viewport
        Public X, Y, Width, Height As Integer
        Public MaxZ As Single
    End Structure

    Public Structure Material
        Public Diffuse, Ambient, Specular, Emissive As Color
        Public SpecularSharpness As Single

        Public WriteOnly Property DiffuseColor As ColorValue
            Set(value As ColorValue)
                Diffuse = Color.FromArgb(value.Argb)
            End Set
        End Property
    End Structure

    Public Structure ColorValue
        Friend Argb As Integer

        Public Shared Function FromArgb(color As Integer) As ColorValue
            Return New ColorValue With {.Argb = color}
        End Function
    End Structure

    ' The adapter answers as a capable Direct3D 9 card would: every format and depth format, up to
    ' eight samples, hardware vertex processing, pixel shader 2.0 and two-sided stencil.
    Public NotInheritable Class Manager
        Public Shared ReadOnly Property Adapters As ReadOnlyCollection(Of AdapterInformation) = Array.AsReadOnly({New AdapterInformation()})

        Public Shared Function CheckDepthStencilMatch(adapter As Integer, deviceType As DeviceType,
                adapterFormat As Format, renderTargetFormat As Format, depthStencilFormat As DepthFormat) As Boolean
            Return True
        End Function

        Public Shared Function CheckDeviceFormat(adapter As Integer, deviceType As DeviceType,
                adapterFormat As Format, usage As Usage, resourceType As ResourceType, checkFormat As Format) As Boolean
            Return True
        End Function

        Public Shared Function CheckDeviceMultiSampleType(adapter As Integer, deviceType As DeviceType,
                surfaceFormat As Format, windowed As Boolean, multiSampleType As MultiSampleType,
                ByRef result As Integer, ByRef qualityLevels As Integer) As Boolean
            result = 0 : qualityLevels = 1
            Return multiSampleType <= MultiSampleType.EightSamples
        End Function

        Public Shared Function GetDeviceCaps(adapter As Integer, deviceType As DeviceType) As Caps
            Return New Caps()
        End Function
    End Class

    Public Class AdapterInformation
        Public ReadOnly Property Information As New AdapterDetails()

        Public ReadOnly Property CurrentDisplayMode As DisplayMode
            Get
                Dim s As Size = Screen.PrimaryScreen.Bounds.Size
                Return New DisplayMode With {.Width = s.Width, .Height = s.Height, .Format = Format.X8R8G8B8}
            End Get
        End Property

        Public ReadOnly Property SupportedDisplayModes(format As Format) As IEnumerable(Of DisplayMode)
            Get
                ' This gives five fixed sizes in whatever format is asked for, not the adapter's
                ' own list; the screen's size repeats one of the first four when they match.
                Return From s In {New Size(640, 480), New Size(800, 600), New Size(1024, 768), New Size(1280, 1024), Screen.PrimaryScreen.Bounds.Size}
                       Select New DisplayMode With {.Width = s.Width, .Height = s.Height, .Format = format}
            End Get
        End Property
    End Class

    Public Class AdapterDetails
        Public ReadOnly Property Description As String = "Direct3D 9 stand-in adapter"
    End Class

    Public Structure DisplayMode
        Public Width, Height As Integer
        Public Format As Format
    End Structure

    Public Structure Caps
        Public ReadOnly Property DeviceCaps As DeviceCaps
            Get
                Return New DeviceCaps()
            End Get
        End Property

        Public ReadOnly Property StencilCaps As StencilCaps
            Get
                Return New StencilCaps()
            End Get
        End Property

        Public ReadOnly Property PixelShaderVersion As Version
            Get
                Return New Version(2, 0)
            End Get
        End Property
    End Structure

    Public Structure DeviceCaps
        Public ReadOnly Property SupportsHardwareTransformAndLight As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property SupportsPureDevice As Boolean
            Get
                Return True
            End Get
        End Property
    End Structure

    Public Structure StencilCaps
        Public ReadOnly Property SupportsTwoSided As Boolean
            Get
                Return True
            End Get
        End Property
    End Structure

End Namespace
