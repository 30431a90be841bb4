Imports ZENLELIX.ZENLELIXCommon
Imports ZENLELIX.NAUtil
Imports ZENLELIX.NAUtil.Common
Imports ZENLELIX.NAUtil.Gr3D
Imports ZENLELIX.ExtendedTemplates.DX

Public Class fModelView

    Public Bridge As cCableStayedBridgeTwoTowrs
    Public SAPModel As cModelForSAP

    Private m_Model As cObjectsModel
    Private dx As DX.cGraphicsDX

    Private m_OrthoView As Integer
    Private m_AperAngle As Double

    ''' <summary>
    ''' Dispaly settings for the graphics
    ''' </summary>
    Private myDispSet As cDisplaySettingsPiping

    ''' <summary>
    ''' Flag used so as to enable previous functioning of the code. If it is false, entire application operates on OLD DX.
    ''' wenn you test a new code for DX, set it true to test the new DX code.
    ''' The flag is used to check the functionality of the program on new DX
    ''' </summary>
    Private UseDirectX11Code As Boolean = True
    Private orthoView As Integer = 0
    Private aperAngle As Double
    Private myCurrentMouseX As Double = 0
    Private myCurrentMouseY As Double = 0

    Private sys As ZENLELIXCommon.DX11.System.System

    Private EyePosition As New SharpDX.Vector3(1200, 1200, 1300) ' Initial eye parameters 
    Private FocusPosition As New SharpDX.Vector3(432, 432, 288)

    Private totalFaces As Integer

#Region "Direct X changes"
#Region "For basic form"

    ''' <summary>
    ''' InitializeApplication has already run UpdateModelAndView, and StartRenderedView assigns sys
    ''' before initializing it. So sys normally exists here, and the Else branch just enables it and
    ''' draws.
    ''' </summary>
    Private Sub fModelView_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        InitializeApplication()

        If UseDirectX11Code Then
            If sys Is Nothing Then
                Try
                    UpdateModelAndView(False)

                    If sys Is Nothing = False Then
                        sys.Enabled = True
                        sys.RenderFrame()
                    End If
                Catch ex As Exception
                End Try
            Else
                If sys Is Nothing = False Then
                    sys.Enabled = True
                    sys.RenderFrame()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Exceptions during shutdown are swallowed so the form always closes.
    ''' </summary>
    Private Sub fModelView_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If UseDirectX11Code = False Then
            If Me.dx Is Nothing = False Then

                Me.dx.DisposeAll()

            End If
            Return
        End If


        Try
            If sys Is Nothing = False Then
                sys.Shutdown()
            End If

        Catch ex As Exception

        End Try


    End Sub

    Private Sub InitializeApplication()
        xApp.InitializeApplication(New cUnits() With {.Length = cUnits.eLength.inch, .Force = cUnits.eForce.kip, .Temperature = cUnits.eTemperature.C})

        ' Bridge must be assigned before the form loads. ComputeBounds is called on m_Model during
        ' view creation.
        Me.m_Model = Bridge
        Me.myDispSet = New cDisplaySettingsPiping()
        ' xApp shares this same settings object, so later changes to myDispSet are seen by both.
        xApp.DisplaySettings = myDispSet
        UpdateModelAndView()
    End Sub

    ''' <summary>
    ''' Set the focus to the picturebox to capture all the events which are coming in from all the events from the pictureboxes
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub picMain_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles picMain.MouseEnter

        If UseDirectX11Code Then
            picMain.Focus() 'set focus to the picture box
            Return
        End If

        picMain.Focus() 'set focus to the picture box

    End Sub

