' Stands in for Managed DirectX 1.1: the Direct3D enumerations src uses, with the usual D3D9 values.
Namespace Global.Microsoft.DirectX.Direct3D
    Public Enum VertexFormats : Position = &H2 : Transformed = &H4 : Normal = &H10 : Diffuse = &H40 : Texture1 = &H100 : PositionNormal = &H12 : End Enum
    Public Enum Usage : None = 0 : [WriteOnly] = 8 : AutoGenerateMipMap = &H400 : End Enum
    Public Enum Pool : [Default] = 0 : Managed = 1 : End Enum
    Public Enum LockFlags : None = 0 : End Enum
    ''' <summary>
    ''' Only some of the library's members are declared, so for example PrimitiveType has no
    ''' PointList (1) or LineStrip (3) here; the values that are declared match D3D9's.
    ''' </summary>
    Public Enum PrimitiveType : LineList = 2 : TriangleList = 4 : TriangleStrip = 5 : TriangleFan = 6 : End Enum
    Public Enum FillMode : WireFrame = 2 : Solid = 3 : End Enum
    Public Enum Cull : None = 1 : Clockwise = 2 : CounterClockwise = 3 : End Enum
    Public Enum Blend
        Zero = 1
        One = 2
        SourceColor = 3
        SourceAlpha = 5
        InvSourceAlpha = 6
        BothInvSourceAlpha = 13
        BlendFactor = 14
        InvBlendFactor = 15
    End Enum
    Public Enum BlendOperation : Add = 1 : End Enum
    Public Enum Compare : LessEqual = 4 : Always = 8 : End Enum
    Public Enum ShadeMode : Flat = 1 : Gouraud = 2 : End Enum
    Public Enum StencilOperation : Keep = 1 : Increment = 7 : Decrement = 8 : End Enum
    Public Enum TransformType : World = 256 : End Enum
    Public Enum Format : A8R8G8B8 = 21 : X8R8G8B8 = 22 : R5G6B5 = 23 : End Enum
    Public Enum DepthFormat : D32 = 71 : D24S8 = 75 : D24X8 = 77 : D24X4S4 = 79 : D16 = 80 : D32SingleLockable = 82 : D24SingleS8 = 83 : End Enum
    Public Enum MultiSampleType
        TwoSamples = 2
        ThreeSamples = 3
        FourSamples = 4
        FiveSamples = 5
        SixSamples = 6
        SevenSamples = 7
        EightSamples = 8
        NineSamples = 9
        TenSamples = 10
        ElevenSamples = 11
        TwelveSamples = 12
        ThirteenSamples = 13
    End Enum
    Public Enum SwapEffect : Discard = 1 : Copy = 3 : End Enum
    Public Enum CreateFlags
        FpuPreserve = 2
        MultiThreaded = 4
        PureDevice = &H10
        SoftwareVertexProcessing = &H20
        HardwareVertexProcessing = &H40
    End Enum
    Public Enum DeviceType : Hardware = 1 : End Enum
    Public Enum TextureFilter : Point = 1 : Linear = 2 : End Enum
    Public Enum TextureArgument : Diffuse = 0 : Current = 1 : TextureColor = 2 : TFactor = 3 : End Enum
    Public Enum TextureOperation : SelectArg1 = 2 : Modulate = 4 : Add = 7 : AddSigned = 8 : End Enum
    Public Enum TextureAddress : Wrap = 1 : Mirror = 2 : Clamp = 3 : MirrorOnce = 5 : End Enum
    Public Enum TextureStageStates
        ColorOperation = 1
        ColorArgument1 = 2
        ColorArgument2 = 3
        TextureCoordinateIndex = 11
        TextureTransform = 24
    End Enum
    Public Enum SamplerStageStates : MagFilter = 5 : MinFilter = 6 : MipFilter = 7 : End Enum
    Public Enum TextureTransform : Disable = 0 : Count2 = 2 : Count4 = 4 : End Enum
    Public Enum TextureCoordinateIndex : PassThru = 0 : CameraSpaceReflectionVector = &H30000 : End Enum
    Public Enum FogMode : None = 0 : Linear = 3 : End Enum
    Public Enum LightType : Point = 1 : Directional = 3 : End Enum
    Public Enum ClearFlags : Target = 1 : ZBuffer = 2 : Stencil = 4 : End Enum
    Public Enum BackBufferType : Mono = 0 : End Enum
    Public Enum ImageFileFormat : Bmp = 0 : Jpg = 1 : End Enum
    Public Enum DrawTextFormat : Left = 0 : Center = 1 : VerticalCenter = 4 : End Enum
    Public Enum SpriteFlags : AlphaBlend = 16 : End Enum
    Public Enum PresentInterval : One = 1 : Immediate = &H80000000 : End Enum
    Public Enum ShaderFlags : None = 0 : Debug = 1 : End Enum
    Public Enum ResourceType : Textures = 3 : End Enum
    Public Enum MeshFlags : Managed = &H220 : End Enum
    Public Enum DeclarationType : Float3 = 2 : End Enum
    Public Enum DeclarationMethod : [Default] = 0 : End Enum
    Public Enum DeclarationUsage : Position = 0 : Normal = 3 : End Enum
End Namespace
