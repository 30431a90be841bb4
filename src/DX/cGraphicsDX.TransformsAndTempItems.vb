' Converts between model, camera and screen coordinates for the Direct3D device, and holds the
' scratch geometry kept alongside the model. Zooming moves m_Eye along the line to m_Focus and
' rebuilds the view through LookAt and ChangeView. For isometric or zero-aperture views it also
' rebuilds an orthographic box scaled by m_ZoomFactor, a value SetNearAndFarDistance sets as well.
' The screen-to-model functions unproject a pixel at depth 0 and depth 1 through the device's
' current viewport, projection, view and world transforms, then cut that ray with a plane, so
' those transforms must already be in place. The temp line, triangle and text stores are arrays
' whose items are columns from index 1 up; each add grows them by one column, and
' DXInitializeTempLinesAndTexts empties them.
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Runtime.InteropServices
Imports System.Math
Imports ZENLELIX.ZENLELIXCommon

imports ZENLELIX.ExtendedTemplates.DX

Namespace DX
Partial Public Class cGraphicsDX

    ''' <summary>
    ''' Zooms by one fixed 5% step, and only the sign of Increment picks the direction. Any
    ''' exception inside the Try is swallowed, and a frame is still rendered and True returned.
    ''' </summary>
    Public Function DXZoomInOrOut(ByVal ipw As Integer, ByVal SourcePw As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Increment As Integer) As Boolean
        Dim tmpdisteyefocus As Double
        Dim tmpdisteye As Double
        Dim newsetup As Matrix
        Dim neweyedist As Double
        Dim oldDX As Single
        Dim oldDY As Single
        Dim l_width As Single
        Dim l_iwidth As Single
        Dim l_height As Single
        Dim l_iheight As Single
        Dim ZoomFactor As Double

        Try
            ' This is the distance from the eye to the focus. It is floored at 1 so the ratio
            ' below never divides by zero, and an eye almost on the focus still moves.
            tmpdisteyefocus = Math.Sqrt((m_Eye.X - m_Focus.X) ^ 2 + (m_Eye.Y - m_Focus.Y) ^ 2 + (m_Eye.Z - m_Focus.Z) ^ 2)
            If tmpdisteyefocus < 1 Then tmpdisteyefocus = 1
            ' A negative Increment zooms out: the eye moves 5% farther and m_ZoomFactor grows by
            ' the same ratio. Otherwise both shrink. Example: a distance of 200 becomes 210 out or
            ' about 190.48 in.
            If Increment < 0 Then ' zoom out
                tmpdisteye = tmpdisteyefocus * 1.05
                m_ZoomFactor = m_ZoomFactor * 1.05
            Else
                tmpdisteye = tmpdisteyefocus / 1.05
                m_ZoomFactor = m_ZoomFactor / 1.05
            End If

            ' Scales the eye-to-focus offset by tmpdisteye/tmpdisteyefocus, so the eye slides
            ' along its viewing direction while the focus stays put. Example: eye (0,0,200), focus
            ' at the origin, zoom out gives ratio 1.05 and eye (0,0,210).
            m_Eye.X = m_Focus.X + tmpdisteye / tmpdisteyefocus * (m_Eye.X - m_Focus.X)
            m_Eye.Y = m_Focus.Y + tmpdisteye / tmpdisteyefocus * (m_Eye.Y - m_Focus.Y)
            m_Eye.Z = m_Focus.Z + tmpdisteye / tmpdisteyefocus * (m_Eye.Z - m_Focus.Z)
            Dim eye As Vector3
            eye = New Vector3(m_Eye.X, m_Eye.Y, m_Eye.Z)
            Dim Focus As Vector3
            Focus = New Vector3(m_Focus.X, m_Focus.Y, m_Focus.Z)
            Dim newViewMatrix As Matrix
            newViewMatrix = New Matrix
            ' The view matrix is rebuilt from the moved eye and the unchanged focus, and handed to
            ' ChangeView before the projection is touched.
            newViewMatrix = LookAt(eye, Focus)
            ChangeView(newViewMatrix)

            ' Only isometric views or a zero aperture angle get a new orthographic box here. Under
            ' an orthographic projection, moving the eye alone does not change the size of what is
            ' seen, so the box itself must shrink or grow.
            If m_OrthoView = eOrtho.ISO Or m_OrthoView = eOrtho.ISO2 Or m_AperAngle = 0 Then
                ZoomFactor = m_ZoomFactor

                ' The far plane of the box comes from GetSuitableEyeDistanceFromFocus, while the
                ' near plane is fixed at 0.1.
                neweyedist = GetSuitableEyeDistanceFromFocus(Nothing)
                oldDX = m_DX
                oldDY = m_DY
                ' The box spans Width×ZoomFactor by Height×ZoomFactor world units, shifted by m_DX
                ' and m_DY times the viewport size in the same units. Example: Width 800,
                ' ZoomFactor 0.5 and m_DX 0.1 give left -240 and right 160.
                l_iwidth = (-Width / 2) * ZoomFactor - oldDX * Width * ZoomFactor
                l_width = Width / 2 * ZoomFactor - oldDX * Width * ZoomFactor
                l_height = (Height / 2) * ZoomFactor + oldDY * Height * ZoomFactor
                l_iheight = (-Height / 2) * ZoomFactor + oldDY * Height * ZoomFactor

                newsetup = Matrix.OrthoOffCenterRH(l_iwidth, l_width, l_iheight, l_height, 0.1, neweyedist)
                ChangeProjection(newsetup)
                ' m_DX and m_DY are put back after ChangeProjection, so they hold the values the
                ' box was built from even if that call alters them.
                m_DX = oldDX
                m_DY = oldDY
            End If

            ' Writes the Vector3 copies built above back into m_Eye and m_Focus, so both fields
            ' hold exactly the values the new view matrix came from.
            m_Eye = eye
            m_Focus = Focus

        Catch ex As Exception

        End Try
        ' Runs even when the Try block failed, so every zoom request ends in a redraw.
        oneFrameRender()
        Return True
    End Function


    ''' <summary>
    ''' Projects a model point to viewport pixels by hand. The homogeneous point (x, y, z, 1) goes
    ''' through matw, matv and matp in that order, followed by the perspective divide and viewport
    ''' mapping. xx and yy are pixels with y pointing down, zz is the clip depth divided by w, and
    ''' the result is always True.
    ''' </summary>
    Public Function TransformGlobal2Local2D(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByRef xx As Double, ByRef yy As Double, ByRef zz As Double) As Boolean

        Dim w As Double = 1
        Dim w1 As Double
        Dim x1 As Double
        Dim y1 As Double
        Dim z1 As Double

        Dim w2 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim z2 As Double

        Dim w3 As Double
        Dim x3 As Double
        Dim y3 As Double
        Dim z3 As Double

        ' Row-vector order, as Direct3D uses: the point is multiplied by the world matrix first,
        ' then the view and then the projection.
        TransformWithMatrix(matw, x, y, z, w, x1, y1, z1, w1)

        TransformWithMatrix(matv, x1, y1, z1, w1, x2, y2, z2, w2)

        TransformWithMatrix(matp, x2, y2, z2, w2, x3, y3, z3, w3)

        Dim Cx As Double
        Dim Cy As Double
        Dim iCy As Double
        Dim iX As Double
        Dim iY As Double
        Dim rX As Double
        Dim rY As Double
        ' Only the viewport's width and height are read; its X and Y origin are not added.
        With m_D3DDev.Viewport
            Cx = .Width
            Cy = .Height
        End With
        rX = Cx
        iY = -Cy
        iCy = Cy
        ' Maps clip x in [-w, w] to [0, Cx] and clip y in [-w, w] to [Cy, 0]. That is, xx = (x3/w3
        ' + 1)·Cx/2 and yy = (1 - y3/w3)·Cy/2. Example: Cx 800, Cy 600, x3/w3 = 0.5 and y3/w3 =
        ' 0.5 give xx 600 and yy 150.
        iX = rX * x3
        rY = iY * y3 + iCy * w3
        ' A w3 of zero cannot be divided by, so that point goes through TransformRealToScreen,
        ' which uses the device's own transforms instead of matw, matv and matp.
        If w3 <> 0 Then
            xx = iX / w3 / 2 + Cx / 2
            yy = rY / w3 / 2
            zz = z3 / w3
        Else
            TransformRealToScreen(x, y, z, xx, yy, zz)
        End If
        Return True

    End Function
    ''' <summary>
    ''' Multiplies the row vector (x, y, z, w) by the 4×4 matrix, so each output is the dot product
    ''' with one column. The Single matrix fields are widened to Double first, so the sums run in
    ''' Double. Always returns True.
    ''' </summary>
    Private Function TransformWithMatrix(ByVal mat As Matrix, ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal w As Double, ByRef xx As Double, ByRef yy As Double, ByRef zz As Double, ByRef ww As Double) As Boolean
        Dim rM11 As Double
        Dim rM12 As Double
        Dim rM13 As Double
        Dim rM14 As Double

        Dim rM21 As Double
        Dim rM22 As Double
        Dim rM23 As Double
        Dim rM24 As Double

        Dim rM31 As Double
        Dim rM32 As Double
        Dim rM33 As Double
        Dim rM34 As Double

        Dim rM41 As Double
        Dim rM42 As Double
        Dim rM43 As Double
        Dim rM44 As Double

        rM11 = mat.M11
        rM12 = mat.M12
        rM13 = mat.M13
        rM14 = mat.M14

        rM21 = mat.M21
        rM22 = mat.M22
        rM23 = mat.M23
        rM24 = mat.M24

        rM31 = mat.M31
        rM32 = mat.M32
        rM33 = mat.M33
        rM34 = mat.M34

        rM41 = mat.M41
        rM42 = mat.M42
        rM43 = mat.M43
        rM44 = mat.M44

        ' Example: a matrix that is identity except M41 = 5 maps (1,2,3,1) to (6,2,3,1). With w =
        ' 0 the fourth row drops out, so directions ignore translation.
        xx = x * rM11 + y * rM21 + z * rM31 + w * rM41
        yy = x * rM12 + y * rM22 + z * rM32 + w * rM42
        zz = x * rM13 + y * rM23 + z * rM33 + w * rM43
        ww = x * rM14 + y * rM24 + z * rM34 + w * rM44
        Return True
    End Function
    ''' <summary>
    ''' Projects a model point with the device's current viewport, projection, view and world
    ''' transforms. The inputs are cut to Single, so large coordinates lose precision. Sx and Sy are
    ''' pixels, and Sz is depth in the viewport's depth range.
    ''' </summary>
    Public Function TransformRealToScreen(ByVal Rx As Double, ByVal Ry As Double, ByVal Rz As Double, ByRef Sx As Double, ByRef Sy As Double, ByRef Sz As Double) As Boolean
        Dim real_pos As Vector3
        real_pos = New Vector3(CSng(Rx), CSng(Ry), CSng(Rz))
        real_pos.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
        Sx = real_pos.X
        Sy = real_pos.Y
        Sz = real_pos.Z
        Return True
    End Function


    ''' <summary>
    ''' Turns a pixel into a model point on the grid plane picked by the view's 2D type. The pick
    ''' ray is cut at X, Y or Z = inElevation, while the fixed output coordinate is set from
    ''' Elevation divided by xApp.CordFactor. Returns False for a zero-length ray, for an unmatched
    ''' 2D type, and for GridYZ or GridZX when inElevation lies outside the ray's span.
    ''' </summary>
    Public Function TransforFromScreenToReal(ByVal MouseX As Double, ByVal MouseY As Double, ByVal inElevation As Double, ByRef Xg As Double, ByRef Yg As Double, ByRef Zg As Double, ByVal inDS As cDisplaySettingsPiping) As Boolean
        ' Clamps the pixel into the viewport, so the ray always starts from an on-screen point.
        If MouseX < 0 Then MouseX = 0
        If MouseY < 0 Then MouseY = 0
        If MouseX > m_D3DDev.Viewport.Width Then MouseX = m_D3DDev.Viewport.Width
        If MouseY > m_D3DDev.Viewport.Height Then MouseY = m_D3DDev.Viewport.Height
        'To calculate real position, we first create 2 vertices, one at neareast Z plane, 
        'the other at farthest Z plane, and both at the same X, Y value. Then we Unproject()
        'them. The X, Y, Z values of the result 'Vector3' will be the real position!
        Dim MousePosN As Vector3
        MousePosN = New Vector3(CSng(MouseX), CSng(MouseY), 0)
        Dim MousePosF As Vector3
        MousePosF = New Vector3(CSng(MouseX), CSng(MouseY), 1)
        Dim rst As Boolean
        rst = False
        MousePosN.Unproject(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
        MousePosF.Unproject(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
        Dim tmpDist As Double
        ' The near and far points are unprojected from depths 0 and 1. A zero distance between
        ' them gives no direction to intersect, and the function returns False.
        tmpDist = Math.Sqrt((MousePosN.X - MousePosF.X) ^ 2 + (MousePosN.Y - MousePosF.Y) ^ 2 + (MousePosN.Z - MousePosF.Z) ^ 2)
        If tmpDist > 0 Then
            Dim tmpElRel As Double
            tmpElRel = Elevation / xApp.CordFactor
            If inDS.ViewSetting.View2DType = cModelViewSetting.eView2DTypes.GridYZ Then
                ' Linear interpolation along the ray by the fraction (inElevation - N.X)/(F.X -
                ' N.X). Example: N.X 0, F.X 10 and inElevation 4 give a fraction of 0.4, so Yg and
                ' Zg lie 40% of the way from the near point to the far point.
                If MousePosN.X <= inElevation And inElevation <= MousePosF.X Then
                    Xg = tmpElRel
                    Zg = MousePosN.Z + (MousePosF.Z - MousePosN.Z) / (MousePosF.X - MousePosN.X) * (inElevation - MousePosN.X)
                    Yg = MousePosN.Y + (MousePosF.Y - MousePosN.Y) / (MousePosF.X - MousePosN.X) * (inElevation - MousePosN.X)
                    rst = True
                ElseIf MousePosF.X <= inElevation And inElevation <= MousePosN.X Then
                    Xg = tmpElRel
                    Zg = MousePosF.Z + (MousePosN.Z - MousePosF.Z) / (MousePosN.X - MousePosF.X) * (inElevation - MousePosF.X)
                    Yg = MousePosF.Y + (MousePosN.Y - MousePosF.Y) / (MousePosN.X - MousePosF.X) * (inElevation - MousePosF.X)
                    rst = True
                End If
            ElseIf inDS.ViewSetting.View2DType = cModelViewSetting.eView2DTypes.GridZX Then
                ' For the ZX grid the ray is cut at Y = inElevation, with the same choice between
                ' near-to-far and far-to-near order.
                If MousePosN.Y <= inElevation And inElevation <= MousePosF.Y Then
                    Yg = tmpElRel
                    Xg = MousePosN.X + (MousePosF.X - MousePosN.X) / (MousePosF.Y - MousePosN.Y) * (inElevation - MousePosN.Y)
                    Zg = MousePosN.Z + (MousePosF.Z - MousePosN.Z) / (MousePosF.Y - MousePosN.Y) * (inElevation - MousePosN.Y)
                    rst = True
                ElseIf MousePosF.Y <= inElevation And inElevation <= MousePosN.Y Then
                    Yg = tmpElRel
                    Xg = MousePosF.X + (MousePosN.X - MousePosF.X) / (MousePosN.Y - MousePosF.Y) * (inElevation - MousePosF.Y)
                    Zg = MousePosF.Z + (MousePosN.Z - MousePosF.Z) / (MousePosN.Y - MousePosF.Y) * (inElevation - MousePosF.Y)
                    rst = True
                End If
            ElseIf inDS.ViewSetting.View2DType = cModelViewSetting.eView2DTypes.GridXY Then
                ' The XY grid tests Z with >=, so the first branch takes a ray whose near end is
                ' at or above the plane, as when the camera looks down.
                If MousePosN.Z >= inElevation And inElevation >= MousePosF.Z Then
                    Zg = tmpElRel
                    Xg = MousePosN.X + (MousePosF.X - MousePosN.X) / (MousePosF.Z - MousePosN.Z) * (inElevation - MousePosN.Z)
                    Yg = MousePosN.Y + (MousePosF.Y - MousePosN.Y) / (MousePosF.Z - MousePosN.Z) * (inElevation - MousePosN.Z)
                    rst = True
                ElseIf MousePosF.Z >= inElevation And inElevation >= MousePosN.Z Then
                    Zg = tmpElRel
                    Xg = MousePosF.X + (MousePosN.X - MousePosF.X) / (MousePosN.Z - MousePosF.Z) * (inElevation - MousePosF.Z)
                    Yg = MousePosF.Y + (MousePosN.Y - MousePosF.Y) / (MousePosN.Z - MousePosF.Z) * (inElevation - MousePosF.Z)
                    rst = True
                Else
                    Zg = tmpElRel
                    Xg = MousePosN.X + (MousePosF.X - MousePosN.X) / (MousePosF.Z - MousePosN.Z) * (inElevation - MousePosN.Z)
                    Yg = MousePosN.Y + (MousePosF.Y - MousePosN.Y) / (MousePosF.Z - MousePosN.Z) * (inElevation - MousePosN.Z)
                    rst = True
                End If
            End If
        End If
        Return rst
    End Function


    ''' <summary>
    ''' Unprojects one pixel at depth MouseZ, where 0 is the near plane and 1 the far plane, through
    ''' the device's current transforms. The outputs are the model point on the pick ray at that
    ''' depth.
    ''' </summary>
    Public Function TransforFromScreenToReal2(ByVal MouseX As Double, ByVal MouseY As Double, ByVal MouseZ As Double, ByRef Xg As Double, ByRef Yg As Double, ByRef Zg As Double) As Boolean
        If MouseX < 0 Then MouseX = 0
        If MouseY < 0 Then MouseY = 0
        If MouseX > m_D3DDev.Viewport.Width Then MouseX = m_D3DDev.Viewport.Width
        If MouseY > m_D3DDev.Viewport.Height Then MouseY = m_D3DDev.Viewport.Height
        Dim rst As Boolean
        rst = False
        Dim MousePos As Vector3
        MousePos = New Vector3(CSng(MouseX), CSng(MouseY), CSng(MouseZ))
        MousePos.Unproject(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
        Xg = MousePos.X
        Yg = MousePos.Y
        Zg = MousePos.Z

        Return rst
    End Function

    ''' <summary>
    ''' Finds the model point under a pixel on the horizontal plane Z = Elevation, then rounds X and
    ''' Y with LeastCount. Whenever the ray has length it yields a point: inside the near-to-far
    ''' span it interpolates, and outside it extends the line.
    ''' </summary>
    Public Function TransforFromScreenToRealAtXYPlaneElevation(ByVal MouseX As Double, ByVal MouseY As Double, ByVal Elevation As Double, ByRef Xg As Double, ByRef Yg As Double, ByRef Zg As Double, ByVal LeastCount As Double) As Boolean
        If MouseX < 0 Then MouseX = 0
        If MouseY < 0 Then MouseY = 0
        If MouseX > m_D3DDev.Viewport.Width Then MouseX = m_D3DDev.Viewport.Width
        If MouseY > m_D3DDev.Viewport.Height Then MouseY = m_D3DDev.Viewport.Height
        Dim MousePosN As Vector3
        MousePosN = New Vector3(CSng(MouseX), CSng(MouseY), 0)
        Dim MousePosF As Vector3
        MousePosF = New Vector3(CSng(MouseX), CSng(MouseY), 1)
        Dim rst As Boolean
        rst = False
        MousePosN.Unproject(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
        MousePosF.Unproject(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
        Dim tmpDist As Double
        tmpDist = Math.Sqrt((MousePosN.X - MousePosF.X) ^ 2 + (MousePosN.Y - MousePosF.Y) ^ 2 + (MousePosN.Z - MousePosF.Z) ^ 2)
        If tmpDist > 0 Then
            ' The fraction along the ray is (Elevation - N.Z)/(F.Z - N.Z). Example: N (0,0,10), F
            ' (20,0,-10), Elevation 0. The first test fails because 10 > 0, the second holds, and
            ' starting from F gives Xg = 20 + (-20/20)·10 = 10.
            If MousePosN.Z <= Elevation And Elevation <= MousePosF.Z Then
                Zg = Elevation
                Xg = MousePosN.X + (MousePosF.X - MousePosN.X) / (MousePosF.Z - MousePosN.Z) * (Elevation - MousePosN.Z)
                Yg = MousePosN.Y + (MousePosF.Y - MousePosN.Y) / (MousePosF.Z - MousePosN.Z) * (Elevation - MousePosN.Z)
                rst = True
            ElseIf MousePosF.Z <= Elevation And Elevation <= MousePosN.Z Then
                Zg = Elevation
                Xg = MousePosF.X + (MousePosN.X - MousePosF.X) / (MousePosN.Z - MousePosF.Z) * (Elevation - MousePosF.Z)
                Yg = MousePosF.Y + (MousePosN.Y - MousePosF.Y) / (MousePosN.Z - MousePosF.Z) * (Elevation - MousePosF.Z)
                rst = True
            Else
                ' Here the plane lies beyond one end of the ray. Both branches extend the same
                ' line, so the end chosen only decides where the Single-precision extrapolation
                ' starts.
                Dim VertDistN As Single
                VertDistN = Math.Abs(Elevation - MousePosN.Z)
                Dim VertDistF As Single
                VertDistF = Math.Abs(Elevation - MousePosF.Z)
                If VertDistN < VertDistF Then
                    Zg = Elevation
                    Xg = MousePosF.X + (MousePosN.X - MousePosF.X) / (MousePosN.Z - MousePosF.Z) * (Elevation - MousePosF.Z)
                    Yg = MousePosF.Y + (MousePosN.Y - MousePosF.Y) / (MousePosN.Z - MousePosF.Z) * (Elevation - MousePosF.Z)
                    rst = True
                Else
                    Zg = Elevation
                    Xg = MousePosN.X + (MousePosF.X - MousePosN.X) / (MousePosF.Z - MousePosN.Z) * (Elevation - MousePosN.Z)
                    Yg = MousePosN.Y + (MousePosF.Y - MousePosN.Y) / (MousePosF.Z - MousePosN.Z) * (Elevation - MousePosN.Z)
                    rst = True
                End If
            End If
        End If

        ' Only X and Y are passed through ModifyCoordinate with LeastCount; Zg stays exactly
        ' Elevation.
        If rst = True Then
            Xg = NAUtil.DX.xMathCurve.ModifyCoordinate(LeastCount, Xg)
            Yg = NAUtil.DX.xMathCurve.ModifyCoordinate(LeastCount, Yg)
        End If

        Return rst
    End Function


    Public Function TransforFromScreenToReal(ByVal MouseX As Double, ByVal MouseY As Double, ByRef Xg As Double, ByRef Yg As Double, ByRef Zg As Double, ByRef Xl As Double, ByRef Yl As Double, ByRef Zl As Double, ByVal LeastCount As Double) As Boolean
        Dim rst As Boolean
        rst = False

        Return rst
    End Function


    ''' <summary>
    ''' Empties every temp store: each count goes to zero and each array keeps just column 0, which
    ''' no add writes, so index 1 holds the first item. Lines and text coordinates use rows 1 to 8,
    ''' and triangles use rows 1 to 21.
    ''' </summary>
    Public Sub DXInitializeTempLinesAndTexts()
        DXNumberTempLines = 0
        ' ReDim Preserve can resize only the last dimension, which is why items are columns and
        ' their fields are rows.
        ReDim Preserve DXTempLines(8, 0)
        DXNumberTempTriangles = 0
        ReDim Preserve DXTempTriangles(21, 0)
        DXNumberTempTexts = 0
        ReDim Preserve DXTempTexts(0)
        ReDim Preserve DXTempTextsCoord(8, 0)
    End Sub
    ''' <summary>
    ''' Appends one triangle as a new column. Rows 1–9 hold the three vertices, rows 10–18 their
    ''' normals and rows 19–21 one color per vertex. Each add copies the whole array to grow it by
    ''' one column.
    ''' </summary>
    Public Function DXAddOneTempTriangle(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal z3 As Double, ByVal nx1 As Double, ByVal ny1 As Double, ByVal nz1 As Double, ByVal nx2 As Double, ByVal ny2 As Double, ByVal nz2 As Double, ByVal nx3 As Double, ByVal ny3 As Double, ByVal nz3 As Double, ByVal clr1 As Integer, ByVal clr2 As Integer, ByVal clr3 As Integer) As Boolean
        DXNumberTempTriangles = DXNumberTempTriangles + 1
        ReDim Preserve DXTempTriangles(21, DXNumberTempTriangles)
        DXTempTriangles(1, DXNumberTempTriangles) = x1
        DXTempTriangles(2, DXNumberTempTriangles) = y1
        DXTempTriangles(3, DXNumberTempTriangles) = z1
        DXTempTriangles(4, DXNumberTempTriangles) = x2
        DXTempTriangles(5, DXNumberTempTriangles) = y2
        DXTempTriangles(6, DXNumberTempTriangles) = z2
        DXTempTriangles(7, DXNumberTempTriangles) = x3
        DXTempTriangles(8, DXNumberTempTriangles) = y3
        DXTempTriangles(9, DXNumberTempTriangles) = z3
        DXTempTriangles(10, DXNumberTempTriangles) = nx1
        DXTempTriangles(11, DXNumberTempTriangles) = ny1
        DXTempTriangles(12, DXNumberTempTriangles) = nz1
        DXTempTriangles(13, DXNumberTempTriangles) = nx2
        DXTempTriangles(14, DXNumberTempTriangles) = ny2
        DXTempTriangles(15, DXNumberTempTriangles) = nz2
        DXTempTriangles(16, DXNumberTempTriangles) = nx3
        DXTempTriangles(17, DXNumberTempTriangles) = ny3
        DXTempTriangles(18, DXNumberTempTriangles) = nz3
        DXTempTriangles(19, DXNumberTempTriangles) = clr1
        DXTempTriangles(20, DXNumberTempTriangles) = clr2
        DXTempTriangles(21, DXNumberTempTriangles) = clr3
        Return True

    End Function
    ''' <summary>
    ''' Appends a line as a new column, with its endpoints in rows 1–6 and its color in row 7. Row 8
    ''' is -1 when isScreen is set and 0 otherwise.
    ''' </summary>
    Public Function DXAddOneTempLine(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, ByVal clr As Integer, Optional ByVal isScreen As Boolean = False) As Boolean
        DXNumberTempLines = DXNumberTempLines + 1
        ReDim Preserve DXTempLines(8, DXNumberTempLines)
        DXTempLines(1, DXNumberTempLines) = x1
        DXTempLines(2, DXNumberTempLines) = y1
        DXTempLines(3, DXNumberTempLines) = z1
        DXTempLines(4, DXNumberTempLines) = x2
        DXTempLines(5, DXNumberTempLines) = y2
        DXTempLines(6, DXNumberTempLines) = z2
        DXTempLines(7, DXNumberTempLines) = clr
        If isScreen = True Then
            DXTempLines(8, DXNumberTempLines) = -1
        Else
            DXTempLines(8, DXNumberTempLines) = 0
        End If
        Return True
    End Function

    ''' <summary>
    ''' Stores the string in DXTempTexts and its two anchor points, color and isScreen flag in the
    ''' same column of DXTempTextsCoord. Both arrays grow together, so one index pairs them.
    ''' </summary>
    Public Function DXAddOneTempText(ByVal inString As String, ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, ByVal clr As Integer, Optional ByVal isScreen As Boolean = False) As Boolean
        DXNumberTempTexts = DXNumberTempTexts + 1


        ReDim Preserve DXTempTextsCoord(8, DXNumberTempTexts)
        ReDim Preserve DXTempTexts(DXNumberTempTexts)
        DXTempTexts(DXNumberTempTexts) = inString
        DXTempTextsCoord(1, DXNumberTempTexts) = x1
        DXTempTextsCoord(2, DXNumberTempTexts) = y1
        DXTempTextsCoord(3, DXNumberTempTexts) = z1
        DXTempTextsCoord(4, DXNumberTempTexts) = x2
        DXTempTextsCoord(5, DXNumberTempTexts) = y2
        DXTempTextsCoord(6, DXNumberTempTexts) = z2
        DXTempTextsCoord(7, DXNumberTempTexts) = clr
        If isScreen = True Then
            DXTempTextsCoord(8, DXNumberTempTexts) = -1
        Else
            DXTempTextsCoord(8, DXNumberTempTexts) = 0
        End If
        Return True
    End Function


    ''' <summary>
    ''' Builds the two anchor points from one point and an angle in degrees. They sit 100 units on
    ''' either side of (x1, y1) along the angle, both at z1. Example: angle 0 at (50, 20) gives
    ''' (-50, 20) and (150, 20).
    ''' </summary>
    Public Sub DXAddOneTempText(ByVal inString As String, ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal Angle As Double, ByVal clr As Integer)
        Dim x11, y11, z11 As Double
        Dim x22, y22 As Double

        x11 = x1
        y11 = y1
        z11 = z1
        x1 = x11 - 100 * Cos(Angle * PI / 180)
        y1 = y11 - 100 * Sin(Angle * PI / 180)
        x22 = x11 + 100 * Cos(Angle * PI / 180)
        y22 = y11 + 100 * Sin(Angle * PI / 180)
        DXNumberTempTexts = DXNumberTempTexts + 1


        ' Row 8 is not written on this path, so the new column keeps the 0 that ReDim gives it.
        ReDim Preserve DXTempTextsCoord(8, DXNumberTempTexts)

        ReDim Preserve DXTempTexts(DXNumberTempTexts)
        DXTempTexts(DXNumberTempTexts) = inString
        DXTempTextsCoord(1, DXNumberTempTexts) = x1
        DXTempTextsCoord(2, DXNumberTempTexts) = y1
        DXTempTextsCoord(3, DXNumberTempTexts) = z1
        DXTempTextsCoord(4, DXNumberTempTexts) = x22
        DXTempTextsCoord(5, DXNumberTempTexts) = y22
        DXTempTextsCoord(6, DXNumberTempTexts) = z11
        DXTempTextsCoord(7, DXNumberTempTexts) = clr

    End Sub

    ''' <summary>
    ''' Approximates an arc with 12 chords, each added as a non-screen temp line at height
    ''' ModelDatum. Angles are in degrees from +X. On Error Resume Next lets a failing add move on
    ''' to the next statement instead of leaving the loop.
    ''' </summary>
    Public Function DXDrawCircleTempX(ByVal cenx As Double, ByVal ceny As Double, ByVal radius As Single, ByVal startAngle As Single, ByVal sweepAngle As Single, ByVal Color As Integer, ByVal Tfactor As Integer, ByVal style As Integer, ByVal Width As Single, ByVal isDotted As Boolean, ByVal ShowArrowCap As Integer) As Boolean
        On Error Resume Next
        Dim NumOfSegments As Integer = radius
        Dim rst As Boolean
        Dim antangle As Double  'angle of each sub segment
        Dim wu As Double
        Dim wv As Double
        Dim w1u As Double
        Dim w1v As Double
        antangle = sweepAngle / 12
        ' A zero sweep has no chords, and a zero Step would never end the loop below.
        If antangle = 0 Then Return rst
        Dim i As Double
        ' Example: start 0 and sweep 90 give 7.5° steps, with i running from 0 to 82.5, so twelve
        ' chords end at 90°. A negative sweep gives a negative Step, and the loop counts down.
        For i = startAngle To startAngle + sweepAngle - antangle Step antangle
            wu = cenx + radius * Cos(i * PI / 180)
            wv = ceny + radius * Sin(i * PI / 180)
            w1u = cenx + radius * Cos((i + antangle) * PI / 180)
            w1v = ceny + radius * Sin((i + antangle) * PI / 180)
            DXAddOneTempLine(wu, wv, ModelDatum, w1u, w1v, ModelDatum, Color, False)
        Next i


        Return rst
    End Function


    ''' <summary>
    ''' Saves back buffer 0 of swap chain 0 as a JPEG, that is, the frame most recently drawn into
    ''' it.
    ''' </summary>
    Public Sub SaveJPGImage(ByVal FileName As String)
        SurfaceLoader.Save(FileName, ImageFileFormat.Jpg, m_D3DDev.GetBackBuffer(0, 0, BackBufferType.Mono))
    End Sub
    ''' <summary>
    ''' Asks for a path first; cancelling the dialog saves nothing.
    ''' </summary>
    Public Sub SaveJPGImage()
        Dim dlgOpen As New System.Windows.Forms.SaveFileDialog
        dlgOpen.Filter = "JPEG (*.jpg)|*.jpg"
        If dlgOpen.ShowDialog() = DialogResult.OK Then
            SurfaceLoader.Save(dlgOpen.FileName, ImageFileFormat.Jpg, m_D3DDev.GetBackBuffer(0, 0, BackBufferType.Mono))
        End If

    End Sub
    Public Sub SaveBMPImage(ByVal FileName As String)
        SurfaceLoader.Save(FileName, ImageFileFormat.Bmp, m_D3DDev.GetBackBuffer(0, 0, BackBufferType.Mono))
    End Sub
    Public Sub SaveBMPImage()
        Dim dlgOpen As New System.Windows.Forms.SaveFileDialog
        dlgOpen.Filter = "BMP (*.bmp)|*.bmp"
        If dlgOpen.ShowDialog() = DialogResult.OK Then
            SurfaceLoader.Save(dlgOpen.FileName, ImageFileFormat.Bmp, m_D3DDev.GetBackBuffer(0, 0, BackBufferType.Mono))
        End If
    End Sub
    ''' <summary>
    ''' Returns the same back buffer encoded as JPEG in a GraphicsStream instead of writing a file.
    ''' </summary>
    Public Function SaveJPGToStream() As GraphicsStream
        Return SurfaceLoader.SaveToStream(ImageFileFormat.Jpg, m_D3DDev.GetBackBuffer(0, 0, BackBufferType.Mono))
    End Function
    ''' <summary>
    ''' Handlers for Managed DirectX device events. A lost device only raises the deviceLost flag.
    ''' </summary>
    Private Sub m_D3DDev_DeviceLost(ByVal sender As Object, ByVal e As EventArgs) Handles m_D3DDev.DeviceLost
        deviceLost = True
    End Sub

    Private Sub m_D3DDev_DeviceReset(ByVal sender As Object, ByVal e As EventArgs) Handles m_D3DDev.DeviceReset
        Enabled = True
    End Sub

    ''' <summary>
    ''' Cancels the automatic device reset Managed DirectX performs on a window resize, and keeps
    ''' the current presentation parameters.
    ''' </summary>
    Private Sub m_D3DDev_DeviceResizing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles m_D3DDev.DeviceResizing
        e.Cancel = True
        PresentParameters = m_D3DDev.PresentationParameters
    End Sub

    ''' <summary>
    ''' Pumps pending window messages while the device is being disposed.
    ''' </summary>
    Private Sub m_D3DDev_Disposing(ByVal sender As Object, ByVal e As EventArgs) Handles m_D3DDev.Disposing
        Application.DoEvents()
    End Sub

    Public Sub SetEdgeDetection(ByVal invalue As Boolean)
        DXEdgeDetection = invalue
    End Sub
    Public Sub SetShader1Color(ByVal inValue As Vector4)
        m_Shader1Color = inValue
    End Sub
    Public Sub SetShader2Color(ByVal inValue As Vector4)
        m_Shader2Color = inValue
    End Sub
    ''' <summary>
    ''' Stores the model's bounding box. SetNearAndFarDistance reads its diagonal to size the
    ''' perspective window.
    ''' </summary>
    Public Sub SetStructureSize(ByVal inMinX As Double, ByVal inMinY As Double, ByVal inMinZ As Double, ByVal inMaxX As Double, ByVal inMaxY As Double, ByVal inMaxZ As Double)
        With m_StructureSize
            .xMin = inMinX
            .xMax = inMaxX
            .yMin = inMinY
            .yMax = inMaxY

            .zMin = inMinZ
            .zMax = inMaxZ
        End With
    End Sub
    ''' <summary>
    ''' Builds a perspective projection from the eye-to-focus distance and the model size. The near
    ''' plane sits at Dis/100 and the far plane at Dis·10, and the near window is sized so a quarter
    ''' of the box diagonal fills the viewport's shorter side. m_ZoomFactor, m_ZoomWidth and
    ''' m_ZoomHeight are then derived from that window.
    ''' </summary>
    Public Function SetNearAndFarDistance(ByVal Width As Integer, ByVal height As Integer) As Boolean
        Dim Dis As Single
        Dis = (m_Eye - m_Focus).Length
        Dim fZ As Single
        Dim nZ As Single
        Dim d As Single
        d = m_StructureSize.GetDiagonal
        d = d / 4

        nZ = Dis / 100
        fZ = Dis * 10

        Dim w As Single
        Dim h As Single
        ' The shorter screen side gets size d·nZ/Dis, by similar triangles from the focus distance
        ' to the near plane, and the other side follows the aspect ratio. Example: Dis 1000 and a
        ' diagonal of 400 give d 100 and nZ 10, so at 800×600 h = 1 and w ≈ 1.333.
        If Width < height Then
            w = d / Dis * nZ
            h = w / Width * height
        Else
            h = d / Dis * nZ
            w = h / height * Width
        End If

        Dim l As Single
        Dim r As Single
        Dim t As Single
        Dim b As Single

        l = -w / 2
        r = w / 2
        b = -h / 2
        t = h / 2

        m_D3DDev.Transform.Projection = Matrix.PerspectiveOffCenterRH(l, r, b, t, nZ, fZ)

        ' m_ZoomFactor is the near-window width per pixel, about 0.00167 in that example, and
        ' DXZoomInOrOut then scales it by 1.05 per step.
        m_ZoomFactor = (-l + r) / Width
        m_ZoomHeight = height * m_ZoomFactor
        m_ZoomWidth = Width * m_ZoomFactor


        Return True
    End Function
    Public Sub SetSnapOption(ByVal InValue As Boolean)
        m_SnapisOn = InValue
    End Sub
    ''' <summary>
    ''' Calls SnapModel.PerformSnap only when snapping is on. On a hit it stores the point, style
    ''' and edge indices and the relative distance, and sets m_ShowSnap. When snapping is off or
    ''' nothing is hit, the stored values are zeroed and False is returned. The ByRef outputs are
    ''' then left as SnapModel set them, or untouched if it was not called.
    ''' </summary>
    Public Function PerformSnap(ByVal InX As Integer, ByVal InY As Integer, ByVal inDM As Integer, ByRef OutMinDistance As Integer, ByRef OutPointNumber As Integer, ByRef OutEdgeNumber As Integer, ByRef OutStyleNumber As Integer, ByRef outEdgeRd As Double) As Boolean
        Dim rst As Boolean
        m_ShowSnap = False
        If m_SnapisOn = True Then
            rst = SnapModel.PerformSnap(Me, InX, InY, inDM, OutMinDistance, OutPointNumber, OutEdgeNumber, OutStyleNumber, outEdgeRd)
            If rst = True Then
                m_SnapPtIndex = OutPointNumber
                m_SnapStyleIndex = OutStyleNumber
                m_SnapEdgeIndex = OutEdgeNumber
                m_SnapRelativeDistance = outEdgeRd
                m_ShowSnap = True
                Return True
            End If
        End If
        m_SnapPtIndex = 0
        m_SnapStyleIndex = 0
        m_SnapEdgeIndex = 0
        m_SnapRelativeDistance = 0

        m_ShowSnap = False
        Return False
    End Function
    ''' <summary>
    ''' Searches every adapter's supported modes, in the format matching the bit depth, for an exact
    ''' width and height match; refresh rate is not compared. Any failure, including finding no
    ''' match, returns False.
    ''' </summary>
    Public Shared Function isDisplayModeOkay(ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal iDepth As Integer) As Boolean
        Try
            'A display mode used to check if the current display mode valid
            Dim dmDisp As Direct3D.DisplayMode
            'A Format type used when checking the current format
            Dim fmtFormat As Direct3D.Format

            'Based on the easy-to-use bit depth (16bit or 32bit), set the Format type
            Select Case iDepth
                ' Depth 16 maps to R5G6B5 and depth 32 to X8R8G8B8.
                Case 16
                    fmtFormat = Direct3D.Format.R5G6B5
                Case 32
                    fmtFormat = Direct3D.Format.X8R8G8B8
            End Select
            For Each adpCurrent As Direct3D.AdapterInformation In Direct3D.Manager.Adapters
                'For each display mode see if it is the display mode we want
                For Each dmDisp In adpCurrent.SupportedDisplayModes(fmtFormat)
                    'Check if the mode we want is supported
                    If dmDisp.Width = iWidth AndAlso dmDisp.Height = iHeight Then
                        Return True
                    End If
                Next
            Next
            'If the code above didn't return a value, then that means
            'it didn't find a mode, and therefore, throws an execption
            Throw New Exception("No compatible resolution was found")
        Catch ex As DirectXException
            Return False
        Catch oops As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Per-frame bookkeeping. It throws if initialization did not succeed, counts frames for the
    ''' FPS figure and, when DoVolumeShadowMap is set, rebuilds the shadow volume.
    ''' </summary>
    Public Sub oneFrameUpdate()
        If Not m_InitOkay Then
            ' Blow up!!!!
            Throw New Exception("cannot update frame: engine was not properly initialized")
        End If
        ' Check to see if it is time for an FPS update
        If System.Environment.TickCount - m_LastFPSCheck >= m_FPSProfileSpeed Then
            ' Every m_FPSProfileSpeed milliseconds, the frames counted since the last check are
            ' scaled to a per-second rate. Example: 30 frames over a 500 ms window give 30 × 2 =
            ' 60.
            m_LastFPSCheck = System.Environment.TickCount
            m_FrameRate = CInt(m_CurrCnt * (1000 / m_FPSProfileSpeed))
            m_CurrCnt = 0
        End If
        m_CurrCnt += 1


        If DoVolumeShadowMap Then

            'tmp code for rectlight
            Dim pos As Vector3

            Dim x, y, z As Single
            ' The light sits at a fixed point scaled by m_LengthFactor. The identity matrix below
            ' leaves that point unchanged.
            x = -100 * m_LengthFactor
            y = -100 * m_LengthFactor
            z = 144 * m_LengthFactor
            pos = New Vector3


            Dim mat As Matrix
            mat = Matrix.Identity

            'world space
            pos.X = x * mat.M11 + y * mat.M21 + z * mat.M31 + mat.M41
            pos.Y = x * mat.M12 + y * mat.M22 + z * mat.M32 + mat.M42
            pos.Z = x * mat.M13 + y * mat.M23 + z * mat.M33 + mat.M43


            ' The shadow volume is cleared and rebuilt from that light position on every update
            ' while the flag is set.
            shadowVolume.Reset()
            shadowVolume.BuildFromSAFEMesh(pos)

        End If
    End Sub
    ''' <summary>
    ''' Sets a white light of the given type at (x, y, z) with range 1000. Its direction is the
    ''' normalized position vector, pointing away from the origin.
    ''' </summary>
    Public Shared Sub InitLight(ByVal l As Light, ByVal ltType As LightType, ByVal x As Single, ByVal y As Single, ByVal z As Single)
        l.[Type] = ltType
        l.Diffuse = Color.White
        l.Position = New Vector3(x, y, z)
        l.Direction = Vector3.Normalize(l.Position)
        l.Range = 1000.0F
    End Sub

End Class
End Namespace