#End Region
#Region "For Paint"
    ''' <summary>
    ''' Each repaint of the picture box redraws the whole frame.
    ''' </summary>
    Private Sub picMain_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picMain.Paint

        If UseDirectX11Code Then
            If sys Is Nothing = False Then
                sys.RenderFrame()
            End If
            Return
        End If

        If Me.dx Is Nothing = False Then
            Me.dx.oneFrameRender()
        End If

    End Sub
#End Region

#Region "For Zoom"

#Region "Mouse wheel"
    Private Sub picMain_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picMain.MouseWheel
        If UseDirectX11Code Then
            If sys Is Nothing = False Then
                ' Every forwarded mouse event is followed by an immediate redraw, so camera
                ' changes show at once.
                sys.FormMouseWheel(sender, e)
                sys.RenderFrame()
            End If
            Return
        End If

        If Me.dx Is Nothing Then Exit Sub

        Try


            Dim Direction As Double
            ' A negative delta (wheel toward the user) scales the view by 1.05, and a positive one
            ' by 1/1.05, about 0.952. A factor above 1 zooms out, matching the 1.1 used by
            ' ToolZoomOut.
            If e.Delta < 0 Then
                Direction = 1.05
            Else
                Direction = 1 / 1.05
            End If


            ' An aperture of 0 stands for orthographic projection (see UpdateModelAndView), so it
            ' takes the ortho zoom path like the ISO views.
            If m_OrthoView = cGraphicsDX.eOrtho.ISO Or m_OrthoView = cGraphicsDX.eOrtho.ISO2 Or m_AperAngle = 0 Then

                dx.PerformZoomWheelInOrthoMode(Direction, e.X, e.Y)
            Else

                dx.PerformZoomWheelIn3D(Direction, e.X, e.Y)
            End If

            Try
                Me.dx.oneFrameRender()
            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try
    End Sub
#End Region

#End Region

#Region "For Pan"

    ''' <summary>
    ''' Performs mouse down opeartion
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub picMain_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picMain.MouseDown

        If UseDirectX11Code Then
            If sys Is Nothing = False Then
                sys.FormMouseDown(sender, e)
                sys.RenderFrame()
            End If
            Return
        End If

        If Me.dx Is Nothing = False AndAlso Me.m_Model Is Nothing = False Then

            Select Case e.Button

                ' The right button is deliberately ignored. Only the left and middle buttons reach
                ' the model.
                Case Windows.Forms.MouseButtons.Right

                Case Windows.Forms.MouseButtons.Left

                    If Not Me.m_Model Is Nothing Then
                        ' The form takes focus before the model handles a left press.
                        Me.Focus()
                        Me.m_Model.HandleMouseDown(Me.dx, Me.picMain, e)
                        Exit Sub

                    End If

                Case Windows.Forms.MouseButtons.Middle

                    If Not Me.m_Model Is Nothing Then
                        Me.m_Model.HandleMouseDown(Me.dx, Me.picMain, e)
                    End If

            End Select

        End If

    End Sub

    ''' <summary>
    ''' SWaps the points and performs mouse move action
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub picMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picMain.MouseMove

        If UseDirectX11Code Then
            If sys Is Nothing = False Then
                sys.FormMouseMove(sender, e)
                sys.RenderFrame()
            End If
            Return
        End If

        If Me.dx Is Nothing = False AndAlso Me.m_Model Is Nothing = False Then
            Me.m_Model.HandleMouseMove(Me.dx, Me.picMain, e)
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Performs mouse up action
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub picMain_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picMain.MouseUp

        If UseDirectX11Code Then
            If sys Is Nothing = False Then
                sys.FormMouseUp(sender, e)
                sys.RenderFrame()
            End If
            Return
        End If

    End Sub

#Region "Tools Handle code"
    ''' <summary>
    ''' Performs zoom extent
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ToolReset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolReset.Click

        UpdateModelAndView(True)
    End Sub


    ''' <summary>
    ''' In case of zoom in operation, we assume that mouse present at center has been wheel ed once
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ToolZoomIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolZoomIn.Click
        ' This builds a synthetic wheel event at the center of the picture box with a positive
        ' delta of 1, which the wheel handler treats as one zoom-in notch.
        Dim t As New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, CInt(Me.picMain.Width / 2), CInt(Me.picMain.Height / 2), 1)

        If UseDirectX11Code Then
            picMain_MouseWheel(Me.picMain, t)
            Return
        End If


        Dim Direction As Double = 0.9

        If dx Is Nothing = False Then

            If m_OrthoView = cGraphicsDX.eOrtho.ISO Or m_OrthoView = cGraphicsDX.eOrtho.ISO2 Or m_AperAngle = 0 Then
                dx.PerformZoomWheelInOrthoMode(Direction, Me.picMain.Width / 2, Me.picMain.Height / 2)
            Else
                dx.PerformZoomWheelIn3D(Direction, Me.picMain.Width / 2, Me.picMain.Height / 2)
            End If


            Try
                Me.dx.oneFrameRender()
            Catch ex As Exception

            End Try


        End If

    End Sub

    Private Sub ToolZoomOut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolZoomOut.Click
        ' A delta of -1 makes the wheel handler zoom out around the center of the picture box.
        Dim t As New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, CInt(Me.picMain.Width / 2), CInt(Me.picMain.Height / 2), -1)

        If UseDirectX11Code Then
            picMain_MouseWheel(Me.picMain, t)
            Return
        End If

        Dim Direction As Double = 1.1

        If Me.dx Is Nothing = False Then

            If m_OrthoView = cGraphicsDX.eOrtho.ISO Or m_OrthoView = cGraphicsDX.eOrtho.ISO2 Or Me.m_AperAngle = 0 Then
                dx.PerformZoomWheelInOrthoMode(Direction, Me.picMain.Width / 2, Me.picMain.Height / 2)
            Else
                dx.PerformZoomWheelIn3D(Direction, Me.picMain.Width / 2, Me.picMain.Height / 2)
            End If


            Try
                Me.dx.oneFrameRender()
            Catch ex As Exception

            End Try
        End If

    End Sub

    Private Sub ToolRotate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolRotate.Click
        If UseDirectX11Code Then
            Me.sys.CurrentMouseMode = "DynamicRotation"
            Me.sys.FixedMouseMode = True
            Return
        End If

        xApp.CurrentMouseTool = eMouseToolTypes.Camera

    End Sub

    Private Sub ToolPan_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolPan.Click
        If UseDirectX11Code Then
            Me.sys.CurrentMouseMode = "Pan"
            Me.sys.FixedMouseMode = True
            Return
        End If

        xApp.CurrentMouseTool = eMouseToolTypes.Pan


    End Sub
#End Region

#End Region

#Region "New Functions for BYTE array and many more functions for new drawing"


#Region "Basic functions"
    ''' <summary>
    ''' Return the bitmap with the fill color provided
    ''' </summary>
    ''' <param name="inColor">Color of the bitmap to provided</param>
    ''' <param name="Size">size of the boundary of the bitmap file (width and height)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetImageWithFillColor1(ByVal inColor As Integer, ByVal Size As Integer) As Drawing.Bitmap
        ' Size must be positive, since Bitmap throws for a zero width or height. Fill is pixel by
        ' pixel, so a 32 pixel image costs 1024 SetPixel calls.
        Dim Img As New Drawing.Bitmap(Size, Size)
        Dim cCol As Drawing.Color = GetColorFromInteger(inColor, 255)
        Dim i, j As Integer

        For j = 0 To Size - 1
            For i = 0 To Size - 1
                Img.SetPixel(i, j, cCol)
            Next
        Next

        Return Img


    End Function

    Private Function GetColorFromInteger(ByVal InValue As Integer, Optional ByVal TransFactor As Integer = 255) As Drawing.Color
        Dim R, G, B As Integer

        Dim tVal As Double = InValue
        Dim cCol As Drawing.Color

        ' Extraction follows the RGB function layout, so R here receives the blue byte. FromArgb
        ' below takes them in the order B, G, R to undo this. RGB(119,136,153) is 10061943, which
        ' splits into R=153, G=136 and B=119 and yields a color of 119, 136, 153.
        R = Int(tVal / 256 / 256)
        tVal = tVal - (R * (256 * 256))

        G = Int(tVal / 256)

        B = Int(tVal - (G * 256))

        ' The alpha is clamped because Color.FromArgb throws for components outside 0..255.
        If TransFactor > 255 Then
            TransFactor = 255
        End If

        If TransFactor < 0 Then
            TransFactor = 0
        End If

        cCol = Drawing.Color.FromArgb(TransFactor, B, G, R)

        Return cCol
    End Function

