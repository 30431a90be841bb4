' Builds the Direct3D vertex buffers that the class cGraphicsDX draws from, plus a few device
' helpers for the viewport, materials and texture format support. LoadGeometry is the public entry
' point. It first fills vbMenu with a screen-space textured quad. Through LoadGeometryCubes and
' LoadGeometrySamplesForTesting it then replaces vbMenu and fills vbCube and vbTransparent. The
' concrete and tendon surface loaders copy parallel position, normal and colour arrays, held in
' class fields, into their own buffers, sized from triangle counts. Every buffer is created on
' m_D3DDev, so the device must exist before any loader runs, and each buffer is written between
' Lock and Unlock.
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Imports ZENLELIX.ExtendedTemplates.DX
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Drawing

Namespace DX
Partial Public Class cGraphicsDX

    ''' <summary>
    ''' Starts from the device's current viewport, so fields not set here, such as the MinZ/MaxZ
    ''' depth range, keep their values and only the pixel rectangle changes.
    ''' </summary>
    Public Sub SetViewPort(ByVal x As Integer, ByVal y As Integer, _
                           ByVal w As Integer, ByVal h As Integer)
        Dim vw As New Viewport
        vw = m_D3DDev.Viewport
        vw.X = x
        vw.Y = y
        vw.Width = w
        vw.Height = h
        ' Viewport is a structure, so edits to vw only change the local copy; assigning it back to
        ' the device is what applies them.
        m_D3DDev.Viewport = vw
    End Sub

    ''' <summary>
    ''' Makes a material whose ambient and diffuse reflectance both equal c; specular, emissive and
    ''' power are left unset. It is Shared, so it needs no device and can be called before
    ''' initialisation.
    ''' </summary>
    Public Shared Function InitMaterial(ByVal c As Drawing.Color) As Direct3D.Material
        Dim mtrl As New Direct3D.Material
        mtrl.Ambient = c
        mtrl.Diffuse = c
        Return mtrl
    End Function

    ''' <summary>
    ''' Creates no textures. It only asks Direct3D whether the hardware device on adapter 0, running
    ''' with display format AdapterFmt, can create plain textures in 32-bit X8R8G8B8 or 16-bit
    ''' R5G6B5, and it throws if neither is supported.
    ''' </summary>
    Private Sub loadTextures(ByVal AdapterFmt As Format)
        ' OrElse short-circuits, so the 16-bit query runs only when the 32-bit format is refused.
        Dim bTextureIsFine As Boolean = _
            Manager.CheckDeviceFormat( _
                0, _
                DeviceType.Hardware, AdapterFmt, _
                Usage.None, ResourceType.Textures, _
                Format.X8R8G8B8) OrElse _
            Manager.CheckDeviceFormat( _
                0, _
                DeviceType.Hardware, AdapterFmt, _
                Usage.None, ResourceType.Textures, _
                Format.R5G6B5)

        If bTextureIsFine = False Then
            Throw New Exception("Textures cannot be created: no support for 16 bit (R5G6B5) or 32bit (X8R8G8B8) textures!")
        End If
    End Sub

    ''' <summary>
    ''' Public entry for geometry setup. A failure in the menu quad or anywhere in the
    ''' LoadGeometryCubes chain is shown in a message box, then raised again as a new exception
    ''' whose message names this method.
    ''' </summary>
    Public Sub LoadGeometry()
        Try
            ' Pool.Default buffers are lost when the device is reset, so this quad has to be
            ' rebuilt after a reset. The Pool.Managed buffers built later are restored by Direct3D
            ' itself.
            vbMenu = New VertexBuffer( _
                GetType(Direct3D.CustomVertex.TransformedTextured), 4, m_D3DDev, _
                Usage.None, CustomVertex.TransformedTextured.Format, _
                Pool.Default)
            Dim v() As Direct3D.CustomVertex.TransformedTextured
            ' Lock(0, 0) locks the whole buffer and returns an array of the vertex type given at
            ' construction; the writes below take effect at Unlock.
            v = DirectCast(vbMenu.Lock(0, 0), Direct3D.CustomVertex.TransformedTextured())
            ' Pre-transformed vertices: x and y are screen pixels and rhw is 1, so the quad spans
            ' 242 by 169 pixels from (0, 86) to (242, 255), whatever the view or projection. The
            ' corners run top-left, top-right, bottom-left, bottom-right. Because v reaches about
            ' 1.33, the lower part samples outside the texture's 0..1 range, and what appears
            ' there depends on the sampler address mode.
            v(0) = New Direct3D.CustomVertex.TransformedTextured(0.0F, 86.0F, 0.0F, 1.0F, 0.0F, 0.015748031F)
            v(1) = New Direct3D.CustomVertex.TransformedTextured(242.0F, 86.0F, 0.0F, 1.0F, 0.9490196F, 0.015748031F)
            v(2) = New Direct3D.CustomVertex.TransformedTextured(0.0F, 255.0F, 0.0F, 1.0F, 0.0F, 1.3307086F)
            v(3) = New Direct3D.CustomVertex.TransformedTextured(242.0F, 255.0F, 0.0F, 1.0F, 0.9490196F, 1.3307086F)
            vbMenu.Unlock()
            ' LoadGeometryCubes reassigns vbMenu, so once LoadGeometry returns, vbMenu holds the
            ' smaller quad built there, not the one above.
            LoadGeometryCubes()
        Catch ex As Exception
            MsgBox("loadGeometry(): " & vbCr & _
                vbCr & ex.ToString)
            ' The new exception carries no inner exception, so the caller sees only this message;
            ' the details appear only in the message box.
            Throw New Exception("could not complete loadGeometry()")
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to LoadGeometrySamplesForTesting, so everything that method assigns (vbMenu,
    ''' vbCube, vbTransparent) is also set by LoadGeometry.
    ''' </summary>
    Private Sub LoadGeometryCubes()
        LoadGeometrySamplesForTesting()
    End Sub

    ''' <summary>
    ''' Builds three buffers in turn: a replacement screen-space quad in vbMenu, a unit cube in
    ''' vbCube and a tinted box in vbTransparent. Each call overwrites all three fields with new
    ''' buffers.
    ''' </summary>
    Private Sub LoadGeometrySamplesForTesting()
        vbMenu = New VertexBuffer( _
            GetType(Direct3D.CustomVertex.TransformedTextured), 4, m_D3DDev, _
            Usage.None, CustomVertex.TransformedTextured.Format, _
            Pool.Default)
        Dim v() As Direct3D.CustomVertex.TransformedTextured
        v = DirectCast(vbMenu.Lock(0, 0), Direct3D.CustomVertex.TransformedTextured())
        ' Same layout as the quad in LoadGeometry but smaller: 158 by 93 pixels from (0, 86) to
        ' (158, 179). With u up to about 0.62 and v up to about 0.73, only part of the texture is
        ' shown.
        v(0) = New Direct3D.CustomVertex.TransformedTextured(0.0F, 86.0F, 0.0F, 1.0F, 0.0F, 0.015748031F)
        v(1) = New Direct3D.CustomVertex.TransformedTextured(158.0F, 86.0F, 0.0F, 1.0F, 0.61960787F, 0.015748031F)
        v(2) = New Direct3D.CustomVertex.TransformedTextured(0.0F, 179.0F, 0.0F, 1.0F, 0.0F, 0.7322835F)
        v(3) = New Direct3D.CustomVertex.TransformedTextured(158.0F, 179.0F, 0.0F, 1.0F, 0.61960787F, 0.7322835F)
        vbMenu.Unlock()

        ' 36 vertices = 6 faces × 2 triangles × 3 vertices, with no sharing between triangles.
        ' Pool.Managed keeps a system-memory copy, so this buffer survives device resets.
        vbCube = New VertexBuffer( _
            GetType(Direct3D.CustomVertex.PositionNormalTextured), _
            6 * 6, m_D3DDev, Usage.None, _
            Direct3D.CustomVertex.PositionNormalTextured.Format, Pool.Managed)
        Dim vcube() As Direct3D.CustomVertex.PositionNormalTextured
        vcube = DirectCast(vbCube.Lock(0, 0), Direct3D.CustomVertex.PositionNormalTextured())

        ' Positions are corners of a unit cube centred on the origin, with every coordinate ±0.5.
        ' Each block of six vertices lies on one face: y = +0.5 here, then y = -0.5, x = -0.5, x =
        ' +0.5, z = -0.5 and z = +0.5.
        vcube(0) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, 0.5F, 0.5F, 0.0F, 0.0F, 0.0F, 0.0F, 1.0F)
        vcube(1) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, 0.5F, 0.5F, 1.0F, 0.0F, 0.0F, 0.0F, 1.0F)
        vcube(2) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, 0.5F, -0.5F, 0.0F, 1.0F, 0.0F, 0.0F, 1.0F)
        vcube(3) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, 0.5F, -0.5F, 1.0F, 1.0F, 0.0F, 0.0F, -1.0F)
        vcube(4) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, 0.5F, -0.5F, 0.0F, 1.0F, 0.0F, 0.0F, -1.0F)
        vcube(5) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, 0.5F, 0.5F, 1.0F, 0.0F, 0.0F, 0.0F, -1.0F)

        vcube(6) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, -0.5F, -0.5F, 1.0F, 0.0F, 0.0F, 0.0F, -1.0F)
        vcube(7) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, -0.5F, 0.5F, 0.0F, 1.0F, 0.0F, 0.0F, -1.0F)
        vcube(8) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, -0.5F, 0.5F, 0.0F, 0.0F, 0.0F, 0.0F, -1.0F)
        vcube(9) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, -0.5F, 0.5F, 0.0F, 1.0F, 0.0F, 0.0F, -1.0F)
        vcube(10) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, -0.5F, -0.5F, 1.0F, 0.0F, 0.0F, 0.0F, -1.0F)
        vcube(11) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, -0.5F, -0.5F, 1.0F, 1.0F, 0.0F, 0.0F, -1.0F)

        vcube(12) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, 0.5F, -0.5F, 0.0F, 0.0F, 0.0F, 0.0F, -1.0F)
        vcube(13) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, -0.5F, -0.5F, 1.0F, 0.0F, 0.0F, 0.0F, -1.0F)
        vcube(14) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, 0.5F, 0.5F, 0.0F, 1.0F, 0.0F, 0.0F, -1.0F)
        vcube(15) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, 0.5F, 0.5F, 0.0F, 1.0F, 0.0F, 0.0F, -1.0F)
        vcube(16) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, -0.5F, -0.5F, 1.0F, 0.0F, 0.0F, 0.0F, -1.0F)
        vcube(17) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, -0.5F, 0.5F, 1.0F, 1.0F, 0.0F, 0.0F, -1.0F)

        vcube(18) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, 0.5F, -0.5F, 0.0F, 0.0F, 0.0F, 0.0F, -1.0F)
        vcube(19) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, 0.5F, 0.5F, 1.0F, 0.0F, 0.0F, 0.0F, -1.0F)
        vcube(20) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, -0.5F, -0.5F, 0.0F, 1.0F, 0.0F, 0.0F, -1.0F)
        vcube(21) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, -0.5F, 0.5F, 1.0F, 1.0F, 0.0F, 0.0F, -1.0F)
        vcube(22) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, -0.5F, -0.5F, 0.0F, 1.0F, 0.0F, 0.0F, -1.0F)
        vcube(23) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, 0.5F, 0.5F, 1.0F, 0.0F, 0.0F, 0.0F, -1.0F)

        vcube(24) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, 0.5F, -0.5F, 0.0F, 0.0F, 0.0F, 0.0F, -1.0F)
        vcube(25) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, 0.5F, -0.5F, 1.0F, 0.0F, 0.0F, 0.0F, -1.0F)
        vcube(26) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, -0.5F, -0.5F, 0.0F, 1.0F, 0.0F, 0.0F, -1.0F)
        vcube(27) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, -0.5F, -0.5F, 1.0F, 1.0F, 0.0F, 0.0F, -1.0F)
        vcube(28) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, -0.5F, -0.5F, 0.0F, 1.0F, 0.0F, 0.0F, -1.0F)
        vcube(29) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, 0.5F, -0.5F, 1.0F, 0.0F, 0.0F, 0.0F, -1.0F)

        vcube(30) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, 0.5F, 0.5F, 1.0F, 0.0F, 0.0F, 0.0F, -1.0F)
        vcube(31) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, 0.5F, 0.5F, 0.0F, 0.0F, 0.0F, 0.0F, -1.0F)
        vcube(32) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, -0.5F, 0.5F, 0.0F, 1.0F, 0.0F, 0.0F, -1.0F)
        vcube(33) = New Direct3D.CustomVertex.PositionNormalTextured(-0.5F, -0.5F, 0.5F, 0.0F, 1.0F, 0.0F, 0.0F, -1.0F)
        vcube(34) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, -0.5F, 0.5F, 1.0F, 1.0F, 0.0F, 0.0F, -1.0F)
        vcube(35) = New Direct3D.CustomVertex.PositionNormalTextured(0.5F, 0.5F, 0.5F, 1.0F, 0.0F, 0.0F, 0.0F, -1.0F)

        vbCube.Unlock()

        ' TRANSPARENT BOX...
        Dim myTransparentColor As Drawing.Color = Drawing.Color.FromArgb(100, 128, 200, 128)
        ' ToArgb packs the colour into one 32-bit value with alpha in the top byte, the form
        ' PositionNormalColored stores per vertex. Alpha 100 of 255 is about 39% opacity, which
        ' shows only when alpha blending is enabled on the device.
        Dim myTransparentColorArgb As Int32 = myTransparentColor.ToArgb

        ' 24 vertices = 6 faces × 4 corners, forming a box 12 wide (x ±6), 8 high (y ±4) and 16
        ' deep (z ±8).
        vbTransparent = New VertexBuffer( _
            GetType(Direct3D.CustomVertex.PositionNormalColored), _
            24, m_D3DDev, Usage.None, _
            Direct3D.CustomVertex.PositionNormalColored.Format, Pool.Managed)
        Dim vtrans() As Direct3D.CustomVertex.PositionNormalColored
        vtrans = DirectCast(vbTransparent.Lock(0, 0), Direct3D.CustomVertex.PositionNormalColored())

        ' Each group of four vertices lies on one face, in the order y = +4, y = -4, z = -8, z =
        ' +8, x = -6, x = +6; all of them share the one colour.
        vtrans(0) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, 4.0F, -8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)
        vtrans(1) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, 4.0F, -8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)
        vtrans(2) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, 4.0F, 8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)
        vtrans(3) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, 4.0F, 8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)

        vtrans(4) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, -4.0F, -8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)
        vtrans(5) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, -4.0F, -8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)
        vtrans(6) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, -4.0F, 8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)
        vtrans(7) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, -4.0F, 8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)

        vtrans(8) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, 4.0F, -8.0F, 1.0F, 0.0F, 1.0F, myTransparentColorArgb)
        vtrans(9) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, -4.0F, -8.0F, 1.0F, 0.0F, 1.0F, myTransparentColorArgb)
        vtrans(10) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, -4.0F, -8.0F, 1.0F, 0.0F, 1.0F, myTransparentColorArgb)
        vtrans(11) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, 4.0F, -8.0F, 1.0F, 0.0F, 1.0F, myTransparentColorArgb)

        vtrans(12) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, 4.0F, 8.0F, 0.0F, 0.0F, 1.0F, myTransparentColorArgb)
        vtrans(13) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, -4.0F, 8.0F, 0.0F, 0.0F, 1.0F, myTransparentColorArgb)
        vtrans(14) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, -4.0F, 8.0F, 0.0F, 0.0F, 1.0F, myTransparentColorArgb)
        vtrans(15) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, 4.0F, 8.0F, 0.0F, 0.0F, 1.0F, myTransparentColorArgb)

        vtrans(16) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, -4.0F, -8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)
        vtrans(17) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, 4.0F, -8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)
        vtrans(18) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, 4.0F, 8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)
        vtrans(19) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, -4.0F, 8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)

        vtrans(20) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, -4.0F, -8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)
        vtrans(21) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, 4.0F, -8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)
        vtrans(22) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, 4.0F, 8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)
        vtrans(23) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, -4.0F, 8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)

        vbTransparent.Unlock()

    End Sub

    ''' <summary>
    ''' Builds the same 24-vertex tinted box as the last part of LoadGeometrySamplesForTesting and
    ''' likewise replaces vbTransparent with a new managed buffer.
    ''' </summary>
    Private Sub LoadGeometryTransparentTriangles()
        Dim myTransparentColor As Drawing.Color = Drawing.Color.FromArgb(100, 128, 200, 128)
        Dim myTransparentColorArgb As Int32 = myTransparentColor.ToArgb

        vbTransparent = New VertexBuffer( _
            GetType(Direct3D.CustomVertex.PositionNormalColored), _
            24, m_D3DDev, Usage.None, _
            Direct3D.CustomVertex.PositionNormalColored.Format, Pool.Managed)
        Dim vtrans() As Direct3D.CustomVertex.PositionNormalColored
        vtrans = DirectCast(vbTransparent.Lock(0, 0), Direct3D.CustomVertex.PositionNormalColored())

        vtrans(0) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, 4.0F, -8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)
        vtrans(1) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, 4.0F, -8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)
        vtrans(2) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, 4.0F, 8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)
        vtrans(3) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, 4.0F, 8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)

        vtrans(4) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, -4.0F, -8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)
        vtrans(5) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, -4.0F, -8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)
        vtrans(6) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, -4.0F, 8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)
        vtrans(7) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, -4.0F, 8.0F, 0.0F, 1.0F, 0.0F, myTransparentColorArgb)

        vtrans(8) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, 4.0F, -8.0F, 1.0F, 0.0F, 1.0F, myTransparentColorArgb)
        vtrans(9) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, -4.0F, -8.0F, 1.0F, 0.0F, 1.0F, myTransparentColorArgb)
        vtrans(10) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, -4.0F, -8.0F, 1.0F, 0.0F, 1.0F, myTransparentColorArgb)
        vtrans(11) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, 4.0F, -8.0F, 1.0F, 0.0F, 1.0F, myTransparentColorArgb)

        vtrans(12) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, 4.0F, 8.0F, 0.0F, 0.0F, 1.0F, myTransparentColorArgb)
        vtrans(13) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, -4.0F, 8.0F, 0.0F, 0.0F, 1.0F, myTransparentColorArgb)
        vtrans(14) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, -4.0F, 8.0F, 0.0F, 0.0F, 1.0F, myTransparentColorArgb)
        vtrans(15) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, 4.0F, 8.0F, 0.0F, 0.0F, 1.0F, myTransparentColorArgb)

        vtrans(16) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, -4.0F, -8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)
        vtrans(17) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, 4.0F, -8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)
        vtrans(18) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, 4.0F, 8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)
        vtrans(19) = New Direct3D.CustomVertex.PositionNormalColored(-6.0F, -4.0F, 8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)

        vtrans(20) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, -4.0F, -8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)
        vtrans(21) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, 4.0F, -8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)
        vtrans(22) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, 4.0F, 8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)
        vtrans(23) = New Direct3D.CustomVertex.PositionNormalColored(6.0F, -4.0F, 8.0F, 1.0F, 0.0F, 0.0F, myTransparentColorArgb)

        vbTransparent.Unlock()

    End Sub

    ''' <summary>
    ''' Copies the concrete-surface mesh into a managed vertex buffer, three vertices per triangle.
    ''' The mesh is held as parallel arrays myConcVertex, myConcNorms and myConcColors, which must
    ''' be filled with at least myConcTrianglesNumber × 3 entries before the call.
    ''' </summary>
    Private Sub LoadGeometryConcreteSurfaces()
        ' Any exception, for example an index past the end of a short array, is caught and
        ' discarded, so the caller gets no sign that the buffer was not filled.
        Try
            ' With zero or fewer triangles the method returns before creating a buffer, so
            ' myConcSurface keeps whatever it held before.
            If Me.myConcTrianglesNumber <= 0 Then Exit Sub

            ' Triangles share no vertices: for example, 10 triangles give a 30-vertex buffer and
            ' read indices 0 to 29 of each array.
            Dim PosXYZSize As Integer = myConcTrianglesNumber * 3

            Me.myConcSurface = New VertexBuffer(GetType(Direct3D.CustomVertex.PositionNormalColored), _
                PosXYZSize, _
                m_D3DDev, _
                Usage.None, _
                Direct3D.CustomVertex.PositionNormalColored.Format, _
                Pool.Managed)
            Dim vCube() As Direct3D.CustomVertex.PositionNormalColored
            vCube = CType(myConcSurface.Lock(0, 0), CustomVertex.PositionNormalColored())

            For p As Integer = 0 To PosXYZSize - 1
                ' Entry p of the position, normal and colour arrays together make vertex p; the
                ' colour value goes into the vertex unchanged.
                vCube(p) = New Direct3D.CustomVertex.PositionNormalColored(Me.myConcVertex(p).X, _
                    Me.myConcVertex(p).Y, Me.myConcVertex(p).Z, Me.myConcNorms(p).X, Me.myConcNorms(p).Y, myConcNorms(p).Z, myConcColors(p))
            Next p
            myConcSurface.Unlock()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Applies the procedure of LoadGeometryConcreteSurfaces to the tendon-end mesh: myTendVertex,
    ''' myTendNorms and myTendColors fill myTendSurface, one vertex per array index and three per
    ''' triangle.
    ''' </summary>
    Private Sub LoadGeometryTendonEndSurfaces()
        Try
            ' A count of zero or less exits early and leaves myTendSurface unchanged; as in the
            ' concrete loader, any exception is swallowed by the empty Catch.
            If Me.myTendTrianglesNumber <= 0 Then Exit Sub

            ' For example, 4 triangles give 12 vertices, read from indices 0 to 11 of each of the
            ' three arrays.
            Dim PosXYZSize As Integer = myTendTrianglesNumber * 3

            Me.myTendSurface = New VertexBuffer(GetType(Direct3D.CustomVertex.PositionNormalColored), _
                PosXYZSize, _
                m_D3DDev, _
                Usage.None, _
                Direct3D.CustomVertex.PositionNormalColored.Format, _
                Pool.Managed)
            Dim vCube() As Direct3D.CustomVertex.PositionNormalColored
            vCube = CType(myTendSurface.Lock(0, 0), CustomVertex.PositionNormalColored())

            For p As Integer = 0 To PosXYZSize - 1
                vCube(p) = New Direct3D.CustomVertex.PositionNormalColored(Me.myTendVertex(p).X, _
                    Me.myTendVertex(p).Y, Me.myTendVertex(p).Z, Me.myTendNorms(p).X, Me.myTendNorms(p).Y, myTendNorms(p).Z, myTendColors(p))
            Next p
            myTendSurface.Unlock()

        Catch ex As Exception

        End Try

    End Sub

End Class
End Namespace
