' Positions the Direct3D camera over the structure and draws a few overlay helpers. The full-view
' routines centre the focus on m_StructureSize, place the eye at a distance taken from the
' structure's diagonal, and build an orthographic or perspective projection to match. Animate then
' steps from the current frustum to the new one before the result is written to m_Eye, m_Focus and
' the device. FindCurrentDistLRTB must run before CalculatepMatrixForFullZoom, because it reads
' the m_ZoomWidth and m_ZoomHeight values that the previous projection left behind. DrawShadow
' blends a screen-sized quad of ShadowVertex data, which ShadowCreated fills when a vertex buffer
' is created.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports System.Threading
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports ZENLELIX.ExtendedTemplates.DX

Namespace DX
    Partial Public Class cGraphicsDX

        '---------------------------------------------------------Dx Declarations


        'new code for zoom back

        Private Structure DXText
            ''' <summary>
            ''' Label record: the string, two 3D points (x1..z1 and x2..z2), a size, an integer
            ''' colour and a rotation angle.
            ''' </summary>
            Dim text As String
            Dim x1 As Double
            Dim y1 As Double
            Dim z1 As Double
            Dim x2 As Double
            Dim y2 As Double
            Dim z2 As Double
            Dim Size As Double
            Dim color As Integer
            Dim angle As Double
        End Structure
        Private Structure MeshVertex

            ''' <summary>
            ''' Field order must match the Format flags (position, normal, one texture coordinate
            ''' pair), because Direct3D reads each vertex in that layout.
            ''' </summary>
            Public p As Vector3
            Public n As Vector3
            Public tu, tv As Single
            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Normal Or VertexFormats.Texture1
        End Structure

        Private Structure ShadowVertex
            ''' <summary>
            ''' With the Transformed flag, p holds screen pixel X and Y, depth Z and reciprocal W,
            ''' and the device skips transformation and lighting; color is the packed ARGB diffuse
            ''' value.
            ''' </summary>
            Dim p As Vector4
            Dim color As Integer
            Public Const Format As VertexFormats = VertexFormats.Transformed Or VertexFormats.Diffuse
        End Structure
        '---------------------------------------------------------Dx Declarations
        Public Function DisplayTextForLegend(ByVal InText As String, ByVal x As Double, ByVal y As Double, ByVal clr As Integer, ByVal Angle As Double, ByVal Justified As String, ByVal isFirstOne As Boolean) As Boolean
            Return True
        End Function

        Private Sub StartSprite()
            ' Takes a snapshot of the device's world, view and projection transforms into matw,
            ' matv and matp before sprite drawing starts.
            matw = m_D3DDev.Transform.World
            matv = m_D3DDev.Transform.View
            matp = m_D3DDev.Transform.Projection

            ' The sprite is created on first use and reused afterwards, so only one Sprite object
            ' is tied to m_D3DDev.
            If TSprite Is Nothing Then
                TSprite = New Sprite(m_D3DDev)
            End If

            ' Must be paired with EndSprite; Direct3D sprites batch their draws between Begin and
            ' End.
            TSprite.Begin(SpriteFlags.AlphaBlend)
        End Sub
        Private Sub EndSprite()
            ' TSprite is only created in StartSprite, so calling this first fails on a null
            ' reference.
            TSprite.End()
        End Sub

        Public Sub DrawShadow()

            ' Turn off the z-buffer.
            m_D3DDev.RenderState.ZBufferEnable = False

            ' Turn on stencil buffer for this object. This sets the stencil
            ' buffer to 1 wherever an object is, so we can use that for
            ' stencil testing when drawing the shadow.
            m_D3DDev.RenderState.StencilEnable = True

            ' Disable fog for the stencil drawing.
            m_D3DDev.RenderState.FogEnable = False

            ' Turn on blending factor, so we can do transparency for shadows.
            m_D3DDev.RenderState.AlphaBlendEnable = True
            ' Source and destination weights come from the device's blend-factor render state,
            ' which this method does not set.
            m_D3DDev.RenderState.SourceBlend = Blend.BlendFactor
            m_D3DDev.RenderState.DestinationBlend = Blend.InvBlendFactor

            ' Set the colors the way we want them. Note that we are not using
            ' lighting, so we just want the intensity of the texture.
            m_D3DDev.TextureState(0).ColorArgument1 = TextureArgument.TFactor
            m_D3DDev.TextureState(0).ColorArgument2 = TextureArgument.Diffuse
            ' Colour is the texture factor modulated by the vertex diffuse, which ShadowCreated
            ' sets to black with alpha 0x7F.
            m_D3DDev.TextureState(0).ColorOperation = TextureOperation.Modulate

            ' Do the same for the alpha channel, since we are using transparency here.
            m_D3DDev.TextureState(0).AlphaArgument1 = TextureArgument.TFactor
            m_D3DDev.TextureState(0).AlphaArgument2 = TextureArgument.Diffuse
            m_D3DDev.TextureState(0).AlphaOperation = TextureOperation.Modulate

            ' Draw only where the stencil value is at least 1.
            m_D3DDev.RenderState.ReferenceStencil = 1
            ' LessEqual compares the reference 1 against the stored value, so pixels pass only
            ' where the stencil is 1 or more; Keep leaves the stencil contents unchanged.
            m_D3DDev.RenderState.StencilFunction = Microsoft.DirectX.Direct3D.Compare.LessEqual
            m_D3DDev.RenderState.StencilPass = StencilOperation.Keep


            ' Set the vertex format to something we can use.
            m_D3DDev.VertexFormat = ShadowVertex.Format

            ' Set the stream (containing the vertex information).
            m_D3DDev.SetStreamSource(0, squareVertexBuffer, 0)

            ' Draw the square for the shadow which will get stencilbuffered to cover
            ' anything hidden behind the shadow on the scene.
            m_D3DDev.DrawPrimitives(PrimitiveType.TriangleStrip, 0, 2)

            ' Restore the render states.
            m_D3DDev.RenderState.ZBufferEnable = True
            ' These states are set to fixed values (z-buffer and fog on, stencil and blending
            ' off), not to whatever they held before the call.
            m_D3DDev.RenderState.StencilEnable = False
            m_D3DDev.RenderState.FogEnable = True
            m_D3DDev.RenderState.AlphaBlendEnable = False
        End Sub

        Private Sub ShadowCreated(ByVal sender As Object, ByVal e As EventArgs)
            ' Matches the EventHandler signature, so the buffer to fill arrives as sender.
            Dim vb As VertexBuffer = CType(sender, VertexBuffer)

            ' Locks the whole buffer as a ShadowVertex array; the code below writes indices 0 to
            ' 3, so the buffer must hold at least four vertices.
            Dim data As ShadowVertex() = CType(vb.Lock(0, LockFlags.None), ShadowVertex())

            Dim width As Single = m_D3DDev.PresentationParameters.BackBufferWidth
            Dim height As Single = m_D3DDev.PresentationParameters.BackBufferHeight

            ' Corners in pixels: bottom-left, top-left, bottom-right, top-right. Drawn as a
            ' two-triangle strip, they give triangles 0-1-2 and 1-2-3, which cover the whole back
            ' buffer.
            data(0).p = New Vector4(0, height, 0, 1)
            data(1).p = New Vector4(0, 0, 0, 1)
            data(2).p = New Vector4(width, height, 0, 1)
            data(3).p = New Vector4(width, 0, 0, 1)

            ' Packed ARGB: black with alpha 0x7F, about half of 255.
            data(0).color = &H7F000000
            data(1).color = &H7F000000
            data(2).color = &H7F000000
            data(3).color = &H7F000000

            ' The buffer has to be unlocked before DrawShadow can draw from it.
            vb.Unlock()
        End Sub
        ''' <summary>
        ''' Returns the far distance as the structure diagonal, raised to at least
        ''' m_MinFarDistanceLimit, and returns the near distance through NearDistance.
        ''' </summary>
        Public Function GetSuitableEyeDistanceFromFocus(ByRef NearDistance As Single) As Single

            Dim diff As Single

            diff = m_StructureSize.GetDiagonal()

            ' The near distance starts at 1 and is only lowered, never raised, by
            ' m_MaxNearDistanceLimit.
            NearDistance = 1


            If NearDistance > m_MaxNearDistanceLimit Then
                NearDistance = m_MaxNearDistanceLimit
            End If

            ' Example: diagonal 40 with m_MinFarDistanceLimit 100 returns 100; diagonal 500
            ' returns 500.
            If diff < m_MinFarDistanceLimit Then
                diff = m_MinFarDistanceLimit
            End If

            Return diff


        End Function

        ''' <summary>
        ''' InHeight cancels out, so the result equals InMaxDist / inCameraDistance. Double division
        ''' by zero gives Infinity or NaN instead of throwing, so those cases do not reach the
        ''' Catch.
        ''' </summary>
        Public Function CalculateFarEndFactor(ByVal InHeight As Double, ByVal inCameraDistance As Double, ByVal InMaxDist As Double) As Double
            Try
                Dim OutValue As Double
                ' Example: height 5, distance 50, max 200 gives 5 / 50 * 200 = 20, then 20 / 5 =
                ' 4.
                OutValue = InHeight / inCameraDistance * InMaxDist
                OutValue = OutValue / InHeight
                Return OutValue
            Catch ex As Exception
                Return 1
            End Try
        End Function


        ''' <summary>
        ''' Computes the full-view eye, focus and view matrix. initialDistance is ByRef, and the
        ''' caller gets back the distance that was actually used.
        ''' </summary>
        Private Function CalCulateEyeAndFocusPositionsForFullZoom(ByRef vMatrix As Matrix, ByRef iEye As Vector3, ByRef iFocus As Vector3, ByRef initialDistance As Double) As Boolean

            Dim EyeTemp As Vector3
            Dim FocusTemp As Vector3

            iEye = New Vector3(-initialDistance, -initialDistance, initialDistance)
            iFocus = New Vector3(0, 0, 0)

            ' The focus goes to the centre of the structure's X and Y extent.
            iFocus.X = (m_StructureSize.xMin + m_StructureSize.xMax) / 2
            iFocus.Y = (m_StructureSize.yMin + m_StructureSize.yMax) / 2

            ' ISO views use at least 0.75 of the diagonal and put focus Z on ModelDatum.
            ' Orthographic views (m_AperAngle 0) use at least the full diagonal. Perspective views
            ' ignore the value passed in and take m_CameraDistance.
            If m_OrthoView = eOrtho.ISO Or m_OrthoView = eOrtho.ISO2 Then

                iFocus.Z = ModelDatum
                initialDistance = Math.Max(m_StructureSize.GetDiagonal() * 0.75, initialDistance)

            Else
                iFocus.Z = (m_StructureSize.zMin + m_StructureSize.zMax) / 2
                If m_AperAngle = 0 Then
                    initialDistance = Math.Max(m_StructureSize.GetDiagonal(), initialDistance)

                Else
                    initialDistance = m_CameraDistance

                End If
            End If

            ' In ISO views the eye sits straight above the focus on +Z; GetCameraVector then
            ' returns +Y as the up vector, since +Z would be parallel to the line of sight.
            If m_OrthoView = eOrtho.ISO Or m_OrthoView = eOrtho.ISO2 Then
                iFocus.Z = ModelDatum
                iEye.X = iFocus.X
                iEye.Y = iFocus.Y
                iEye.Z = iFocus.Z + initialDistance
            Else
                ' Provisional eye from m_PlanAngle and m_ElevAngle in degrees; outside the
                ' user-plane case it is replaced below.
                iEye.X = iFocus.X + initialDistance * System.Math.Cos(m_PlanAngle * System.Math.PI / 180) * System.Math.Cos(m_ElevAngle * System.Math.PI / 180)
                iEye.Y = iFocus.Y + initialDistance * System.Math.Sin(m_PlanAngle * System.Math.PI / 180) * System.Math.Cos(m_ElevAngle * System.Math.PI / 180)
                iEye.Z = iFocus.Z + initialDistance * System.Math.Sin(m_ElevAngle * System.Math.PI / 180)
                Dim Dist As Double
                Dist = Math.Sqrt(Math.Pow(m_Eye.X - m_Focus.X, 2) + Math.Pow(m_Eye.Y - m_Focus.Y, 2) + Math.Pow(m_Eye.Z - m_Focus.Z, 2))
                Dim diffx, diffy, diffz As Double
                Dim userDiffX, userDiffY, userDiffZ As Double
                ' With a user plane, m_Eye is set back to m_Focus plus its own offset, and iEye
                ' keeps the angle-based position computed above.
                If Me.IsUserPlaneActive = True Then
                    userDiffX = -m_Focus.X + m_Eye.X
                    userDiffY = -m_Focus.Y + m_Eye.Y
                    userDiffZ = -m_Focus.Z + m_Eye.Z
                Else
                    diffx = m_Eye.X - m_Focus.X
                    diffy = m_Eye.Y - m_Focus.Y
                    diffz = m_Eye.Z - m_Focus.Z
                End If
                ' Horizontal length of the current eye offset; it is 0 in the user-plane case,
                ' because diffx and diffy are not assigned there.
                Dim distXY As Double = Math.Sqrt((Math.Pow(diffx, 2)) + (Math.Pow(diffy, 2)))
                Dim angleElev As Double = 0

                Try
                    angleElev = Math.Acos(diffz / Dist)
                Catch ex As Exception

                End Try

                Dim savedangle As Double
                savedangle = angleElev


                ' plan is the XY azimuth of the current offset. elev is measured from +Z, because
                ' diffz is passed as the x argument; cos gives the vertical part and sin the
                ' horizontal part. Example: offset (10, 0, 10) gives plan 0 and elev π/4.
                Dim plan As Double = CalCulateAngle2(diffx, diffy)
                Dim elev As Double = CalCulateAngle2(diffz, distXY)
                savedangle = elev


                If elev <= -System.Math.PI Then

                    elev = -savedangle
                End If

                If elev >= (System.Math.PI) Then

                    plan = plan
                End If
                If Me.IsUserPlaneActive = True Then
                    diffx = Dist * (System.Math.Abs(System.Math.Sin(elev))) * System.Math.Cos(plan)
                    diffy = Dist * (System.Math.Abs(System.Math.Sin(elev))) * System.Math.Sin(plan)
                    diffz = Dist * (System.Math.Cos(elev))

                    m_Eye.X = m_Focus.X + userDiffX
                    m_Eye.Y = m_Focus.Y + userDiffY
                    m_Eye.Z = m_Focus.Z + userDiffZ
                Else

                    ' Keeps the current viewing direction but moves the eye to initialDistance
                    ' from the new focus. Continuing the example with distance 100, the eye is
                    ' focus + (70.7, 0, 70.7).
                    iEye.X = iFocus.X + initialDistance * (System.Math.Abs(System.Math.Sin(elev))) * System.Math.Cos(plan)
                    iEye.Y = iFocus.Y + initialDistance * (System.Math.Abs(System.Math.Sin(elev))) * System.Math.Sin(plan)
                    iEye.Z = iFocus.Z + initialDistance * (System.Math.Cos(elev))
                End If

            End If
            EyeTemp = iEye
            FocusTemp = iFocus

            vMatrix = New Matrix
            ' The view matrix uses the up vector from GetCameraVector, through the two-vector
            ' LookAt overload.
            vMatrix = LookAt(EyeTemp, FocusTemp)

            Return True

        End Function


        ''' <summary>
        ''' Builds the full-view projection and returns through ByRef the far distance and the l, r,
        ''' t, b bounds that Animate interpolates toward. It also updates m_ZoomFactor, m_ZoomWidth
        ''' and m_ZoomHeight.
        ''' </summary>
        Private Function CalculatepMatrixForFullZoom(ByRef pMatrix As Matrix, ByRef picDX As PictureBox, ByRef initialDistance As Double, ByRef dist As Single, ByRef l As Single, ByRef r As Single, ByRef t As Single, ByRef b As Single) As Boolean

            Dim LteenBy2 As Single

            ' dist receives the far plane, and LteenBy2 receives the near distance.
            dist = GetSuitableEyeDistanceFromFocus(LteenBy2) 'ok



            If m_OrthoView = eOrtho.ISO Or m_OrthoView = eOrtho.ISO2 Or m_AperAngle = 0 Then
                ' The structure's XY extents with a 20% margin.
                Dim dx As Double = (-m_StructureSize.xMin + m_StructureSize.xMax) * 1.2
                Dim dy As Double = (-m_StructureSize.yMin + m_StructureSize.yMax) * 1.2

                ' Orthographic view with m_OrthoView 0: the width is the 3D diagonal plus 20%, and
                ' the height follows the picture's aspect. Example: diagonal 100 on 800×600 gives
                ' dx 120 and dy 90.
                If m_AperAngle = 0 AndAlso m_OrthoView = 0 Then
                    dx = Math.Sqrt(Math.Pow(m_StructureSize.xMin - m_StructureSize.xMax, 2) + _
                    Math.Pow(m_StructureSize.yMin - m_StructureSize.yMax, 2) + _
                    Math.Pow(m_StructureSize.zMin - m_StructureSize.zMax, 2)) * 1.2
                    dy = dx / picDX.Width * picDX.Height
                End If

                ' A flat structure with zero extent falls back to a box one pixel per unit,
                ' centred on the origin.
                If dx = 0 Or dy = 0 Then
                    l = -picDX.Width / 2
                    r = picDX.Width / 2
                    t = picDX.Height / 2
                    b = -picDX.Height / 2
                Else
                    Dim halfDx As Double = -dx / 2
                    Dim halfDX2 As Double = dx / 2
                    Dim halfDY As Double = dy / 2
                    Dim halfDY2 As Double = -dy / 2

                    l = halfDx
                    r = halfDX2
                    t = halfDY
                    b = halfDY2
                End If
                ' The orthographic near plane is fixed at 0.1; the far plane is the distance from
                ' GetSuitableEyeDistanceFromFocus.
                pMatrix = Matrix.OrthoOffCenterRH(l, r, b, t, 0.1, dist)

            Else
                ' The perspective bounds come from GetProjectionMatrixValuesFor3D, with LteenBy2
                ' as the near plane.
                GetProjectionMatrixValuesFor3D(picDX.Height, picDX.Width, l, r, t, b, LteenBy2)
                pMatrix = Matrix.PerspectiveOffCenterRH(l, r, b, t, LteenBy2, dist)


            End If

            ' World units per pixel. Example: l −60, r 60 on an 800-pixel-wide picture gives 0.15,
            ' so m_ZoomWidth is 120 and m_ZoomHeight is 600 × 0.15 = 90.
            m_ZoomFactor = (-l + r) / picDX.Width
            m_ZoomHeight = picDX.Height * m_ZoomFactor
            m_ZoomWidth = picDX.Width * m_ZoomFactor

            Return True

        End Function


        ''' <summary>
        ''' Full view that returns the previous DX, DY, eye and focus through ByRef arguments, so
        ''' the caller keeps the state from before the zoom.
        ''' </summary>
        Public Function PerformFullView(ByRef DXPreviousCurrentDX As Double, ByRef DXPreviousCurrentDY As Double, ByRef DXPreviousEye As Vector3, ByRef DXPreviousFocus As Vector3, ByRef initialDistance As Double, ByRef picDX As PictureBox) As Boolean

            Dim DoAnimation As Integer = 1

            DXPreviousCurrentDX = m_DX
            DXPreviousCurrentDY = m_DY
            DXPreviousEye = m_Eye
            DXPreviousFocus = m_Focus


            Dim currentDist, currentL, currentR, currentT, currentB As Single
            ' The local names are shifted one place from FindCurrentDistLRTB's parameters
            ' (currentB receives dist, currentDist receives l, and so on). Animate receives them
            ' in the same shifted order, so each value lands on the matching Prev parameter; keep
            ' both calls in step.
            FindCurrentDistLRTB(picDX, currentB, currentDist, currentL, currentR, currentT)


            Dim vMatrix As Matrix
            Dim EyeTemp As Vector3
            Dim FocusTemp As Vector3

            CalCulateEyeAndFocusPositionsForFullZoom(vMatrix, EyeTemp, FocusTemp, initialDistance)

            Dim pMatrix As Matrix
            Dim dist, l, r, t, b As Single


            CalculatepMatrixForFullZoom(pMatrix, picDX, initialDistance, dist, l, r, t, b)

            ' DoAnimation is fixed at 1, so this overload always animates.
            If DoAnimation Then
                Animate(DXPreviousEye, DXPreviousFocus, EyeTemp, FocusTemp, currentB, currentDist, currentL, currentR, currentT, dist, l, r, t, b)
            End If

            'graphic reset
            m_Eye = EyeTemp
            ' Camera state is written only after the animation ends, so Animate works from the
            ' values passed to it rather than from these fields.
            m_Focus = FocusTemp

            ChangeProjection(pMatrix)
            ' The pan offsets are cleared after the projection change and before the view change
            ' and the final render.
            Me.m_DX = 0
            Me.m_DY = 0
            ChangeView(vMatrix)

            oneFrameRender()
            Return True


        End Function

        ''' <summary>
        ''' Keeps the current eye and moves the focus to the given point. It also applies the
        ''' full-view projection, so the zoom is reset as well.
        ''' </summary>
        Public Function MoveFocus(ByVal InX As Double, ByVal InY As Double, ByVal InZ As Double, Optional ByVal DoAnimation As Boolean = True) As Boolean

            m_DXPreviousCurrentDX = m_DX
            m_DXPreviousCurrentDY = m_DY
            m_DXPreviousEye = m_Eye
            m_DXPreviousFocus = m_Focus

            Dim currentDist, currentL, currentR, currentT, currentB As Single
            FindCurrentDistLRTB(rTarget2, currentB, currentDist, currentL, currentR, currentT)
            Dim initialDistance As Double
            Dim vMatrix As Matrix
            Dim EyeTemp As New Vector3(m_DXPreviousEye.X, m_DXPreviousEye.Y, m_DXPreviousEye.Z)
            ' The coordinates are narrowed to Single, as Vector3 requires.
            Dim FocusTemp As New Vector3(CSng(InX), CSng(InY), CSng(InZ))
            Dim EyeLocalTemp As Vector3 = EyeTemp
            Dim FocusLocalTemp As Vector3 = FocusTemp
            vMatrix = New Matrix
            vMatrix = LookAt(EyeLocalTemp, FocusLocalTemp)

            Dim pMatrix As Matrix
            Dim dist, l, r, t, b As Single
            ' initialDistance is still 0 here; CalculatepMatrixForFullZoom reads the structure and
            ' view settings instead.
            CalculatepMatrixForFullZoom(pMatrix, rTarget2, initialDistance, dist, l, r, t, b)
            If DoAnimation Then
                Animate(m_DXPreviousEye, m_DXPreviousFocus, EyeTemp, FocusTemp, currentB, currentDist, currentL, currentR, currentT, dist, l, r, t, b)
            End If

            'graphic reset
            m_Eye = EyeTemp
            m_Focus = FocusTemp

            ChangeProjection(pMatrix)
            Me.m_DX = 0
            Me.m_DY = 0
            ChangeView(vMatrix)
            oneFrameRender()
            Return True

        End Function
        ''' <summary>
        ''' Same flow as the other PerformFullView overload, but it saves the previous state into
        ''' the m_DXPrevious fields and uses rTarget2; animation is optional.
        ''' </summary>
        Public Function PerformFullView(ByRef initialDistance As Double, Optional ByVal DoAnimation As Boolean = True) As Boolean
            m_DXPreviousCurrentDX = m_DX
            m_DXPreviousCurrentDY = m_DY
            m_DXPreviousEye = m_Eye
            m_DXPreviousFocus = m_Focus


            Dim currentDist, currentL, currentR, currentT, currentB As Single
            ' The same shifted ByRef order as in the other overload; Animate below depends on it.
            FindCurrentDistLRTB(rTarget2, currentB, currentDist, currentL, currentR, currentT)

            Dim vMatrix As Matrix
            Dim EyeTemp As Vector3
            Dim FocusTemp As Vector3

            CalCulateEyeAndFocusPositionsForFullZoom(vMatrix, EyeTemp, FocusTemp, initialDistance)

            Dim pMatrix As Matrix
            Dim dist, l, r, t, b As Single

            CalculatepMatrixForFullZoom(pMatrix, rTarget2, initialDistance, dist, l, r, t, b)

            If DoAnimation Then
                Animate(m_DXPreviousEye, m_DXPreviousFocus, EyeTemp, FocusTemp, currentB, currentDist, currentL, currentR, currentT, dist, l, r, t, b)
            End If

            'graphic reset
            m_Eye = EyeTemp
            m_Focus = FocusTemp

            ChangeProjection(pMatrix)
            Me.m_DX = 0
            Me.m_DY = 0
            ChangeView(vMatrix)
            oneFrameRender()
            Return True


        End Function


        ''' <summary>
        ''' Blocks the caller for about one second. It renders up to Steps frames, linearly
        ''' interpolating eye, focus, frustum bounds and far distance from the Prev values to the
        ''' Cur values.
        ''' </summary>
        Public Function Animate(ByVal PrevEye As Vector3, ByVal PrevFocus As Vector3, ByVal CurEye As Vector3, ByVal CurFocus As Vector3, ByVal PrevDist As Single, ByVal PrevL As Single, ByVal PrevR As Single, ByVal PrevT As Single, ByVal PrevB As Single, ByVal CurDist As Single, ByVal CurL As Single, ByVal CurR As Single, ByVal CurT As Single, ByVal CurB As Single) As Boolean
            Dim i As Integer
            Dim l, r, t, b, dist As Single
            Dim timer, lastTimer As Integer

            Dim Steps As Integer = 10

            i = 0
            lastTimer = 0
            timer = Environment.TickCount

            ' The step index comes from elapsed time rather than from a counter, so the loop ends
            ' once about 900 ms have passed, however fast frames render.
            While i <= Steps - 1
                ' Example: 250 ms elapsed gives 2.5, which CInt rounds to the even value 2, so i =
                ' 3 and the fraction is 0.3.
                i = CInt((Environment.TickCount - timer) / 100) + 1

                ' A frame is rendered only when the time step advances; a slow frame can cause
                ' intermediate steps to be skipped.
                If lastTimer < i Then
                    lastTimer = i

                    Dim Local_Eye As New Vector3(PrevEye.X + (CurEye.X - PrevEye.X) / Steps * i, PrevEye.Y + (CurEye.Y - PrevEye.Y) / Steps * i, PrevEye.Z + (CurEye.Z - PrevEye.Z) / Steps * i)
                    Dim Local_Focus As New Vector3(PrevFocus.X + (CurFocus.X - PrevFocus.X) / Steps * i, PrevFocus.Y + (CurFocus.Y - PrevFocus.Y) / Steps * i, PrevFocus.Z + (CurFocus.Z - PrevFocus.Z) / Steps * i)

                    Dim Local_vmatrix As New Matrix
                    Local_vmatrix = LookAt(Local_Eye, Local_Focus)


                    ' Each bound moves i/Steps of the way from its Prev value to its Cur value.
                    l = PrevL + (CurL - PrevL) / Steps * i
                    r = PrevR + (CurR - PrevR) / Steps * i
                    t = PrevT + (CurT - PrevT) / Steps * i
                    b = PrevB + (CurB - PrevB) / Steps * i
                    dist = PrevDist + (CurDist - PrevDist) / Steps * i


                    Dim Local_Pmatrix As Matrix
                    ' The perspective near plane is fixed at 1 here, while
                    ' CalculatepMatrixForFullZoom uses the near distance from
                    ' GetSuitableEyeDistanceFromFocus.
                    If m_OrthoView = eOrtho.ISO Or m_OrthoView = eOrtho.ISO2 Or m_AperAngle = 0 Then
                        Local_Pmatrix = Matrix.OrthoOffCenterRH(l, r, b, t, 0.1, dist)
                    Else
                        Local_Pmatrix = Matrix.PerspectiveOffCenterRH(l, r, b, t, 1, dist)
                    End If

                    ChangeProjection(Local_Pmatrix)

                    ChangeView(Local_vmatrix)

                    oneFrameRender()


                End If
                Dim j As Integer = Environment.TickCount

            End While

            Return True

        End Function
        ''' <summary>
        ''' Rebuilds the current frustum from the zoom and projection offsets so that Animate has a
        ''' starting point. The near distance is discarded.
        ''' </summary>
        Public Function FindCurrentDistLRTB(ByRef picDX As PictureBox, ByRef dist As Single, ByRef l As Single, ByRef r As Single, ByRef t As Single, ByRef b As Single) As Boolean
            Dim nearDist, dxProjTemp, dyProjTemp, ZoomWidthTemp, ZoomHeightTemp As Single
            dist = GetSuitableEyeDistanceFromFocus(nearDist) 'ok
            If m_OrthoView = eOrtho.ISO Or m_OrthoView = eOrtho.ISO2 Or m_AperAngle = 0 Then
                Dim OrthoZoomFactorTemp As Double = Me.ZoomFactorX
                ' Multiplying and dividing by the same width leaves DXProjection as it was, except
                ' that a zero width gives NaN.
                dxProjTemp = Me.DXProjection * picDX.Width / picDX.Width
                dyProjTemp = Me.DyProjection * picDX.Height / picDX.Height
                ' Example: width 800, zoom 0.1 and DXProjection 0.05 give l = −40 − 4 = −44 and r
                ' = 36. The X offset is subtracted, while the Y offset is added to t and b.
                l = -picDX.Width / 2 * OrthoZoomFactorTemp - dxProjTemp * picDX.Width * OrthoZoomFactorTemp
                r = picDX.Width / 2 * OrthoZoomFactorTemp - dxProjTemp * picDX.Width * OrthoZoomFactorTemp
                t = picDX.Height / 2 * OrthoZoomFactorTemp + dyProjTemp * picDX.Height * OrthoZoomFactorTemp
                b = -picDX.Height / 2 * OrthoZoomFactorTemp + dyProjTemp * picDX.Height * OrthoZoomFactorTemp
            Else
                Dim OrthoZoomFactorTemp As Double = Me.ZoomFactorX
                dxProjTemp = Me.DXProjection * picDX.Width / picDX.Width
                dyProjTemp = Me.DyProjection * picDX.Height / picDX.Height
                ' Perspective views take their extent from m_ZoomWidth and m_ZoomHeight, as set by
                ' CalculatepMatrixForFullZoom, instead of pixel size times zoom.
                ZoomWidthTemp = m_ZoomWidth
                ZoomHeightTemp = m_ZoomHeight
                l = -ZoomWidthTemp / 2 - (dxProjTemp * OrthoZoomFactorTemp * picDX.Width)
                r = ZoomWidthTemp / 2 - (dxProjTemp * OrthoZoomFactorTemp * picDX.Width)
                t = ZoomHeightTemp / 2 + (dyProjTemp * OrthoZoomFactorTemp * picDX.Height)
                b = -ZoomHeightTemp / 2 + (dyProjTemp * OrthoZoomFactorTemp * picDX.Height)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Right-handed look-at from V1 (eye) to V2 (focus), with the up vector chosen by
        ''' GetCameraVector.
        ''' </summary>
        Public Overloads Function LookAt(ByVal V1 As Vector3, ByVal V2 As Vector3) As Matrix

            Dim Vector As Vector3 = GetCameraVector()
            Dim Lookatmatrix As New Matrix

            Return Matrix.LookAtRH(V1, V2, Vector)

        End Function


        Private Overloads Function LookAt(ByVal Eyex As Single, ByVal EyeY As Single, ByVal EyeZ As Single, ByVal FocusX As Single, ByVal FocusY As Single, ByVal FocusZ As Single) As Matrix


            Dim Vector As Vector3 = GetCameraVector()
            Dim Lookatmatrix As New Matrix

            Return Matrix.LookAtRH(New Vector3(Eyex, EyeY, EyeZ), New Vector3(FocusX, FocusY, FocusZ), Vector)

        End Function

        ''' <summary>
        ''' Same as the other overloads, but the caller supplies the up vector in V3.
        ''' </summary>
        Private Overloads Function LookAt(ByVal V1 As Vector3, ByVal V2 As Vector3, ByVal V3 As Vector3) As Matrix

            Dim Lookatmatrix As New Matrix

            Return Matrix.LookAtRH(V1, V2, V3)

        End Function

        ''' <summary>
        ''' Up vector for LookAt: +Y in ISO views and +Z otherwise.
        ''' </summary>
        Public Function GetCameraVector() As Vector3
            Dim result As Vector3
            If m_OrthoView = eOrtho.ISO Or m_OrthoView = eOrtho.ISO2 Or IsUserPlaneWithAxes Then
                If Not IsUserPlaneWithAxes Then
                    result = New Vector3(0, 1, 0)
                End If
            Else
                If Not IsUserPlaneActive Then
                    result = New Vector3(0, 0, 1)
                End If
            End If
            ' When IsUserPlaneWithAxes is set, or when a user plane is active in a non-ISO view,
            ' result keeps its default value, the zero vector.
            Return result
        End Function

        ''' <summary>
        ''' Unpacks an integer laid out as blue × 65536 + green × 256 + red, and returns a colour
        ''' with alpha Tfactor.
        ''' </summary>
        Public Function ConvertIntegerToColor(ByVal InColor As Integer, Optional ByVal Tfactor As Integer = 255) As Drawing.Color
            Dim OutColor As Drawing.Color = Nothing
            Try
                Dim Outcolorr, Outcolorg, Outcolorb As Integer
                ' Example: 33023 gives blue 0, a remainder of 33023, green 33023 \ 256 = 128 and
                ' red 255, so the colour is (255, 128, 0).
                Outcolorb = InColor \ 256 \ 256
                Dim cc2 As Double = InColor - (Outcolorb * 256 * 256)
                Outcolorg = CInt(cc2) \ 256
                Outcolorr = cc2 - (Outcolorg * 256)
                ' Only blue is clamped to 255; red and green only pass through Abs, so FromArgb
                ' can throw on out-of-range input.
                Outcolorb = Math.Min(Math.Abs(Outcolorb), 255)
                OutColor = System.Drawing.Color.FromArgb(Tfactor, Math.Abs(Outcolorr), Math.Abs(Outcolorg), Math.Abs(Outcolorb))
            Catch ex As Exception
                ' On any exception the method returns the default Color value that OutColor was
                ' initialised with.
                Return OutColor
            End Try
            Return OutColor
        End Function
        ''' <summary>
        ''' Angle of the vector (xDiff, yDiff), counter-clockwise from +X, in the range [0, 2π).
        ''' </summary>
        Public Shared Function CalCulateAngle2(ByVal xDiff As Double, ByVal yDiff As Double) As Double
            Dim tempAngle As Double
            Dim OutAngle As Double
            Dim Pe As Double = System.Math.PI
            ' Vectors on an axis are handled before Atan to avoid dividing by zero. For (0, 0),
            ' the first block gives π/2 and the second overwrites it with 0.
            If (xDiff = 0) Then
                If (yDiff >= 0) Then
                    tempAngle = Pe / 2
                Else
                    tempAngle = Pe / 2 * 3
                End If
            End If

            If (yDiff = 0) Then
                If (xDiff >= 0) Then
                    tempAngle = 0
                Else
                    tempAngle = Pe
                End If
            End If

            If (xDiff <> 0 And yDiff <> 0) Then
                ' Atan alone only covers two quadrants, so its absolute value is mapped per
                ' quadrant. Example: (−1, 1) gives π − π/4 = 3π/4, and (1, −1) gives 2π − π/4 =
                ' 7π/4.
                tempAngle = System.Math.Atan(yDiff / xDiff)
                If (xDiff > 0 And yDiff > 0) Then
                    tempAngle = (System.Math.Abs(tempAngle))
                End If
                If (xDiff < 0 And yDiff > 0) Then
                    tempAngle = Pe - (System.Math.Abs(tempAngle))
                End If

                If (xDiff < 0 And yDiff < 0) Then
                    tempAngle = Pe + (System.Math.Abs(tempAngle))
                End If

                If (xDiff > 0 And yDiff < 0) Then
                    tempAngle = ((2 * Pe) - (System.Math.Abs(tempAngle)))
                End If
            End If

            OutAngle = tempAngle
            Return OutAngle


        End Function


    End Class
End Namespace