#End Region

#Region "To draw new model using DirectX11"

    ''' <summary>
    ''' Starts a rendered view of the scene. The scene to be rendered is found by looking
    ''' at ThisUnit.ModelView
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StartRenderedView(Optional ByVal inRenewDx As Boolean = False)


        'I am going to need an array of strings for error reporting...
        Dim errors(0) As String

        ' A new system is only built when none exists or a renewal is requested, as ToolReset
        ' does. Otherwise the existing view is kept.
        If sys Is Nothing OrElse inRenewDx Then
            If sys Is Nothing = False Then sys.Shutdown()
            sys = New ZENLELIX.ZENLELIXCommon.DX11.System.System
            Try
                If InitializeSystem(sys) Then
                    sys.Enabled = True
                    sys.Run(picMain, errors)
                    sys.RenderFrame()
                Else
                    ' If any initialization step fails, the picture box is hidden instead of
                    ' showing an empty view.
                    picMain.Visible = False
                End If

            Finally

            End Try
        End If


    End Sub

    Private Function InitializeSystem(ByRef ts As ZENLELIX.ZENLELIXCommon.DX11.System.System) As Boolean

        Dim errors(0) As String
        Dim dCenX As Double
        'Ok, we want to set the Eye position to the X,Y center
        'of the model.
        'And I would like to see the whole structure in the
        'view (if possible).  So here we go.  Move to the center
        Dim tB As Gr3D.sBounds3D = Me.m_Model.ComputeBounds
        ' Bounds are divided by CordFactor before the view is set, so the view and the floor use
        ' the same scaled coordinates as the camera.
        Dim dscale As Double = 1 / xApp.CordFactor
        tB.Scale(dscale, dscale, dscale)

        myDispSet.ViewSetting.SetView(tB)

        'The focus point is in the center of the Y
        'one view. 
        dCenX = tB.WidthX / 2

        ' dCenX has to be read before AverageSize, because after that call the X width holds the
        ' average width.
        tB.AverageSize()
        'The X Width is now the average width 
        Dim zm As Double = tB.DiagonalLength()
        ' The walk step is one hundredth of twice the averaged diagonal. A diagonal of 500 gives
        ' zm=1000 and a walk step of 10.
        zm = zm * 2

        'Expand the view slightly (see expand shrink function)
        tB.ExpandShrink(1.2, 1.2, 1.2)


        ' These values replace the initial eye and focus set in the field declarations, before the
        ' distance below is computed.
        Me.FocusPosition.X = myDispSet.ViewSetting.Focus.X
        Me.FocusPosition.Y = myDispSet.ViewSetting.Focus.Y
        Me.FocusPosition.Z = myDispSet.ViewSetting.Focus.Z

        Me.EyePosition.X = myDispSet.ViewSetting.Eye.X
        Me.EyePosition.Y = myDispSet.ViewSetting.Eye.Y
        Me.EyePosition.Z = myDispSet.ViewSetting.Eye.Z

        Dim lgtBkImage As Drawing.Bitmap = GetImageWithFillColor1(RGB(119, 136, 153), 32)
        Dim lgtSrcClrImage As Drawing.Bitmap = GetImageWithFillColor1(RGB(100, 136, 180), 32)
        Dim nimg As Drawing.Bitmap = GetImageWithFillColor1(255, 32)
        Dim GridImage As Drawing.Bitmap = GetImageWithFillColor1(RGB(240, 240, 240), 32)


        'sets the width and height of the graphics window
        If Not ts.InitializeConfiguration("Dx view", picMain.Width, picMain.Height) Then
            Return False
        End If

        ts.InitializeWindows(picMain)


        If Not ts.InitializeInput() Then
            Return False
        End If

        errors = New String(0) {}
        If Not ts.InitializeGraphics(picMain, errors) Then
            Return False
        End If

        Try
            Dim Gr As DX11.Graphics.Graphics = ts.Graphics
            ' Near plane, depth and zoom factor scale with the eye-to-focus distance. A distance
            ' of 1000 gives near 10, depth 10000 and zoom factor 10.
            Dim fZoomDistance As Double = (Me.EyePosition - Me.FocusPosition).Length()

            ts.SetScreenNear(fZoomDistance * 0.01)
            ts.SetScreendepth(fZoomDistance * 10)
            ts.SetZoomFactor(fZoomDistance * 0.01)

            Gr.InitializeD3D(ts.Configuration, Me.picMain.Handle, errors)


            'The direct 3d device is set up.  Now it is time to build your models
            'and shaders.  These are the lines for the initial view.
            Gr.InitializeCamera(Me.EyePosition.X, Me.EyePosition.Y, Me.EyePosition.Z, Me.FocusPosition.X, Me.FocusPosition.Y, Me.FocusPosition.Z)

            'Add lines here. It is big initial model to be loaded here
            Dim connection As DX11.Graphics.Lines.ModelFormat() = Me.InitializeConnectionLines()
            ' A Nothing result from InitializeConnectionLines makes this .Length throw. The Catch
            ' below turns that into a False return.
            If connection.Length > 0 Then
                Gr.InitializeFrameLines(connection, GridImage)
            End If


            'Add solid elements
            Dim cSolidElements As DX11.Graphics.Model.ModelFormat() = Me.InitializeConnection()

            If cSolidElements.Length > 0 Then

                'Following line its concept like having stones from gardent and then adding them to room model
                Gr.InitializeOneModel(cSolidElements, False, lgtBkImage)
            End If

            Dim vdontcare As DX11.Graphics.UnShaddedAreas.ModelFormat() = Me.InitializeConnectionUnShaddedArea()

            'Add unshaded areas
            Dim cUnShdElements As DX11.Graphics.UnShaddedAreas.ModelFormat() = Me.InitializeConnectionUnShaddedArea()

            If cUnShdElements.Length > 0 Then

                Gr.InitializeUnShaddedAreas(cUnShdElements, GridImage)
            End If


            'and if you want a floor (that is a really good idea).  Use the bounds3d
            'to compute how big you need to make your floor
            Dim tF As DX11.Graphics.Model.ModelFormat() = Me.IntiailizeModelFloor(tB)
            ' The floor is added even when the line, solid and unshaded lists are empty.
            Gr.InitializeFloorModel(tF, GridImage)

            'Now initialize shaders that will be used with the stuff when rendering
            '
            'You might want diffuse shader, some simple shader
            Gr.InitializeLightShader(picMain.Handle)
            'You definitely need a Light for the diffuse shader
            Gr.InitializeLight()

            'If you want spotlighting effects you need a spotlight shader
            Gr.InitializeSpotLightShader(picMain.Handle)
            'If you initialize the shader you need a spotlight
            Gr.InitializeSpotLight()

            'Use the default texture shader.  I heartily recommend this.
            Gr.InitializeTextureShader(picMain.Handle)

            'If you want to do reflection, mirror, there are shaders
            'available for this
            Gr.InitializeReflectionShader(picMain.Handle)

            'If you want to do the render texture thing to get a full screen
            'glow or flatten scene
            Gr.InitializeRenderTexture(picMain.Handle, ts.Configuration.Width, ts.Configuration.Height)

            'If you do the render texture you also need a bunch of shaders
            'to render to:
            'Depth shader is essential for shadow effects
            Gr.InitializeDepthShader(picMain.Handle)
            Gr.InitializeShadowShader(picMain.Handle) 'a generic shadow shader
            Gr.InitializeColorShader(picMain.Handle)  'just renders a flat color
            'Add whatever else you want and create the algorithm to
            'extract a glow effect from your color texture.
            Gr = Nothing
            ' Here sys and ts are the same object, because StartRenderedView passes sys in ByRef.
            sys.SetWalkStep(zm / 100)
        Catch
            Return False
        End Try


        Return True
    End Function

    ''' <summary>
    ''' Convert from SAP integer color to Windows Drawing color, optionally with transparency.
    ''' </summary>
    ''' <param name="InColor">SAP color value, Long integer</param>
    ''' <param name="Tfactor">transparency factor</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ConvertIntegerToColor(ByVal InColor As Integer, Optional ByRef Tfactor As Integer = 255) As Drawing.Color
        'FROM Sap.bas had the tRNS conversion, a transparency factor. tRNS
        'is the acronym of transparent and being well we cannot have that.
        'We need T-tRNS or ttrns. Wouldn't have ctrns work as well?

        Dim nG, nR, nB As Integer 'R G and B 0 to 256 colors for each
        Dim tVal As Double, tRNS As Integer
        Dim returnColor As New Drawing.Color

        Try

            If InColor < 0 Then
                'SAP puts a negative color value for
                'the transparency
                'So for negatives we just go from the top
                Dim nng As Long
                ' A negative SAP value is shifted up by Int32.MaxValue and then split like a
                ' positive one. For -1, nng is 2147483646, tRNS is 127 and Tfactor is 128, leaving
                ' B=255, G=255 and R=254.
                nng = Int32.MaxValue + InColor 'signed to int conversion
                ' tRNS is at most 127 in either branch, so tRNS*256*256*256 stays within Integer
                ' range.
                If nng > &H1000000 Then
                    tRNS = Int(nng / 256 / 256 / 256)
                    nng = nng - (tRNS * 256 * 256 * 256)
                    Tfactor = 255 - tRNS
                    'we need another temp variable. This is 
                    'overflowing. iTemp I think is too small for this.
                End If
                nB = Int(nng / 256 / 256)
                tVal = nng - (nB * 256 * 256)
                nG = Int(tVal / 256)
                nR = tVal - (nG * 256)
                'sometimes it goes over.
                If nR > 255 Then nR = 255
                If nG > 255 Then nG = 155
                If nB > 255 Then nB = 255

                returnColor = Drawing.Color.FromArgb(Tfactor, nR, nG, nB)
            Else
                InColor = Math.Abs(InColor)
                ' Values above &H1000000 carry transparency in the top byte. For 2*&H1000000 +
                ' RGB(10,20,30), tRNS is 2, Tfactor is 253 and the color is R=10, G=20, B=30. A
                ' value of exactly &H1000000 is not stripped; it gives nB=256, which is clamped to
                ' 255 below.
                If InColor > &H1000000 Then
                    tRNS = Int(InColor / 256 / 256 / 256)
                    InColor = InColor - (tRNS * 256 * 256 * 256)
                    Tfactor = 255 - tRNS
                End If
                ' The layout matches the VB RGB function: blue in the high byte and red in the low
                ' byte.
                nB = Int(InColor / 256 / 256)
                tVal = InColor - (nB * 256 * 256)
                nG = Int(tVal / 256)
                nR = tVal - (nG * 256)
                'sometimes it goes over.
                If nR > 255 Then nR = 255
                If nG > 255 Then nG = 155
                If nB > 255 Then nB = 255
                returnColor = Drawing.Color.FromArgb(Tfactor, nR, nG, nB)
            End If

        Catch ex As Exception
            ' On an exception the color built so far is returned, which is the default Color when
            ' nothing was assigned yet.
            Return returnColor
        End Try


        Return returnColor
    End Function

    ''' <summary>
    ''' This method creates a model array for a transparent model 
    ''' in the dx11.graphics.unshadedareas model. This is need to be 
    ''' a class for this model array if the models are transparent.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InitializeConnectionUnShaddedArea() As DX11.Graphics.UnShaddedAreas.ModelFormat()
        Dim tentities As Gr3D.cGMEntities
        Dim tModel As cCableStayedBridgeTwoTowrs

        Dim tAppM As Object = Me.m_Model
        If TypeOf (tAppM) Is cCableStayedBridgeTwoTowrs Then
            tModel = CType(tAppM, cCableStayedBridgeTwoTowrs)
        Else
            Return Nothing
        End If

        tentities = tModel.GetTriangles(Me.myDispSet)
        Dim ncount As Integer = tentities.Items.Count
        ' Each triangle takes three slots. Entities that are not triangles are skipped, and the
        ' array is trimmed afterwards to the slots actually written.
        Dim allModel(ncount * 3 - 1) As DX11.Graphics.UnShaddedAreas.ModelFormat
        Dim actualNum As Integer = -1
        For i As Integer = 0 To ncount - 1
            Dim tEnt As Gr3D.cGMEntity = tentities.Item(i)
            If TypeOf (tEnt) Is Gr3D.cGMTriangle Then
                Dim Tri As Gr3D.cGMTriangle = CType(tEnt, Gr3D.cGMTriangle)
                'Point 1

                actualNum += 1
                With allModel(actualNum)
                    .x = Tri.Pt1.X
                    .y = Tri.Pt1.Y
                    .z = Tri.Pt1.Z

                    Dim tempTransparency As Integer = 255
                    Dim cColor As Drawing.Color = ConvertIntegerToColor(Tri.Pt1.Color, tempTransparency)

                    ' Color channels are divided by 256, so 255 maps to about 0.996, while alpha
                    ' is divided by 255 and reaches 1.0.
                    Dim col As New SharpDX.Color4(cColor.R / 256, cColor.G / 256, cColor.B / 256, tempTransparency / 255)
                    .clr = col

                End With

                actualNum += 1
                With allModel(actualNum)
                    .x = Tri.Pt2.X
                    .y = Tri.Pt2.Y
                    .z = Tri.Pt2.Z

                    Dim tempTransparency As Integer = 255
                    Dim cColor1 As Drawing.Color = ConvertIntegerToColor(Tri.Pt2.Color, tempTransparency)
                    Dim col1 As New SharpDX.Color4(cColor1.R / 256, cColor1.G / 256, cColor1.B / 256, tempTransparency / 255)

                    .clr = col1
                End With

                actualNum += 1
                With allModel(actualNum)
                    .x = Tri.Pt3.X
                    .y = Tri.Pt3.Y
                    .z = Tri.Pt3.Z

                    Dim tempTransparency As Integer = 255
                    Dim cColor3 As Drawing.Color = ConvertIntegerToColor(Tri.Pt3.Color, tempTransparency)
                    Dim col3 As New SharpDX.Color4(cColor3.R / 256, cColor3.G / 256, cColor3.B / 256, tempTransparency / 255)
                    .clr = col3
                End With


            End If
        Next

        ' When no triangle is found, actualNum stays -1 and the array is returned at its original
        ' ncount*3 length.
        If actualNum > -1 Then
            ReDim Preserve allModel(actualNum)
        End If
        Return allModel
    End Function

    Private Function InitializeConnection() As DX11.Graphics.Model.ModelFormat()
        Dim tentities As Gr3D.cGMEntities
        Dim tModel As cCableStayedBridgeTwoTowrs

        Dim tAppM As Object = Me.m_Model
        If TypeOf (tAppM) Is cCableStayedBridgeTwoTowrs Then
            tModel = CType(tAppM, cCableStayedBridgeTwoTowrs)
        Else
            Return Nothing
        End If

        tentities = tModel.GetTriangles(Me.myDispSet)
        Dim ncount As Integer = tentities.Items.Count
        Dim allModel(ncount * 3 - 1) As DX11.Graphics.Model.ModelFormat
        Dim actualNum As Integer = -1
        For i As Integer = 0 To ncount - 1
            Dim tEnt As Gr3D.cGMEntity = tentities.Item(i)
            If TypeOf (tEnt) Is Gr3D.cGMTriangle Then
                Dim Tri As Gr3D.cGMTriangle = CType(tEnt, Gr3D.cGMTriangle)
                'Point 1
                actualNum += 1
                ' Vertices are written in the order Pt3, Pt2, Pt1, the reverse of the
                ' unshaded-area list, with texture corners (0,0), (1,0) and (0,1).
                With allModel(actualNum)

                    .x = Tri.Pt3.X
                    .y = Tri.Pt3.Y
                    .z = Tri.Pt3.Z

                    .nx = Tri.N3.X
                    .ny = Tri.N3.Y
                    .nz = Tri.N3.Z

                    .tu = 0
                    .tv = 0

                End With

                actualNum += 1
                With allModel(actualNum)

                    .x = Tri.Pt2.X
                    .y = Tri.Pt2.Y
                    .z = Tri.Pt2.Z

                    .nx = Tri.N2.X
                    .ny = Tri.N2.Y
                    .nz = Tri.N2.Z

                    .tu = 1
                    .tv = 0

                End With

                actualNum += 1
                With allModel(actualNum)

                    .x = Tri.Pt1.X
                    .y = Tri.Pt1.Y
                    .z = Tri.Pt1.Z

                    .nx = Tri.N1.X
                    .ny = Tri.N1.Y
                    .nz = Tri.N1.Z

                    .tu = 0
                    .tv = 1
                End With


            End If
        Next

        If actualNum > -1 Then
            ReDim Preserve allModel(actualNum)
        End If
        Return allModel
    End Function

    ''' <summary>
    ''' This code adds all the line entities to the grid model for DX
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InitializeConnectionLines() As DX11.Graphics.Lines.ModelFormat()
        Dim tentities As Gr3D.cGMEntities
        Dim tModel As cCableStayedBridgeTwoTowrs

        Dim tAppM As Object = Me.m_Model
        If TypeOf (tAppM) Is cCableStayedBridgeTwoTowrs Then
            tModel = CType(tAppM, cCableStayedBridgeTwoTowrs)
        Else
            Return Nothing
        End If

        tentities = tModel.GetLines(Me.myDispSet)

        Dim ncount As Integer
        ncount = tentities.Count()

        ' Each line takes two vertex slots, one for each end point.
        Dim allModel(ncount * 2 - 1) As DX11.Graphics.Lines.ModelFormat
        Dim actualNum As Integer = -1
        For i As Integer = 1 To ncount
            Dim tEnt As Gr3D.cGMEntity = tentities.Item(i)
            If TypeOf (tEnt) Is Gr3D.cGMLine Then
                Dim li As Gr3D.cGMLine = CType(tEnt, Gr3D.cGMLine)
                'Point 1
                actualNum += 1
                With allModel(actualNum)
                    .x = li.Pt1.X
                    .y = li.Pt1.Y
                    .z = li.Pt1.Z

                    Dim tempTransparency As Integer = 255
                    ' The color is passed through Math.Abs, so a negative line color takes the
                    ' positive branch of ConvertIntegerToColor. Alpha is fixed at 1.0 regardless
                    ' of the returned Tfactor.
                    Dim cColor As Drawing.Color = ConvertIntegerToColor(Math.Abs(li.Pt1.Color), tempTransparency)
                    Dim col As SharpDX.Color4 = New SharpDX.Color4 _
                       (cColor.R / 256, cColor.G / 256, cColor.B / 256, 1.0F)
                    .clr = col
                End With

                actualNum += 1
                With allModel(actualNum)
                    .x = li.Pt2.X
                    .y = li.Pt2.Y
                    .z = li.Pt2.Z

                    Dim tempTransparency As Integer = 255
                    Dim cColor As Drawing.Color = ConvertIntegerToColor(Math.Abs(li.Pt2.Color), tempTransparency)
                    Dim col As SharpDX.Color4 = New SharpDX.Color4(cColor.R / 256, cColor.G / 256, cColor.B / 256, 1.0F)
                    .clr = col
                End With
            End If
        Next

        If actualNum > -1 Then
            ReDim Preserve allModel(actualNum)
        End If
        Return allModel
    End Function
    ''' <summary>
    ''' Initializes the floor model for the DX model
    ''' </summary>
    ''' <param name="tB"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IntiailizeModelFloor(ByVal tB As Gr3D.sBounds3D) As DX11.Graphics.Model.ModelFormat()

        ' A list is used to collect the floor vertices so no array has to be resized while
        ' copying.
        Dim allModel As New List(Of strData2) 'If I don't use a list, I have to Preserve
        Dim allModel1() As strData2 = GetVerticesForFloor(tB)
        ' The loop runs to totalFaces inclusive because GetVerticesForFloor leaves totalFaces set
        ' to the last vertex index, not a face count. It must run after that call, since the call
        ' is what sets the bound. For one face that is 5, so all six vertices, indices 0 to 5, are
        ' copied.
        For j As Integer = 0 To totalFaces
            allModel.Add(allModel1(j))
        Next

        Dim le As Integer = allModel.Count - 1
        Dim finalModel(le) As DX11.Graphics.Model.ModelFormat

        For i As Integer = 0 To le

            With finalModel(i)

                .x = allModel(i).pos.X
                .y = allModel(i).pos.Y
                .z = allModel(i).pos.Z
                .nx = allModel(i).norm.X
                .ny = allModel(i).norm.Y
                .nz = allModel(i).norm.Z
                .tu = allModel(i).tex.X
                .tv = allModel(i).tex.Y
            End With
        Next
        Return finalModel
    End Function

    ''' <summary>
    ''' IntiailizeModelFloor reads only pos, norm and tex from this structure.
    ''' </summary>
    Public Structure strData2

        ''' <summary>
        ''' the x,y,z location of the vertex in world space.
        ''' </summary>
        ''' <remarks></remarks>
        Public pos As SharpDX.Vector4

        ''' <summary>
        ''' Normal to the surface
        ''' </summary>
        ''' <remarks></remarks>
        Public norm As SharpDX.Vector3

        ''' <summary>
        ''' Diffuse scalar color 
        ''' </summary>
        ''' <remarks></remarks>
        Public color As SharpDX.Vector4

        ''' <summary>
        ''' 2D location in texture image. For 3D texture images it is 
        ''' x,y,z
        ''' </summary>
        ''' <remarks></remarks>
        Public tex As SharpDX.Vector2

    End Structure


    Private Function GetVerticesForFloor(ByVal tB As Gr3D.sBounds3D) As strData2()
        ' One face is split into two triangles of three vertices each, so model is sized 0 to 5.
        totalFaces = 1
        Dim triangleCount As Integer = totalFaces * 2
        Dim model(triangleCount * 3 - 1) As strData2

        Dim dTextureWidth As Double = 1, dTextureHeight As Double = 1
        Dim vertexCount As Integer = -1

        Dim scale As SharpDX.Vector3 = New SharpDX.Vector3(0.0F, 0.0F, 1.0F)
        scale.Normalize()

        Dim gray As SharpDX.Vector4 = New SharpDX.Vector4(0.25, 0.25, 0.25, 1.0)

        Dim left As Double, right As Double, top As Double, bottom As Double, front As Double
        ' The span is at least 1 and the larger side is copied to the other, so a flat or
        ' single-point model still gets a square floor. For X 0..100 and Y 0..40 both spans become
        ' 100, and the floor covers X -100..200 and Y -100..140.
        Dim dWidth As Double = Math.Max(Math.Abs(tB.MaxX - tB.MinX), 1)
        Dim dHeight As Double = Math.Max(Math.Abs(tB.MaxY - tB.MinY), 1)
        If dWidth > dHeight Then
            dHeight = dWidth
        Else
            dWidth = dHeight
        End If
        left = tB.MinX - dWidth
        right = tB.MaxX + dWidth
        top = tB.MinY - dHeight
        bottom = tB.MaxY + dHeight
        ' The floor lies in the plane of the model's lowest Z, facing +Z through the normal set
        ' above.
        front = tB.MinZ


        '2------3
        '|1    /|
        '|   /4|
        '0/-----5

        vertexCount += 1
        ' Only X, Y and Z of pos reach the floor model. The W value and the gray color are not
        ' copied by IntiailizeModelFloor.
        model(vertexCount).pos = New SharpDX.Vector4(left, top, front, 0.0)
        model(vertexCount).norm = New SharpDX.Vector3(scale.X, scale.Y, scale.Z)
        model(vertexCount).color = gray
        ' The texture width and height are 1, so texture coordinates equal the world X and Y of
        ' the vertex.
        model(vertexCount).tex = New SharpDX.Vector2(model(vertexCount).pos.X / dTextureWidth, model(vertexCount).pos.Y / dTextureHeight)

        vertexCount += 1
        model(vertexCount).pos = New SharpDX.Vector4(right, top, front, 0.0)
        model(vertexCount).norm = New SharpDX.Vector3(scale.X, scale.Y, scale.Z)
        model(vertexCount).color = gray
        model(vertexCount).tex = New SharpDX.Vector2(model(vertexCount).pos.X / dTextureWidth, model(vertexCount).pos.Y / dTextureHeight)

        vertexCount += 1
        model(vertexCount).pos = New SharpDX.Vector4(right, bottom, front, 0.0)
        model(vertexCount).norm = New SharpDX.Vector3(scale.X, scale.Y, scale.Z)
        model(vertexCount).color = gray
        model(vertexCount).tex = New SharpDX.Vector2(model(vertexCount).pos.X / dTextureWidth, model(vertexCount).pos.Y / dTextureHeight)

        vertexCount += 1
        model(vertexCount).pos = New SharpDX.Vector4(left, top, front, 0.0)
        model(vertexCount).norm = New SharpDX.Vector3(scale.X, scale.Y, scale.Z)
        model(vertexCount).color = gray
        model(vertexCount).tex = New SharpDX.Vector2(model(vertexCount).pos.X / dTextureWidth, model(vertexCount).pos.Y / dTextureHeight)

        vertexCount += 1
        model(vertexCount).pos = New SharpDX.Vector4(right, bottom, front, 0.0)
        model(vertexCount).norm = New SharpDX.Vector3(scale.X, scale.Y, scale.Z)
        model(vertexCount).color = gray
        model(vertexCount).tex = New SharpDX.Vector2(model(vertexCount).pos.X / dTextureWidth, model(vertexCount).pos.Y / dTextureHeight)

        vertexCount += 1
        model(vertexCount).pos = New SharpDX.Vector4(left, bottom, front, 0.0)
        model(vertexCount).norm = New SharpDX.Vector3(scale.X, scale.Y, scale.Z)
        model(vertexCount).color = gray
        model(vertexCount).tex = New SharpDX.Vector2(model(vertexCount).pos.X / dTextureWidth, model(vertexCount).pos.Y / dTextureHeight)

        ' From here on totalFaces holds UBound(model), which is 5 for two triangles, and
        ' IntiailizeModelFloor uses it as the inclusive upper index.
        totalFaces = UBound(model)
        Return model
    End Function
#End Region

    ''' <summary>
    ''' Main code to be called to render 3D view
    ''' </summary>
    ''' <param name="inRset">if true, renders the 3D view if it is already not opened or renders view from zero if projection changes</param>
    ''' <remarks></remarks>
    Public Sub RefreshView(ByVal inRset As Boolean)
        If inRset Then
            ' This calls UpdateModelAndView with renewal, so under DirectX 11 a new system is built
            ' from the current model and view.
            UpdateModelAndView(True)
            If UseDirectX11Code Then
                sys.RenderFrame()
            Else
                dx.oneFrameRender()
            End If
        Else
            ' With inRset False this calls the private parameterless overload below.
            RefreshView()
        End If
    End Sub


    ''' <summary>
    ''' This method initiates the view on the screen.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateModelAndView(Optional ByVal inRenewDx As Boolean = False)

        If UseDirectX11Code Then
            Try
                StartRenderedView(inRenewDx)

            Catch ex As Exception

            End Try

            ' The legacy dx object is only created after this return. Under UseDirectX11Code, dx
            ' stays Nothing.
            Return
        End If



        Dim tB As Gr3D.sBounds3D = Me.m_Model.ComputeBounds
        Dim dscale As Double = 1 / xApp.CordFactor
        tB.Scale(dscale, dscale, dscale)

        myDispSet.ViewSetting.SetView(tB)
        Me.m_OrthoView = myDispSet.ViewSetting.OrthoCode
        Me.m_AperAngle = myDispSet.ViewSetting.Apperture
        ' Orthographic projection is encoded as an aperture of 0, which the zoom handlers check
        ' for.
        If myDispSet.ViewSetting.ViewProjection = cModelViewSetting.eViewProjectionTypes.Orthographic Then
            Me.m_AperAngle = 0
        End If

        Dim eyeV As Microsoft.DirectX.Vector3 = myDispSet.ViewSetting.GetEyeVector()
        Dim FocusV As Microsoft.DirectX.Vector3 = myDispSet.ViewSetting.GetFocusVector()
        Dim tNear As Double = myDispSet.ViewSetting.NearPlane
        Dim tFar As Double = myDispSet.ViewSetting.FarPlane
        Dim tSettings As DX.cGraphicsDX.sDXSettings

        If Me.dx Is Nothing Then
            Me.dx = New DX.cGraphicsDX(1, Me.picMain, eyeV, FocusV, m_OrthoView, m_AperAngle, tFar, tNear)
        Else

            ' On renewal with a live device, the device is rebuilt keeping only ShowScreenAxes.
            ' The saved settings are reapplied further down.
            If inRenewDx AndAlso Me.dx.IsDeviceLost = False Then

                tSettings = dx.GetPreviousValues

                xApp.ApplicationIsInitializing = True

                Dim tSh As Boolean = dx.ShowScreenAxes

                Me.dx.Dispose()
                Me.dx.DisposeAll()
                Me.dx = Nothing


                Me.dx = New DX.cGraphicsDX(1, Me.picMain, eyeV, FocusV, m_OrthoView, m_AperAngle, tFar, tNear)


                Me.dx.ShowScreenAxes = tSh

                xApp.ApplicationIsInitializing = False



            Else
                ' The camera state, matrices and zoom values are captured so the recreated device
                ' can show the same view without a jump.
                tSettings = Me.dx.GetPreviousValues() 'store all the DX settings
                Dim lpos As Microsoft.DirectX.Vector3 = dx.EyePosition
                Dim lFocPos As Microsoft.DirectX.Vector3 = Me.dx.FocusPosition
                Dim tp As Microsoft.DirectX.Matrix = Me.dx.D3Device.Transform.Projection
                Dim tV As Microsoft.DirectX.Matrix = Me.dx.D3Device.Transform.View
                Dim tzh As Single, tZW As Single, tsZom As Single, tdxp As Single, tdyp As Single

                tzh = dx.DXZoomHeight
                tZW = dx.DXZoomWidth
                tsZom = dx.ZoomFactorX
                tdxp = Me.dx.DXProjection
                tdyp = dx.DyProjection

                xApp.ApplicationIsInitializing = True

                'This causes another bunch of trouble handling issues when you have a memory stream as
                'the source for the resource.  DO NOT DO THIS Unless you know what is going on. It will
                'work, but will most likely cause a memory leak.

                Me.dx.Dispose()
                Me.dx.DisposeAll()
                Me.dx = Nothing
                ' In this branch the initializing flag is cleared before the new device is built.
                ' In the renewal branch it stays set during construction.
                xApp.ApplicationIsInitializing = False

                Me.dx = New DX.cGraphicsDX(1, Me.picMain, eyeV, FocusV, m_OrthoView, m_AperAngle, tFar, tNear)

                Me.dx.EyePosition = lpos
                Me.dx.FocusPosition = lFocPos
                Me.dx.D3Device.Transform.View = tV
                Me.dx.D3Device.Transform.Projection = tp
                Me.dx.DXZoomHeight = tzh
                Me.dx.DXZoomWidth = tZW
                Me.dx.ZoomFactorX = tsZom
                Me.dx.DXProjection = tdxp
                Me.dx.DyProjection = tdyp



            End If
        End If

        dx.SetStructureSize(tB.MinX, tB.MinY, tB.MinZ, tB.MaxX, tB.MaxY, tB.MaxZ)

        ' A full view is performed only on renewal. The centering pan runs for every 2D or
        ' orthographic view.
        If myDispSet.ViewSetting.ViewType = cModelViewSetting.eMainViewTypes.View2D OrElse m_AperAngle = 0 Then
            Dim dist As Double = (eyeV - FocusV).Length()
            If inRenewDx Then
                dx.PerformFullView(dist)
            End If
            dx.PerformPan(Me.picMain, CInt(Me.picMain.Width / 2), CInt(Me.picMain.Height / 2), Me.picMain.Width / 2, Me.picMain.Height / 2)
        End If

        dx.BackGroundColor = myDispSet.BackColor
        m_Model.UpdateDisplay(dx, myDispSet)

        ' tSettings is only assigned when dx already existed. A renewal with no previous dx
        ' applies a default structure.
        If inRenewDx Then
            dx.SetPreviousValues(tSettings)
        End If

        Try
            Me.dx.oneFrameRender()
        Catch ex As Exception

        End Try


    End Sub
    Private Sub RefreshView()
        ' Under UseDirectX11Code, dx is always Nothing, so this always falls through to
        ' UpdateModelAndView.
        If Me.dx Is Nothing Then
            UpdateModelAndView()
            Exit Sub
        End If

        m_Model.UpdateDisplay(dx, myDispSet)

        Try
            Me.dx.oneFrameRender()
        Catch ex As Exception

        End Try

    End Sub


#End Region

End Class
