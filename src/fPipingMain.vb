' A dialog form builds a model out of piping, tube, plate, transition and connection components,
' shows a 3D preview of it, and exports the result to a structural analysis program when OK is
' pressed. The user picks a category and a type in two combo boxes, edits the new component in an
' editor dialog, and the component is added both to lstMain and to m_Model.Components, whose
' indices are kept in step. Each edit rebuilds the preview through UpdateModelAndView. The preview
' has two paths chosen by UseDirectX11Code: a DirectX 11 system held in sys, or the older
' cGraphicsDX renderer held in dx. A cloned snapshot taken before a delete lets one delete be
' undone until the next add, copy or modify.
Option Strict Off
Option Explicit On
Imports System
Imports SharpDX.Direct3D
Imports SharpDX
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports ZENLELIX.NAUtil
Imports ZENLELIX.NAUtil.Gr3D
Imports ZENLELIX.ExtendedTemplates.DX
Imports ZENLELIX.ExtendedTemplates.xApp
Imports ZENLELIX.ZENLELIXCommon
Imports mdx = Microsoft.DirectX
Imports dx9 = Microsoft.DirectX.Direct3D
Imports ZENLELIX.ZENLELIXCommon.DX11.System
Imports ZENLELIX.ZENLELIXCommon.DX11.Graphics
Public Class fPipingMain
    Inherits ZENLELIX.ZENLELIXCommon.fFormBase
    'The Form contains the following:
    ' Add Components ( Define and Add )
    ' Edit Components ( Add Copy, Modify, Undo Delete, Delete )
    ' Locate   ( Assigned Location to all placed components At Once)
    ' OK and Cancel 
    ' Preview of Model in Ortho 3D Views
    Private UseDirectX11Code As Boolean = True
    ''' <summary>
    ''' Holds the component list, transformation and export flags; every list edit in the handlers
    ''' below is applied to both m_Model.Components and lstMain at the same index, so the two must
    ''' stay in one-to-one order.
    ''' </summary>
    Private m_Model As cTemplateModel
    ''' <summary>
    ''' Renderer for the path taken when UseDirectX11Code is False; sys is the renderer when it is
    ''' True, and each handler checks the flag before touching either one.
    ''' </summary>
    Private dx As cGraphicsDX
    ''' <summary>
    ''' Ortho view code copied from the view settings in UpdateModelAndView; the legacy zoom
    ''' handlers use it to choose orthographic zoom for ISO and ISO2 views.
    ''' </summary>
    Private m_OrthoView As Integer
    ''' <summary>
    ''' Aperture angle of the legacy camera; UpdateModelAndView forces it to 0 for orthographic
    ''' projection, and the zoom handlers treat 0 as a request for orthographic zoom.
    ''' </summary>
    Private m_AperAngle As Double
    Private myDispSet As cDisplaySettingsPiping
    ''' <summary>
    ''' Clone of the whole component list taken just before a delete; Undo rebuilds the list from
    ''' it, and add, copy and modify set it back to Nothing, so only the most recent delete can be
    ''' undone.
    ''' </summary>
    Private m_ComponentBackup As cTemplateComponents
    ''' <summary>
    ''' List position of the last deleted component, used to reselect that row after Undo.
    ''' </summary>
    Private m_IndexDeleted As Integer
    'Rendering System
    Dim orthoView As Integer = 0
    Dim aperAngle As Double
    Dim myCurrentMouseX As Double = 0
    Dim myCurrentMouseY As Double = 0
    ''' <summary>
    ''' DirectX 11 rendering system; it is created or replaced only in StartRenderedView and shut
    ''' down when the form closes.
    ''' </summary>
    Dim sys As ZENLELIX.ZENLELIXCommon.DX11.System.System
    ''' <summary>
    ''' Default camera eye and focus; InitializeSystem overwrites both from the display settings
    ''' before the camera is built.
    ''' </summary>
    Dim EyePosition As New Vector3(1200.0F, 1200.0F, 1300.0F)
    Dim FocusPosition As New Vector3(432.0F, 432.0F, 288.0F)
    ''' <summary>
    ''' Shared between GetVerticesForFloor, which sets it to the floor array's upper bound, and
    ''' IntiailizeModelFloor, which copies vertices 0 through this value, so the two must be called
    ''' in that order.
    ''' </summary>
    Dim totalFaces As Integer
    '
    Public ProcessProgramName As String
    ''' <summary>
    ''' Process name and ID must both be non-empty for OK to export into a running process;
    ''' ProcessID is converted with CInt, so it must hold numeric text.
    ''' </summary>
    Public ProcessID As String
    ''' <summary>
    ''' The three unit fields are read by InitializeApplication during Load, so the caller must set
    ''' them before the form is shown.
    ''' </summary>
    Public ForceUnit As cUnits.eForce
    Public LengthUnit As cUnits.eLength
    Public TempratureUnit As cUnits.eTemperature
    ' exported database units (from Sap2000)
    Public SAP2000DataBaseUnits As Integer

    ''' <summary>
    ''' KeyPreview lets the form see key events before the focused control does.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        '
        KeyPreview = True

    End Sub

    ''' <summary>
    ''' Redraws the preview whenever the form regains activation, using whichever renderer is
    ''' active.
    ''' </summary>
    Private Sub fPipingMain_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        If UseDirectX11Code = False Then
            If Not dx Is Nothing Then dx.oneFrameRender()
        Else
            ' Any exception from rendering is swallowed, including the case where sys has not been
            ' created yet.
            Try
                sys.RenderFrame()
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Releases the renderer's resources on close; for the DX11 path a failure during shutdown is
    ''' ignored so the form can still close.
    ''' </summary>
    Private Sub fPipingMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If UseDirectX11Code = False Then
            If Not dx Is Nothing Then dx.DisposeAll()
        Else
            Try
                If Not sys Is Nothing Then sys.Shutdown()
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Load order matters: help, then application units and a fresh model, then the combo boxes,
    ''' and only then the first render, which needs the model and display settings to exist.
    ''' </summary>
    Private Sub fPipingMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Set Help
        SetHelp(Me, Me.HelpProvider1, 730)
        ' Creates m_Model and myDispSet, which every later step reads.
        InitializeApplication()
        InitializeForm()
        ' The legacy path draws nothing here; dx is created on the first UpdateModelAndView call
        ' that an edit triggers.
        If UseDirectX11Code = True Then
            ' On first load sys is Nothing, so UpdateModelAndView calls StartRenderedView, which
            ' builds sys; it is checked again because a failed initialization can still leave it
            ' Nothing.
            If sys Is Nothing Then
                Try
                    UpdateModelAndView()
                    If Not sys Is Nothing Then
                        sys.Enabled = True
                        sys.RenderFrame()
                    End If
                Catch ex As Exception
                End Try
            Else
                If Not sys Is Nothing Then
                    sys.Enabled = True
                    sys.RenderFrame()
                End If
            End If
        End If
    End Sub
    ' Set the Help
    Public Sub SetHelp(ByRef MyForm As System.Windows.Forms.Form, ByRef MyHelpProvider As System.Windows.Forms.HelpProvider, ByVal HelpTopic As Integer)
        ' HelpPath starts empty, so the first branch below is the one taken and the help file is
        ' looked up next to the running executable.
        Dim HelpPath As String = ""
        Dim SapHelpFileName As String = "SAP2000.chm"
        ' UseCHMHelpOnly is a member declared outside this file; this method sets it each time it
        ' runs.
        UseCHMHelpOnly = True
        Dim helpKeyword As String
        Try
            ' With Option Strict Off the integer topic converts implicitly to its decimal text,
            ' which SetHelpKeyword then uses as a topic ID.
            helpKeyword = HelpTopic
            If HelpPath = "" Then
                ' Help is in same folder as the main executable (in this library)
                MyHelpProvider.HelpNamespace = My.Application.Info.DirectoryPath & "\" & SapHelpFileName
            Else
                ' Run from source code: help is pointed to SAP2000 application
                MyHelpProvider.HelpNamespace = HelpPath & SapHelpFileName
            End If
            ' The keyword together with the TopicId navigator opens the given topic when F1 is
            ' pressed on the form; any failure here is ignored so help setup never blocks loading.
            MyHelpProvider.SetHelpKeyword(MyForm, helpKeyword)
            MyHelpProvider.SetHelpNavigator(MyForm, HelpNavigator.TopicId)
        Catch ex As Exception
        End Try
    End Sub
    ' Initialize The Application
    Private Sub InitializeApplication()
        ' Sets the application-wide units from the three public unit fields before any component
        ' or model is created.
        ZENLELIX.NAUtil.Common.xApp.InitializeApplication(New cUnits() With {.Length = LengthUnit, .Force = ForceUnit, .Temperature = TempratureUnit})

        ' A new model and display settings are made on every call, discarding any earlier
        ' components.
        m_Model = New cTemplateModel
        myDispSet = New cDisplaySettingsPiping()
    End Sub
    ''' <summary>
    ''' Fills the category combo; setting its SelectedIndex raises cboCompCat_SelectedIndexChanged,
    ''' which fills the type combo, so both combos are ready before any add.
    ''' </summary>
    Private Sub InitializeForm()
        '
        ' Add Categories to Combo Box
        Dim mTexts As String() = xApp.GetEnumDescriptionArray(GetType(eComponentCategories))
        cboCompCat.Items.AddRange(mTexts)
        ' Changing the index from -1 to 0 raises SelectedIndexChanged, which populates
        ' cboCompType.
        cboCompCat.SelectedIndex = 0
        '
        ' Set Buttons
        UpdateEditButtons()
        '
    End Sub

    'Render the DirectX 11 Code
    Private Sub picMain_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picMain.MouseEnter
        ' Both branches focus picMain so that mouse wheel events, which go to the focused control,
        ' reach picMain_MouseWheel.
        If UseDirectX11Code = True Then
            picMain.Focus()
        Else
            picMain.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Repaints from the active renderer; nothing is drawn until that renderer has been created.
    ''' </summary>
    Private Sub picMain_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picMain.Paint
        If UseDirectX11Code = True Then
            If Not sys Is Nothing Then
                sys.RenderFrame()
            End If
        Else
            If Not dx Is Nothing Then
                dx.oneFrameRender()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Wheel zoom: on the DX11 path the event is handed to sys unchanged; on the legacy path a
    ''' factor is chosen from the sign of Delta and applied around the cursor.
    ''' </summary>
    Private Sub picMain_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picMain.MouseWheel
        If UseDirectX11Code = True Then
            If Not sys Is Nothing Then
                sys.FormMouseWheel(sender, e)
                sys.RenderFrame()
            End If
        Else
            If Not dx Is Nothing Then
                Try
                    Dim myZoomFactor As Double
                    ' A negative Delta (wheel toward the user) gives 1.05 and a positive one gives
                    ' about 0.952, so one notch in each direction cancels out.
                    If e.Delta < 0 Then
                        myZoomFactor = 1.05
                    Else
                        myZoomFactor = 1 / 1.05
                    End If
                    ' ISO views and a zero aperture (orthographic projection) zoom in ortho mode;
                    ' any other view zooms in perspective.
                    If m_OrthoView = cGraphicsDX.eOrtho.ISO Or m_OrthoView = cGraphicsDX.eOrtho.ISO2 Or m_AperAngle = 0 Then
                        dx.PerformZoomWheelInOrthoMode(myZoomFactor, e.X, e.Y)
                    Else
                        dx.PerformZoomWheelIn3D(myZoomFactor, e.X, e.Y)
                    End If
                    Try
                        dx.oneFrameRender()
                    Catch exc As Exception
                    End Try
                Catch exc As Exception
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' DX11 mouse presses go to sys; on the legacy path only left and middle buttons reach the
    ''' model, and a left press also focuses the form.
    ''' </summary>
    Private Sub picMain_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picMain.MouseDown
        If UseDirectX11Code = True Then
            If Not sys Is Nothing Then
                sys.FormMouseDown(sender, e)
                sys.RenderFrame()
            End If
        Else
            If dx Is Nothing Then Return
            If m_Model Is Nothing Then Return
            ' Right and other buttons are ignored on the legacy path.
            Select Case e.Button
                Case Windows.Forms.MouseButtons.Left
                    If m_Model Is Nothing Then Return
                    Me.Focus()
                    m_Model.HandleMouseDown(dx, picMain, False, e)
                Case Windows.Forms.MouseButtons.Middle
                    If Not m_Model Is Nothing Then
                        m_Model.HandleMouseDown(dx, picMain, False, e)
                    End If
                Case Else
                    Return
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Drags update the DX11 camera and render one frame per move; on the legacy path the model
    ''' handles the move against dx.
    ''' </summary>
    Private Sub picMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picMain.MouseMove
        If UseDirectX11Code = True Then
            If Not sys Is Nothing Then
                sys.FormMouseMove(sender, e)
                sys.RenderFrame()
            End If
        Else
            If Not dx Is Nothing Then
                If Not m_Model Is Nothing Then
                    m_Model.HandleMouseMove(dx, picMain, e)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only the DX11 path reacts to button release; the legacy branch returns without doing
    ''' anything.
    ''' </summary>
    Private Sub picMain_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picMain.MouseUp
        If UseDirectX11Code = True Then
            If Not sys Is Nothing Then
                sys.FormMouseUp(sender, e)
                sys.RenderFrame()
            End If
        Else
            If dx Is Nothing Then Exit Sub
        End If
    End Sub

    ' Buttons OK and Cancel handlers
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Closes without exporting anything; components added in this session are dropped with the
        ' form.
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' With no components listed nothing is exported, but the dialog still returns OK.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        '
        If lstMain.Items.Count <> 0 Then
            '
            ' Export
            m_Model.Restraints = chkRestraints.Checked
            ' The four check boxes are copied into the model before GetSAPModel, so the exported
            ' model reflects their state at the moment OK is pressed.
            m_Model.GridLines = chkGridLines.Checked
            m_Model.AutoAddAreaSections = chkAutoAddAreaSections.Checked
            m_Model.AutoAddConstraints = chkAutoAddConstraints.Checked
            Dim mySapModel As cSapModel = m_Model.GetSAPModel()
            ' Both process fields set means export to that running program with the given database
            ' units; otherwise the shorter overload is used.
            If (Not ProcessID = "") AndAlso (Not ProcessProgramName = "") Then
                xSap2000Handler.ExportToSAPModel(mySapModel, ProcessProgramName, CInt(ProcessID), SAP2000DataBaseUnits, False)
            Else
                xSap2000Handler.ExportToSAPModel(mySapModel, False)
            End If
        End If
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ' Add New Component to model
    Private Sub btnDefineAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefineAdd.Click
        '
        Dim mySelectedIndex As Integer = cboCompCat.SelectedIndex
        ' The combo index is cast straight to the enum, so the description arrays must list the
        ' enum members in value order starting at 0.
        Dim myCategory As eComponentCategories = CType(mySelectedIndex, eComponentCategories)
        '
        mySelectedIndex = cboCompType.SelectedIndex
        ' Stays Nothing when a type index matches no case below, and then no editor is shown.
        Dim myNewComponent As cTemplateComponent = Nothing
        '
        Select Case myCategory
            Case eComponentCategories.Pipes
                Select Case CType(mySelectedIndex, eComponentPipes)
                    Case eComponentPipes.PipeStraight
                        myNewComponent = New cPipeStraight
                    Case eComponentPipes.PipeBentArc
                        myNewComponent = New cPipeBentArc
                    Case eComponentPipes.PipeSingleUBend
                        myNewComponent = New cPipeSingleUBend
                    Case eComponentPipes.PipeUnequalSBend
                        myNewComponent = New cPipeUnequalSBend
                    Case eComponentPipes.PipeBentSharply
                        myNewComponent = New cPipeBentSharply
                End Select
            Case eComponentCategories.Tubes
                Select Case CType(mySelectedIndex, eComponentTubes)
                    Case eComponentTubes.TubeStraight
                        myNewComponent = New cTubeStraight
                    Case eComponentTubes.TubeBentSharply
                        myNewComponent = New cTubeBentSharply()
                End Select
            Case eComponentCategories.PlatesRect
                Select Case CType(mySelectedIndex, eComponentPlatesRectangular)
                    Case eComponentPlatesRectangular.PlateRectangle
                        myNewComponent = New cPlateRectangle
                    Case eComponentPlatesRectangular.PlateRectangleHoleCircle
                        myNewComponent = New cPlateRectangleHoleCircle
                    Case eComponentPlatesRectangular.PlateRectangleHoleRectangle
                        myNewComponent = New cPlateRectangleHoleRectangle()
                End Select
            Case eComponentCategories.PlatesCircular
                Select Case CType(mySelectedIndex, eComponentPlatesCircular)
                    Case eComponentPlatesCircular.PlateCircle
                        myNewComponent = New cPlateCircle
                    Case eComponentPlatesCircular.PlateCircleHoleCircle
                        myNewComponent = New cPlateCircleHoleCircle
                    Case eComponentPlatesCircular.PlateCircleHoleRectangle
                        myNewComponent = New cPlateCircleHoleRectangle
                End Select
            Case eComponentCategories.Transitions
                Select Case CType(mySelectedIndex, eComponentTransitions)
                    Case eComponentTransitions.TransitionPipePipe
                        myNewComponent = New cTransitionPipePipe
                End Select
            Case eComponentCategories.Connections
                Select Case CType(mySelectedIndex, eComponentConnections)
                    Case eComponentConnections.ConnectionPipeRectPlate
                        myNewComponent = New cConnectionPipeRectPlate
                    Case eComponentConnections.ConnectionPipeCirclePlate
                        myNewComponent = New cConnectionPipeCirclePlate
                    Case eComponentConnections.ConnectionPipePipe2
                        myNewComponent = New cConnectionPipePipe2
                End Select
        End Select
        If Not myNewComponent Is Nothing Then
            Dim myEditor As New fObjectEditor()
            myEditor.Text = "Add New Component"
            ' Appends a sequence number to the default name, one more than the count
            ' GetObjectCount reports for this component in the list; for example, with two
            ' counted, the new name ends in 3.
            myNewComponent.Name = myNewComponent.Name & CStr(m_Model.Components.GetObjectCount(myNewComponent) + 1)
            myEditor.Component = myNewComponent
            ' The component reaches the list and the model only when the editor returns OK;
            ' cancelling discards it.
            If myEditor.ShowDialog() = Windows.Forms.DialogResult.OK Then
                'Update UI
                lstMain.Items.Add(myNewComponent)
                'Update Model
                m_Model.Components.Add(myNewComponent)
                ' Selecting the new last row keeps the edit buttons bound to the component just
                ' added.
                lstMain.SelectedIndex = lstMain.Items.Count - 1
                ' True rebuilds the renderer so the preview includes the new component and the
                ' camera is refit to the new bounds.
                UpdateModelAndView(True)
                '
                m_ComponentBackup = Nothing
                ' Adding clears the undo snapshot, because restoring it would remove the component
                ' just added.
                UpdateEditButtons()
                '
                ToolRotate_Click(Nothing, Nothing)
                '
            End If
        End If
        '
    End Sub

    ' Delete Editing Component from model
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        '
        If lstMain.SelectedIndex = -1 Then Exit Sub
        ' The index and a full clone are saved before removal so btnUndo_Click can restore the
        ' list exactly.
        m_IndexDeleted = lstMain.SelectedIndex
        ' The clone is taken before RemoveAt, so the snapshot still contains the deleted
        ' component.
        m_ComponentBackup = m_Model.Components.Clone
        '
        'Update Model
        m_Model.Components.RemoveAt(lstMain.SelectedIndex)
        '
        'Update UI
        lstMain.Items.RemoveAt(lstMain.SelectedIndex)
        ' The model is removed from first while SelectedIndex is still valid, then the list row is
        ' removed, then the view is rebuilt.
        UpdateModelAndView(True)
        '
        If m_IndexDeleted <> 0 Then
            ' Selection moves to the row above the deleted one; for example, deleting row 3
            ' selects row 2.
            lstMain.SelectedIndex = m_IndexDeleted - 1
        Else
            ' When the first row was deleted, row 0 (the former second row) is selected if any
            ' rows remain.
            If lstMain.Items.Count > 0 Then lstMain.SelectedIndex = m_IndexDeleted
        End If
        ' With a selection and a snapshot in place this enables Undo; if the list became empty
        ' every edit button, Undo included, is disabled.
        UpdateEditButtons()
        '
        ToolReset_Click(Nothing, Nothing)
        '
    End Sub
    ' Un Delete Editing Component from model
    Private Sub btnUndo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUndo.Click
        '
        If Not m_ComponentBackup Is Nothing Then
            '
            m_Model.Components.Clear()
            ' Undo clears both the model and the list and rebuilds them from the snapshot, since
            ' the snapshot holds the whole list rather than only the deleted item.
            lstMain.Items.Clear()
            '
            For i As Integer = 0 To m_ComponentBackup.Count - 1
                ' Each item is cloned again, so the model gets new objects and no object is shared
                ' with the snapshot.
                Dim myNewComponent As cTemplateComponent = CType(m_ComponentBackup(i).Clone, cTemplateComponent)
                m_Model.Components.Add(myNewComponent)
                lstMain.Items.Add(myNewComponent)
            Next
            '
            UpdateModelAndView(True)
            ' Reselects the restored component at its old position.
            lstMain.SelectedIndex = m_IndexDeleted
            ' The snapshot is used once; a second Undo has nothing to restore.
            m_ComponentBackup = Nothing
            UpdateEditButtons()
            '
        End If
    End Sub

    ' Modify Editing Component in model
    Private Sub btnModify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnModify.Click
        '
        If lstMain.SelectedIndex = -1 Then Exit Sub
        '
        Dim myComponent As cTemplateComponent = m_Model.Components(lstMain.SelectedIndex)
        '
        Dim myEditor As New fObjectEditor
        ' The editor works on a clone, so cancelling leaves the stored component unchanged.
        myEditor.Text = "Modify Component"
        ' On OK the edited clone replaces the original at the same index in both the list and the
        ' model.
        myEditor.Component = CType(myComponent.Clone, cTemplateComponent)
        If myEditor.ShowDialog() = DialogResult.OK Then
            '
            ' Replace in UI
            lstMain.Items.Item(lstMain.SelectedIndex) = myEditor.Component
            '
            ' Replace in Model
            m_Model.Components(lstMain.SelectedIndex) = myEditor.Component
            ' The mesh is regenerated and the camera refit to the new bounds, scaled by 1 /
            ' CordFactor, before the view is redrawn.
            m_Model.UpdateComponentMesh()
            Dim bounds As sBounds3D = m_Model.ComputeBounds
            Dim cord As Double = 1 / xApp.CordFactor
            bounds.Scale(cord, cord, cord)
            myDispSet.ViewSetting.SetView(bounds)
            ' Switches the stored view back to perspective after fitting to the new bounds.
            myDispSet.ViewSetting.SetView3D(cModelViewSetting.eViewProjectionTypes.Perspective)
            '
            UpdateModelAndView(False)
            ' Modifying clears the undo snapshot, because it no longer matches the list.
            m_ComponentBackup = Nothing
            UpdateEditButtons()
            ' ToolReset_Click calls UpdateModelAndView(True), so the renderer is rebuilt here
            ' after the non-rebuilding call above.
            ToolReset_Click(Nothing, Nothing)
            '
        End If
        '
    End Sub
    ''' <summary>
    ''' Edits a clone of the model transformation; the model's own transformation is replaced only
    ''' when the dialog returns OK.
    ''' </summary>
    Private Sub btnLocate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLocate.Click
        '
        Dim myForm As New fLocateComponent
        myForm.LocateData = m_Model.Transformation.Clone
        If myForm.ShowDialog = DialogResult.OK Then
            m_Model.Transformation = myForm.LocateData
        End If
        '
    End Sub
    ' Choose different Component Type
    Private Sub cboCompCat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboCompCat.SelectedIndexChanged
        '
        Dim myCatIndex As eComponentCategories = CType(cboCompCat.SelectedIndex, eComponentCategories)
        '
        Dim mySubTexts As String() = xApp.GetEnumDescriptionArray(GetType(eComponentCategories))
        '
        Select Case myCatIndex
            ' Fills the type combo from the enum that matches the chosen category; a category not
            ' listed here leaves the category descriptions themselves as the type list.
            Case eComponentCategories.Pipes
                mySubTexts = xApp.GetEnumDescriptionArray(GetType(eComponentPipes))
            Case eComponentCategories.Tubes
                mySubTexts = xApp.GetEnumDescriptionArray(GetType(eComponentTubes))
            Case eComponentCategories.PlatesRect
                mySubTexts = xApp.GetEnumDescriptionArray(GetType(eComponentPlatesRectangular))
            Case eComponentCategories.PlatesCircular
                mySubTexts = xApp.GetEnumDescriptionArray(GetType(eComponentPlatesCircular))
            Case eComponentCategories.Transitions
                mySubTexts = xApp.GetEnumDescriptionArray(GetType(eComponentTransitions))
            Case eComponentCategories.Connections
                mySubTexts = xApp.GetEnumDescriptionArray(GetType(eComponentConnections))
        End Select
        '
        cboCompType.Items.Clear()
        ' The type combo's order must match the enum values that btnDefineAdd_Click casts
        ' SelectedIndex to.
        cboCompType.Items.AddRange(mySubTexts)
        ' Selecting the first type by default means Define and Add always has a type index to
        ' cast.
        cboCompType.SelectedIndex = 0
        '
    End Sub
    ' Add Copy of Component to model
    Private Sub btnAddCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddCopy.Click
        '
        If lstMain.SelectedIndex = -1 Then Exit Sub
        '
        Dim myComponent As cTemplateComponent = m_Model.Components(lstMain.SelectedIndex)
        '
        Dim myEditor As New fObjectEditor
        ' The copy is a clone of the selected component, edited in the same editor; the original
        ' is not touched.
        myEditor.Text = "Add Copy of Component"
        ' Unlike Modify, the edited clone is appended at the end instead of replacing the selected
        ' row.
        myEditor.Component = CType(myComponent.Clone, cTemplateComponent)
        '
        If myEditor.ShowDialog() = DialogResult.OK Then
            '
            ' Add to UI
            lstMain.Items.Add(myEditor.Component)
            '
            ' Add to Model
            m_Model.Components.Add(myEditor.Component)
            lstMain.SelectedIndex = lstMain.Items.Count - 1
            '
            ' Updates
            m_Model.UpdateComponentMesh()
            ' The bounds are scaled by 1 / CordFactor and the stored view refit in perspective, as
            ' Modify does, before the renderer is rebuilt.
            Dim bounds As sBounds3D = m_Model.ComputeBounds
            Dim cord As Double = 1 / xApp.CordFactor
            bounds.Scale(cord, cord, cord)
            myDispSet.ViewSetting.SetView(bounds)
            myDispSet.ViewSetting.SetView3D(cModelViewSetting.eViewProjectionTypes.Perspective)
            '
            UpdateModelAndView(True)
            ' Adding a copy clears the undo snapshot, because it no longer matches the list.
            m_ComponentBackup = Nothing
            UpdateEditButtons()
            '
        End If
        '
    End Sub
    ' Restore Full View
    Private Sub ToolReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolReset.Click
        ' Both branches rebuild the renderer from the current model and display settings, then
        ' restore rotate mode.
        If UseDirectX11Code = True Then
            UpdateModelAndView(True)
        Else
            UpdateModelAndView(True)
        End If
        ' Re-selects rotation as the mouse tool after the rebuild.
        ToolRotate_Click(Nothing, Nothing)
    End Sub
    ' Zoom In
    Private Sub ToolZoomIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolZoomIn.Click
        '
        If UseDirectX11Code = True Then
            ' On the DX11 path zooming is done by sending a synthetic wheel event with Delta 1 at
            ' the centre of picMain, so toolbar zoom matches wheel zoom.
            Dim myFakeArgs As New MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, Math.Round(picMain.Width / 2.0), Math.Round(picMain.Height / 2.0), 1)
            ' The same handler renders the frame, so nothing more is needed here.
            picMain_MouseWheel(picMain, myFakeArgs)
            Exit Sub
        End If
        '
        Dim myZoomFactor As Double = 0.9
        ' Legacy zoom in uses a fixed 0.9 factor around the centre of the view.
        If Not dx Is Nothing Then
            ' The ortho-or-3D choice follows the same rule as picMain_MouseWheel.
            If m_OrthoView = cGraphicsDX.eOrtho.ISO Or m_OrthoView = cGraphicsDX.eOrtho.ISO2 Or m_AperAngle = 0 Then
                dx.PerformZoomWheelInOrthoMode(myZoomFactor, picMain.Width / 2, picMain.Height / 2)
            Else
                dx.PerformZoomWheelIn3D(myZoomFactor, picMain.Width / 2, picMain.Height / 2)
            End If
            Try
                dx.oneFrameRender()
            Catch exc As Exception
            End Try
        End If
        '
    End Sub
    ' Zoom Out
    Private Sub ToolZoomOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolZoomOut.Click
        '
        If UseDirectX11Code = True Then
            ' The mirror of zoom in: Delta -1 at the centre, passed through the wheel handler.
            Dim myFakeArgs As New MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, Math.Round(picMain.Width / 2.0), Math.Round(picMain.Height / 2.0), -1)
            picMain_MouseWheel(picMain, myFakeArgs)
            Exit Sub
        End If
        '
        Dim myZoomFactor As Double = 1.1
        ' Legacy zoom out uses a fixed 1.1 factor around the centre of the view.
        If Not dx Is Nothing Then
            If m_OrthoView = cGraphicsDX.eOrtho.ISO Or m_OrthoView = cGraphicsDX.eOrtho.ISO2 Or m_AperAngle = 0 Then
                dx.PerformZoomWheelInOrthoMode(myZoomFactor, picMain.Width / 2, picMain.Height / 2)
            Else
                dx.PerformZoomWheelIn3D(myZoomFactor, picMain.Width / 2, picMain.Height / 2)
            End If
            Try
                dx.oneFrameRender()
            Catch exc As Exception
            End Try
        End If
        '
    End Sub
    ' Rotate
    Private Sub ToolRotate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolRotate.Click
        ' Expects sys to exist on the DX11 path; the mode strings are ones the DX11 system reads.
        If UseDirectX11Code = True Then
            ' FixedMouseMode keeps the chosen mode active for every drag until another tool is
            ' chosen.
            sys.CurrentMouseMode = "DynamicRotation"
            sys.FixedMouseMode = True
        Else
            xApp.CurrentMouseTool = eMouseToolTypes.Camera
        End If
    End Sub
    ' Pan
    Private Sub ToolPan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolPan.Click
        ' Sets the pan tool the same way rotate does, for the active renderer.
        If UseDirectX11Code = True Then
            sys.CurrentMouseMode = "Pan"
            sys.FixedMouseMode = True
        Else
            xApp.CurrentMouseTool = eMouseToolTypes.Pan
        End If

    End Sub
    ''' <summary>
    ''' Modify, Add Copy and Delete need a selected row; Undo also needs the snapshot that only a
    ''' delete creates.
    ''' </summary>
    Private Sub UpdateEditButtons()
        '
        If lstMain.Items.Count > 0 AndAlso lstMain.SelectedIndex >= 0 Then
            btnModify.Enabled = True
            btnAddCopy.Enabled = True
            btnDelete.Enabled = True
            ' Enables Undo only while a delete snapshot exists.
            If m_ComponentBackup Is Nothing Then
                btnUndo.Enabled = False
            Else
                btnUndo.Enabled = True
            End If
        Else
            btnModify.Enabled = False
            btnAddCopy.Enabled = False
            btnDelete.Enabled = False
            btnUndo.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' True rebuilds the renderer and draws a frame at once; False passes to the private
    ''' RefreshView, which only redraws when a renderer already exists.
    ''' </summary>
    Public Sub RefreshView(ByVal inRset As Boolean)
        ' The immediate render after rebuilding assumes UpdateModelAndView left the active
        ' renderer non-Nothing.
        If inRset = True Then
            UpdateModelAndView(True)
            If UseDirectX11Code = True Then
                sys.RenderFrame()
            Else
                dx.oneFrameRender()
            End If
        Else
            ' Calls the private overload with no arguments.
            RefreshView()
        End If
    End Sub
    ''' <summary>
    ''' Builds a Size-by-Size bitmap of one solid colour, used as a flat texture for the DX11
    ''' models; it writes pixel by pixel with SetPixel.
    ''' </summary>
    Private Function GetImageWithFillColor1(ByVal inColor As Integer, ByVal Size As Integer) As Bitmap
        ' Every pixel is written row by row, so no pixel keeps the bitmap's default colour.
        Dim myResult As New Bitmap(Size, Size)
        Dim ThisColor As System.Drawing.Color = GetColorFromInteger(inColor, 255)
        For Row As Integer = 0 To Size - 1
            For Column As Integer = 0 To Size - 1
                myResult.SetPixel(Column, Row, ThisColor)
            Next
        Next
        Return myResult
    End Function
    ''' <summary>
    ''' Decodes a colour packed as blue * 65536 + green * 256 + red, the layout RGB produces; for
    ''' example, 131844 gives blue 2, green 3 and red 4.
    ''' </summary>
    Private Function GetColorFromInteger(ByVal InValue As Integer, Optional ByVal TransFactor As Integer = 255) As Drawing.Color
        '
        Dim DblValue As Double = InValue
        Dim red As Integer
        Dim green As Integer
        Dim blue As Integer
        ' Int floors the quotient, so the remainder below 65536 carries green and red.
        blue = Int(DblValue / 256 / 256)
        ' Subtracting the blue part leaves green * 256 + red.
        Dim VR As Double = DblValue - blue * 65536
        green = Int(VR / 256)
        red = Int(VR - green * 256)
        ' The alpha value is clamped into 0 to 255 before FromArgb, which would reject values
        ' outside that range.
        If TransFactor > 255 Then TransFactor = 255
        If TransFactor < 0 Then TransFactor = 0

        ' FromArgb takes alpha first, then red, green, blue.
        GetColorFromInteger = System.Drawing.Color.FromArgb(TransFactor, red, green, blue)

    End Function

    ''' <summary>
    ''' Creates the DX11 system when none exists or when a rebuild is asked for, shutting the old
    ''' one down first; with inRenewDx False and sys already present it does nothing.
    ''' </summary>
    Private Sub StartRenderedView(Optional ByVal inRenewDx As Boolean = False)
        ' Run fills this array with error text.
        Dim errors() As String = New String(0) {}
        ' A rebuild always makes a new System object rather than reinitialising the old one.
        If sys Is Nothing OrElse inRenewDx = True Then
            ' The old system must shut down first so its resources are released before a new
            ' device is made on the same picMain.
            If Not sys Is Nothing Then sys.Shutdown()
            sys = New ZENLELIX.ZENLELIXCommon.DX11.System.System
            Try
                ' Rendering starts only after every initialization stage succeeded; rotation is
                ' made the default mouse tool for the new system.
                If InitializeSystem(sys) Then
                    sys.Enabled = True
                    sys.Run(picMain, errors)
                    sys.RenderFrame()
                    sys.CurrentMouseMode = "DynamicRotation"
                    sys.FixedMouseMode = True
                Else
                    ' When initialization fails the preview box is hidden instead of showing a
                    ' blank or broken surface.
                    picMain.Visible = False
                End If
            Finally
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Initializes the given system in stages: configuration, windows, input and graphics; then
    ''' camera, line, triangle, unshaded, floor and shader resources. It returns False at the first
    ''' stage that fails or on any exception.
    ''' </summary>
    Private Function InitializeSystem(ByRef ts As ZENLELIX.ZENLELIXCommon.DX11.System.System) As Boolean
        Dim errors() As String = New String(0) {}
        ' The display settings must be attached before the mesh is built, because the mesh and the
        ' triangle and line queries read them.
        m_Model.DisplaySettings = myDispSet
        ' Regenerates component meshes so the bounds and triangles reflect the current list.
        m_Model.UpdateComponentMesh()
        ' The bounds are scaled by 1 / CordFactor before SetView, the same scaling the edit
        ' handlers use, so the view is fitted in display units.
        Dim tempbounds As sBounds3D = m_Model.ComputeBounds
        Dim cord As Double = 1 / xApp.CordFactor
        tempbounds.Scale(cord, cord, cord)
        ' SetView sets the Eye and Focus that the camera is built from below.
        myDispSet.ViewSetting.SetView(tempbounds)
        Dim tWidth As Double = tempbounds.WidthX / 2
        Dim Havgsize As Double = tempbounds.AverageSize
        ' The walk step is the diagonal length times 2, later divided by 100; for a diagonal of
        ' 500 the step is 10.
        Dim RunningWalkStep As Double = tempbounds.DiagonalLength * 2
        Dim relative As Double = 1.2
        ' Enlarges the bounds by a factor of 1.2 before they size the floor.
        tempbounds.ExpandShrink(relative, relative, 1.2, False)
        '
        FocusPosition = New Vector3(CSng(myDispSet.ViewSetting.Focus.X), CSng(myDispSet.ViewSetting.Focus.Y), CSng(myDispSet.ViewSetting.Focus.Z))
        EyePosition = New Vector3(CSng(myDispSet.ViewSetting.Eye.X), CSng(myDispSet.ViewSetting.Eye.Y), CSng(myDispSet.ViewSetting.Eye.Z))
        ' Four 32-pixel solid textures are made: model surface, mouse selection, constrained
        ' selection and a light one for lines, unshaded areas and the floor.
        Dim PicModel As Bitmap = GetImageWithFillColor1(RGB(119, 136, 153), 32)
        Dim PicModelMouseSelect As Bitmap = GetImageWithFillColor1(RGB(100, 136, 180), 32)
        Dim PicModelConstrainedSelect As Bitmap = GetImageWithFillColor1(vbRed, 32)
        Dim PicModelFree As Bitmap = GetImageWithFillColor1(RGB(240, 240, 240), 32)
        ' Each stage returns False on failure, which makes StartRenderedView hide the preview.
        If ts.InitializeConfiguration("Dx view", picMain.Width, picMain.Height) = False Then Return False
        ts.InitializeWindows(picMain)
        ' The input stage has to succeed before graphics are initialized.
        If Not ts.InitializeInput() Then Return False
        errors = New String(0) {}
        ' Graphics initialization fills errors with any failure text.
        If Not ts.InitializeGraphics(picMain, errors) Then Return False
        ' Direct3D Graphic Class
        Try
            ' Holds the graphics object of ts for the resource setup below; gd is released once
            ' setup is done.
            Dim gd As ZENLELIX.ZENLELIXCommon.DX11.Graphics.Graphics = ts.Graphics
            Dim res As Boolean
            ' Near plane, depth and zoom factor all scale with the eye-to-focus distance; for a
            ' distance of 1000 they are 10, 10000 and 10.
            Dim Tdist As Double = (Me.EyePosition - Me.FocusPosition).Length
            ts.SetScreenNear(CSng(Tdist * 0.01))
            ts.SetScreendepth(CSng(Tdist * 10))
            ts.SetZoomFactor(CSng(Tdist * 0.01))
            ' The D3D device and camera are created before any geometry, because the geometry
            ' buffers need the device.
            gd.InitializeD3D(ts.Configuration, picMain.Handle, errors)
            ' The camera starts at the fitted eye looking at the fitted focus.
            gd.InitializeCamera(Me.EyePosition.X, Me.EyePosition.Y, Me.EyePosition.Z, Me.FocusPosition.X, Me.FocusPosition.Y, Me.FocusPosition.Z)
            ' Each geometry set is sent only when it has elements, so an empty model gives no
            ' line, triangle or unshaded buffers but still a floor.
            Dim mNewModelElements As Lines.ModelFormat() = Me.InitializeConnectionLines()
            If mNewModelElements.Length > 0 Then
                res = gd.InitializeFrameLines(mNewModelElements, PicModelFree)
            End If
            '
            Dim mNewModel As Model.ModelFormat() = Me.InitializeConnection(False)
            ' InitializeConnection(False) sends triangles with their vertex order reversed.
            If mNewModel.Length > 0 Then
                res = gd.InitializeOneModel(mNewModel, False, PicModel)
            End If
            ' Unshadded Areas
            Dim ua As UnShaddedAreas.ModelFormat() = Me.InitializeConnectionUnShaddedArea(True)
            ' InitializeConnectionUnShaddedArea(True) sends the same triangles in their stored
            ' order.
            If ua.Length > 0 Then
                res = gd.InitializeUnShaddedAreas(ua, PicModelFree)
            End If
            '
            Dim Rect As Model.ModelFormat() = IntiailizeModelFloor(tempbounds)
            ' The floor is always created, sized from the enlarged bounds.
            res = gd.InitializeFloorModel(Rect, PicModelFree)
            '
            ' LightShader/Texture
            res = gd.InitializeLightShader(picMain.Handle)
            ' The shader and texture steps run in a fixed order; render texture, depth and shadow
            ' resources use the configured window size.
            res = gd.InitializeLight()
            res = gd.InitializeSpotLightShader(picMain.Handle)
            res = gd.InitializeSpotLight()
            res = gd.InitializeTextureShader(picMain.Handle)
            res = gd.InitializeReflectionShader(picMain.Handle)
            res = gd.InitializeRenderTexture(picMain.Handle, ts.Configuration.Width, ts.Configuration.Height)
            res = gd.InitializeDepthShader(picMain.Handle)
            res = gd.InitializeShadowShader(picMain.Handle)
            res = gd.InitializeColorShader(picMain.Handle)
            ' The system's walk step is set from the model diagonal once all resources are in
            ' place.
            gd = Nothing
            sys.SetWalkStep(RunningWalkStep / 100)
        Catch exp As Exception
            ' Any exception during resource setup counts as a failed initialization.
            Return False
        End Try
        ' Reached only when every stage above succeeded.
        Return True
    End Function
    ''' <summary>
    ''' Decodes a packed colour that can also carry transparency above the 24 colour bits; for
    ''' example, 2 * 16777216 + 100 gives alpha 253 and red 100. Tfactor is ByRef, so the caller
    ''' gets the derived alpha back.
    ''' </summary>
    Friend Function ConvertIntegerToColor(ByVal InColor As Integer, Optional ByRef Tfactor As Integer = 255) As System.Drawing.Color
        Dim red As Integer
        Dim green As Integer
        Dim blue As Integer
        Dim myColor As New System.Drawing.Color
        Dim Dblvalue As Double

        Try
            '
            InColor = Math.Abs(InColor)
            ' Values above 256^3 carry a multiple of 256^3 whose count is taken off 255 to give
            ' the alpha.
            If InColor > 256 * 256 * 256 Then
                ' Int floors the quotient to the whole multiple of 256^3.
                Dim tfactor2 As Integer = Int(InColor / 256 / 256 / 256)
                InColor = InColor - (tfactor2 * 256 * 256 * 256)
                Tfactor = 255 - tfactor2
            End If
            '

            blue = Int(InColor / 256 / 256)
            ' What remains after removing blue is green * 256 + red.
            Dblvalue = InColor - blue * 256 * 256
            green = Int(Dblvalue / 256)
            red = Dblvalue - green * 256

            If red > 255 Then red = 255
            If green > 255 Then green = 155
            If blue > 255 Then blue = 255

            ' On any exception the colour built so far (default Color, or the last value) is
            ' returned.
            myColor = System.Drawing.Color.FromArgb(Tfactor, red, green, blue)
        Catch exp As Exception
            Return myColor
        End Try
        Return myColor
    End Function

    ''' <summary>
    ''' Flattens the model's triangles into a vertex list, three vertices per triangle, all coloured
    ''' opaque red; Reverseit chooses between stored and reversed vertex order.
    ''' </summary>
    Private Function InitializeConnectionUnShaddedArea(ByVal Reverseit As Boolean) As UnShaddedAreas.ModelFormat()
        ' Only entries that are cGMTriangle are used; other entity kinds in the list are skipped.
        Dim Items As cGMEntities = Me.m_Model.GetModelTriangles(myDispSet)
        Dim NumTriangles As Integer = Items.Items.Count
        ' Sized for every entity being a triangle, then trimmed to the vertices actually written;
        ' with no entities the array is empty and the caller skips it.
        Dim myModel() As UnShaddedAreas.ModelFormat = New UnShaddedAreas.ModelFormat(NumTriangles * 3 - 1) {}
        ' II is the index of the last written vertex, so II + 1 is the count.
        Dim II As Integer = -1
        For T As Integer = 0 To NumTriangles - 1
            ' Non-triangle entities write nothing and leave no gap, because II only advances for
            ' triangles.
            If TypeOf Items.Item(T) Is cGMTriangle Then
                Dim ThisTri As cGMTriangle = DirectCast(Items.Item(T), cGMTriangle)
                Dim myColor As System.Drawing.Color
                Dim transFactor As Integer = 255
                ' Channels are divided by 256, so full red becomes 255/256, about 0.996; alpha
                ' divides by 255 and stays exactly 1.
                myColor = System.Drawing.Color.Red
                ' Vertex: A
                II = II + 1
                ' With Reverseit False the order is Pt3, Pt2, Pt1; with True it is Pt1, Pt2, Pt3;
                ' only the first and third vertices swap.
                With myModel(II)
                    If Reverseit = False Then
                        .x = CSng(ThisTri.Pt3.X)
                        .y = CSng(ThisTri.Pt3.Y)
                        .z = CSng(ThisTri.Pt3.Z)
                    Else
                        .x = CSng(ThisTri.Pt1.X)
                        .y = CSng(ThisTri.Pt1.Y)
                        .z = CSng(ThisTri.Pt1.Z)
                    End If
                    Dim Tempcolor4 As New SharpDX.Color4(CSng(myColor.R / 256), CSng(myColor.G / 256), CSng(myColor.B / 256), CSng(transFactor / 255))
                    .clr = Tempcolor4
                End With
                ' Vertex: B
                II = II + 1
                With myModel(II)
                    .x = CSng(ThisTri.Pt2.X)
                    .y = CSng(ThisTri.Pt2.Y)
                    .z = CSng(ThisTri.Pt2.Z)
                    Dim Tempcolor4 As New SharpDX.Color4(CSng(myColor.R / 256), CSng(myColor.G / 256), CSng(myColor.B / 256), CSng(transFactor / 255))
                    .clr = Tempcolor4
                End With
                ' Vertex: C
                II = II + 1
                With myModel(II)
                    If Reverseit = False Then
                        .x = CSng(ThisTri.Pt1.X)
                        .y = CSng(ThisTri.Pt1.Y)
                        .z = CSng(ThisTri.Pt1.Z)
                    Else
                        .x = CSng(ThisTri.Pt3.X)
                        .y = CSng(ThisTri.Pt3.Y)
                        .z = CSng(ThisTri.Pt3.Z)
                    End If
                    Dim Tempcolor4 As New SharpDX.Color4(CSng(myColor.R / 256), CSng(myColor.G / 256), CSng(myColor.B / 256), CSng(transFactor / 255))
                    .clr = Tempcolor4
                End With
            End If
        Next
        If II > -1 Then
            ' ReDim Preserve trims the unused tail left by skipped entities.
            ReDim Preserve myModel(II)
        End If
        Return myModel
    End Function
    ''' <summary>
    ''' Returns the cross product of the vectors from the triangle's centroid to Pt1 and to Pt2, not
    ''' normalized, as a four-element array with 0 at index 0 so the components sit at 1 to 3, the
    ''' indices ChangeColorForLightWithDistance reads.
    ''' </summary>
    Private Function GetPlaneDirection(ByVal aTri As cGMTriangle) As Double()
        Dim A As New Vector3
        Dim B As New Vector3
        Dim xo As Double = (aTri.Pt1.X + aTri.Pt2.X + aTri.Pt3.X) / 3
        Dim yo As Double = (aTri.Pt1.Y + aTri.Pt2.Y + aTri.Pt3.Y) / 3
        Dim zo As Double = (aTri.Pt1.Z + aTri.Pt2.Z + aTri.Pt3.Z) / 3
        A.X = CSng(aTri.Pt1.X - xo)
        A.Y = CSng(aTri.Pt1.Y - yo)
        A.Z = CSng(aTri.Pt1.Z - zo)
        '
        B.X = CSng(aTri.Pt2.X - xo)
        B.Y = CSng(aTri.Pt2.Y - yo)
        B.Z = CSng(aTri.Pt2.Z - zo)
        '
        Dim myResult As Vector3 = Vector3.Cross(A, B)
        '
        Return {0, myResult.X, myResult.Y, myResult.Z}
    End Function
    ''' <summary>
    ''' Shades a packed colour in place: takes the dot product of light direction and plane normal,
    ''' scales it by distance, applies darkness, optionally adds ambient light, and clamps each
    ''' channel to 255. It reads the live DX11 camera, so sys must exist.
    ''' </summary>
    Public Sub ChangeColorForLightWithDistance(ByRef color As Integer, ByRef ColorDarkness As Double, ByRef PositiveShowing As Boolean, ByVal xo As Double, ByVal yo As Double, ByVal zo As Double, ByVal PlaneNormal As Double(), ByVal LightDir As Double(), ByVal AmbientLightColor As Integer, ByVal UseAmbientLight As Boolean, ByVal AmbientLightIntensity As Double)
        ' The reference distance is 1.3 times the camera's eye-to-focus length.
        Dim EyePos As Vector3 = sys.Graphics.Camera.GetPosition
        Dim FocusPos As Vector3 = sys.Graphics.Camera.GetFocus
        Dim Distance As Double = (FocusPos - EyePos).Length * 1.3
        Dim xf As Double = FocusPos.X
        Dim yf As Double = FocusPos.Y
        Dim zf As Double = FocusPos.Z
        ' The distance used for weighting is from the point (xo, yo, zo) to the camera focus, not
        ' to the light.
        Dim LightDistance As Double = Math.Sqrt((xo - xf) ^ 2 + (yo - yf) ^ 2 + (zo - zf) ^ 2)
        ' Zero distances are replaced by 1 so the ratio below never divides by zero.
        If LightDistance = 0 Then LightDistance = 1
        If Distance = 0 Then Distance = 1
        '
        Dim redN, greenN, blueN As Integer
        ' Colours are packed as blue * 65536 + green * 256 + red, the same layout GetColorRGB
        ' unpacks.
        Dim MX As Integer = 256 * 256
        Dim NX As Integer = 256
        blueN = Math.Floor(color / MX)
        greenN = Math.Floor((color - blueN * MX) / NX)
        redN = color - blueN * MX - greenN * NX
        ' The arrays are read at indices 1 to 3, matching the layout GetPlaneDirection returns.
        Dim LF As Double = LightDir(1) * PlaneNormal(1) + LightDir(2) * PlaneNormal(2) + LightDir(3) * PlaneNormal(3)
        ' Example: dot 0.5, point distance 100 and reference distance 200 give 0.5 * 0.25 * 5 =
        ' 0.625.
        LF = LF * ((LightDistance ^ 2) / (Distance ^ 2)) * 5 ' Increasing Parameter
        '
        If PositiveShowing = False Then LF *= -1
        ' When PositiveShowing is True a negative factor is made positive, so both faces light
        ' alike; when False the sign is flipped and a result below zero is clamped to 0 on the
        ' next step.
        If PositiveShowing = True AndAlso LF < 0 Then LF *= -1
        '
        If LF < 0 Then LF = 0
        '
        '
        LF = 1 - (ColorDarkness * (1 - LF))
        '
        Dim vRed As Integer
        ' Darkness then maps the factor as 1 - ColorDarkness * (1 - LF); continuing the example
        ' with darkness 0.4 gives 0.85, so red 200 becomes 170.
        Dim VGreen As Integer
        Dim vBlue As Integer
        ' Without ambient light each channel is only scaled; with it the ambient colour times its
        ' intensity is added to each channel.
        If UseAmbientLight = False Then
            ' LightWeighting computation here
            Try
                blueN = Math.Floor(blueN * LF + 0)
                greenN = Math.Floor(greenN * LF + 0)
                redN = Math.Floor(redN * LF + 0)
            Catch exp As Exception

            End Try
        Else
            ' LightWeighting computation here
            GetColorRGB(AmbientLightColor, vRed, VGreen, vBlue)
            ' Ambient colour is unpacked with the same layout as the input colour.
            Try
                blueN = Math.Floor(blueN * LF + vBlue * AmbientLightIntensity)
                greenN = Math.Floor(greenN * LF + VGreen * AmbientLightIntensity)
                redN = Math.Floor(redN * LF + vRed * AmbientLightIntensity)
            Catch
            End Try
        End If
        ' Only the upper bound is clamped, since the factor and ambient terms added are not
        ' negative.
        If blueN > 255 Then blueN = 255
        If greenN > 255 Then greenN = 255
        If redN > 255 Then redN = 255
        '
        color = blueN * MX + greenN * NX + redN
        '
    End Sub
    ''' <summary>
    ''' Vertex layout used to build the floor: position, normal, colour and texture coordinate; only
    ''' position, normal and texture are copied into Model.ModelFormat.
    ''' </summary>
    Public Structure strData2
        Public pos As Vector4
        Public norm As Vector3
        Public color As Vector4
        Public tex As Vector2
    End Structure
    ''' <summary>
    ''' Unpacks blue * 65536 + green * 256 + red into three channels; for example, 131844 gives red
    ''' 4, green 3, blue 2.
    ''' </summary>
    Public Sub GetColorRGB(ByVal InColor As Integer, ByRef Red As Integer, ByRef green As Integer, ByRef Blue As Integer)
        Blue = Math.Floor(InColor / 65536)
        Dim tempValue As Double = InColor - (Blue * 65536)
        green = Math.Floor(tempValue / 256)
        tempValue = tempValue - (green * 256)
        Red = tempValue
    End Sub

    ''' <summary>
    ''' Builds the shaded triangle vertices with per-vertex normals and texture coordinates, three
    ''' per triangle, trimmed to the triangles found; Reverseit chooses the winding order.
    ''' </summary>
    Private Function InitializeConnection(ByVal Reverseit As Boolean) As Model.ModelFormat()
        ' Uses the same triangle query as the unshaded areas, so both vertex lists come from one
        ' triangle set.
        Dim Items As cGMEntities = Me.m_Model.GetModelTriangles(myDispSet)
        Dim NumTriangles As Integer = Items.Items.Count
        ' Sized for every entity being a triangle; an empty model gives an empty array, which the
        ' caller skips.
        Dim myModel() As Model.ModelFormat = New Model.ModelFormat(NumTriangles * 3 - 1) {}
        Dim II As Integer = -1
        For T As Integer = 0 To NumTriangles - 1
            ' Entities that are not cGMTriangle are skipped and leave no gap in the array.
            If TypeOf Items.Item(T) Is cGMTriangle Then
                Dim ThisTri As cGMTriangle = DirectCast(Items.Item(T), cGMTriangle)
                ' Vertex: A
                II = II + 1
                ' Each vertex takes the normal stored for its own point, so smooth shading follows
                ' the mesh normals.
                With myModel(II)
                    ' With Reverseit False the first vertex is Pt3; with True it is Pt1.
                    If Reverseit = False Then
                        .x = CSng(ThisTri.Pt3.X)
                        .y = CSng(ThisTri.Pt3.Y)
                        .z = CSng(ThisTri.Pt3.Z)
                        .nx = CSng(ThisTri.N3.X)
                        .ny = CSng(ThisTri.N3.Y)
                        .nz = CSng(ThisTri.N3.Z)
                        ' Texture coordinates stay tied to the point rather than the slot: Pt3
                        ' always gets (0,0), Pt2 (1,0) and Pt1 (0,1), whatever the order.
                        .tu = 0
                        .tv = 0
                    Else
                        .x = CSng(ThisTri.Pt1.X)
                        .y = CSng(ThisTri.Pt1.Y)
                        .z = CSng(ThisTri.Pt1.Z)
                        .nx = CSng(ThisTri.N1.X)
                        .ny = CSng(ThisTri.N1.Y)
                        .nz = CSng(ThisTri.N1.Z)
                        .tu = 0
                        .tv = 1
                    End If
                End With
                ' Vertex: B
                II = II + 1
                With myModel(II)
                    .x = CSng(ThisTri.Pt2.X)
                    .y = CSng(ThisTri.Pt2.Y)
                    .z = CSng(ThisTri.Pt2.Z)
                    .nx = CSng(ThisTri.N2.X)
                    .ny = CSng(ThisTri.N2.Y)
                    .nz = CSng(ThisTri.N2.Z)
                    .tu = 1
                    .tv = 0
                End With
                ' Vertex: C
                II = II + 1
                With myModel(II)
                    If Reverseit = False Then
                        .x = CSng(ThisTri.Pt1.X)
                        .y = CSng(ThisTri.Pt1.Y)
                        .z = CSng(ThisTri.Pt1.Z)
                        .nx = CSng(ThisTri.N1.X)
                        .ny = CSng(ThisTri.N1.Y)
                        .nz = CSng(ThisTri.N1.Z)
                        .tu = 0
                        .tv = 1
                    Else
                        .x = CSng(ThisTri.Pt3.X)
                        .y = CSng(ThisTri.Pt3.Y)
                        .z = CSng(ThisTri.Pt3.Z)
                        .nx = CSng(ThisTri.N3.X)
                        .ny = CSng(ThisTri.N3.Y)
                        .nz = CSng(ThisTri.N3.Z)
                        .tu = 0
                        .tv = 0
                    End If
                End With
            End If
        Next
        ' Trims the array to the vertices actually written.
        If II > -1 Then
            ReDim Preserve myModel(II)
        End If
        Return myModel
    End Function

    ''' <summary>
    ''' Builds a two-vertex entry for each line entity, coloured from the line's packed colour,
    ''' whose high bits can lower the alpha.
    ''' </summary>
    Private Function InitializeConnectionLines() As Lines.ModelFormat()
        ' Lines come from GetModelLines, read with the same display settings as the triangles.
        Dim Items As cGMEntities = Me.m_Model.GetModelLines(myDispSet)
        ' Count is read from the collection itself here, whereas the triangle builders use
        ' Items.Items.Count.
        Dim NumLines As Integer = Items.Count
        ' Two vertices per line, trimmed after the loop to those written.
        Dim myModel() As Lines.ModelFormat = New Lines.ModelFormat(NumLines * 2 - 1) {}
        Dim II As Integer = -1
        ' This collection is indexed from 1 through Count.
        For T As Integer = 1 To NumLines
            If TypeOf Items.Item(T) Is cGMLine Then
                Dim ThisLine As cGMLine = DirectCast(Items.Item(T), cGMLine)
                Dim myColor As System.Drawing.Color
                Dim transFactor As Integer = 255
                ' transFactor is passed ByRef, so a packed value above 24 bits lowers the alpha
                ' returned in it.
                myColor = ConvertIntegerToColor(ThisLine.Color, transFactor)
                ' Both ends share one colour; RGB channels divide by 256 and alpha by 255.
                Dim Tempcolor4 As New SharpDX.Color4(CSng(myColor.R / 256), CSng(myColor.G / 256), CSng(myColor.B / 256), CSng(transFactor / 255))
                ' Vertex: A
                II = II + 1
                With myModel(II)
                    .x = CSng(ThisLine.Pt1.X)
                    .y = CSng(ThisLine.Pt1.Y)
                    .z = CSng(ThisLine.Pt1.Z)
                    .clr = Tempcolor4
                End With
                ' Vertex: B
                II = II + 1
                With myModel(II)
                    .x = CSng(ThisLine.Pt2.X)
                    .y = CSng(ThisLine.Pt2.Y)
                    .z = CSng(ThisLine.Pt2.Z)
                    .clr = Tempcolor4
                End With

            End If
        Next
        If II > -1 Then
            ReDim Preserve myModel(II)
        End If
        Return myModel
    End Function
    ''' <summary>
    ''' Turns the floor vertices from GetVerticesForFloor into Model.ModelFormat entries, copying
    ''' position, normal and texture coordinate for each.
    ''' </summary>
    Private Function IntiailizeModelFloor(ByVal tB As sBounds3D) As Model.ModelFormat()
        'get the list of valid points and initialize the vertex array
        Dim tmp As New List(Of strData2)
        ' This call must come first, because it sets totalFaces, which the loop below uses as its
        ' upper bound.
        Dim vertices() As strData2 = GetVerticesForFloor(tB)

        ' totalFaces is 5 after the call, so all six floor vertices are copied.
        For i As Integer = 0 To totalFaces
            tmp.Add(vertices(i))
        Next
        Dim TempModels() As Model.ModelFormat
        ' The output has one entry per copied vertex.
        Dim NumItems As Integer = tmp.Count - 1
        ReDim TempModels(NumItems)
        For I As Integer = 0 To NumItems
            With TempModels(I)
                .x = tmp(I).pos.X
                .y = tmp(I).pos.Y
                .z = tmp(I).pos.Z
                .nx = tmp(I).norm.X
                .ny = tmp(I).norm.Y
                .nz = tmp(I).norm.Z
                .tu = tmp(I).tex.X
                .tv = tmp(I).tex.Y
            End With
        Next
        Return TempModels
    End Function
    ''' <summary>
    ''' Builds one flat square under the model as two triangles facing +Z, at the lowest Z of the
    ''' bounds and extending past them on every side by the larger of the X and Y extents.
    ''' </summary>
    Private Function GetVerticesForFloor(ByVal tB As sBounds3D) As strData2()
        ' One face needs 1 * 3 * 2 = 6 vertices; totalFaces is reset to the array's upper bound at
        ' the end.
        totalFaces = 1
        Dim vertices(totalFaces * 3 * 2 - 1) As strData2
        'map x to u, y to v and top to s.one that will not be directly used for texture is set to 0
        Dim sizefactor As Double = 1.0F
        ' index is advanced before each write, so the first vertex goes to slot 0.
        Dim index As Integer = -1
        ' the raised texture plane facing is z 
        Dim vecnorm As Vector3 = New Vector3(0.0F, 0.0F, 1.0F)
        vecnorm.Normalize()
        'define color factor
        Dim vecFact As Vector4 = New Vector4(0.25F, 0.25F, 0.25F, 1.0F)
        ' Each extent is at least 1, so a flat or point-sized model still gets a floor of nonzero
        ' size.
        Dim minx, miny, maxx, maxy, z As Double
        '
        Dim dimDimension As Double = Math.Max(Math.Abs(tB.MaxX - tB.MinX), 1.0F)
        ' Both extents are set to the larger one, which makes the margin the same in X and Y.
        Dim dimHeight As Double = Math.Max(Math.Abs(tB.MaxY - tB.MinY), 1.0F)
        ' For example, X from 0 to 10 and Y from 0 to 4 give a margin of 10, so the floor spans X
        ' -10 to 20 and Y -10 to 14.
        If dimDimension > dimHeight Then
            dimHeight = dimDimension
        Else
            dimDimension = dimHeight

        End If
        ' The margin is added on both sides of the bounds along each axis.
        minx = tB.MinX - dimDimension
        maxx = tB.MaxX + dimDimension

        ' Y gets the same margin as X after the equalising step above.
        miny = tB.MinY - dimHeight
        maxy = tB.MaxY + dimHeight

        ' The floor sits at the lowest Z of the bounds passed in.
        z = tB.MinZ
        ' First triangle: (minx,miny), (maxx,miny), (maxx,maxy).
        index += 1
        ' The texture coordinate equals the X and Y position, since the size factor is 1.
        vertices(index).pos = New Vector4(minx, miny, z, 0.0)
        vertices(index).norm = New Vector3(vecnorm.X, vecnorm.Y, vecnorm.Z)
        vertices(index).color = vecFact
        vertices(index).tex = New SharpDX.Vector2(CSng(vertices(index).pos.X / sizefactor), CSng(vertices(index).pos.Y / sizefactor))

        index += 1
        vertices(index).pos = New Vector4(maxx, miny, z, 0.0)
        vertices(index).norm = New Vector3(vecnorm.X, vecnorm.Y, vecnorm.Z)
        vertices(index).color = vecFact
        vertices(index).tex = New SharpDX.Vector2(CSng(vertices(index).pos.X / sizefactor), CSng(vertices(index).pos.Y / sizefactor))

        index += 1
        vertices(index).pos = New Vector4(maxx, maxy, z, 0.0)
        vertices(index).norm = New Vector3(vecnorm.X, vecnorm.Y, vecnorm.Z)
        vertices(index).color = vecFact
        vertices(index).tex = New SharpDX.Vector2(CSng(vertices(index).pos.X / sizefactor), CSng(vertices(index).pos.Y / sizefactor))

        index += 1
        ' Second triangle: (minx,miny), (maxx,maxy), (minx,maxy), which completes the rectangle
        ' along the shared diagonal.
        vertices(index).pos = New Vector4(minx, miny, z, 0.0)
        vertices(index).norm = New Vector3(vecnorm.X, vecnorm.Y, vecnorm.Z)
        vertices(index).color = vecFact
        vertices(index).tex = New SharpDX.Vector2(CSng(vertices(index).pos.X / sizefactor), CSng(vertices(index).pos.Y / sizefactor))

        index += 1
        vertices(index).pos = New Vector4(maxx, maxy, z, 0.0)
        vertices(index).norm = New Vector3(vecnorm.X, vecnorm.Y, vecnorm.Z)
        vertices(index).color = vecFact
        vertices(index).tex = New SharpDX.Vector2(CSng(vertices(index).pos.X / sizefactor), CSng(vertices(index).pos.Y / sizefactor))

        index += 1
        vertices(index).pos = New Vector4(minx, maxy, z, 0.0)
        vertices(index).norm = New Vector3(vecnorm.X, vecnorm.Y, vecnorm.Z)
        vertices(index).color = vecFact
        vertices(index).tex = New SharpDX.Vector2(CSng(vertices(index).pos.X / sizefactor), CSng(vertices(index).pos.Y / sizefactor))
        ' Sets the shared totalFaces field to 5 for IntiailizeModelFloor.
        totalFaces = UBound(vertices)
        Return vertices
    End Function

    ''' <summary>
    ''' Redraws the preview for the current components. On the DX11 path it hands off to
    ''' StartRenderedView; on the legacy path it recreates the cGraphicsDX renderer and either keeps
    ''' the user's camera or, when inRenewDx is True, fits the camera to the model.
    ''' </summary>
    Private Sub UpdateModelAndView(Optional ByVal inRenewDx As Boolean = False)
        '
        If UseDirectX11Code = True Then
            '
            Try
                ' Errors while starting the DX11 view are ignored; a failed start leaves picMain
                ' hidden.
                StartRenderedView(inRenewDx)

            Catch ex As Exception
            End Try
        Else
            '
            '
            m_Model.DisplaySettings = myDispSet
            ' Display settings must be attached before the mesh is built, as in InitializeSystem.
            m_Model.UpdateComponentMesh()
            ' Bounds are scaled by 1 / CordFactor before SetView, the same as on the DX11 path.
            Dim tempbounds As sBounds3D = m_Model.ComputeBounds
            '
            Dim cord As Double = 1 / xApp.CordFactor
            tempbounds.Scale(cord, cord, cord)
            '
            myDispSet.ViewSetting.SetView(tempbounds)
            ' The ortho code and aperture are copied so the zoom handlers can choose ortho or 3D
            ' zoom without reading the settings.
            m_OrthoView = myDispSet.ViewSetting.OrthoCode
            ' Orthographic projection forces the aperture to 0, which marks ortho mode for the
            ' zoom handlers.
            m_AperAngle = myDispSet.ViewSetting.Apperture
            ' Only orthographic projection resets the aperture; perspective keeps the stored
            ' value.
            If myDispSet.ViewSetting.ViewProjection = cModelViewSetting.eViewProjectionTypes.Orthographic Then
                m_AperAngle = 0
            End If
            Dim vrEye As mdx.Vector3 = myDispSet.ViewSetting.GetEyeVector
            Dim vrFocus As mdx.Vector3 = myDispSet.ViewSetting.GetFocusVector
            Dim nearPlane As Double = myDispSet.ViewSetting.NearPlane
            Dim farplane As Double = myDispSet.ViewSetting.FarPlane
            '
            Dim pre As cGraphicsDX.sDXSettings
            ' The first call creates the renderer from the fitted view; later calls dispose and
            ' recreate it.
            If dx Is Nothing Then
                '
                dx = New cGraphicsDX(1, picMain, vrEye, vrFocus, m_OrthoView, m_AperAngle, farplane, nearPlane)
                '
            Else
                '
                If inRenewDx = True AndAlso dx.IsDeviceLost = False Then
                    ' On a rebuild only the screen-axes flag is carried over; the camera comes
                    ' fresh from the fitted view.
                    pre = dx.GetPreviousValues
                    xApp.ApplicationIsInitializing = True ' Dont serialize
                    ' Saved before disposal so the new renderer shows the axes the same way.
                    Dim ShowThisScreenAxes As Boolean = dx.ShowScreenAxes
                    dx.Dispose()
                    dx.DisposeAll()
                    dx = Nothing
                    dx = New cGraphicsDX(1, picMain, vrEye, vrFocus, m_OrthoView, m_AperAngle, farplane, nearPlane)
                    dx.ShowScreenAxes = ShowThisScreenAxes
                    xApp.ApplicationIsInitializing = False
                Else
                    ' Without a rebuild, eye, focus, view and projection matrices and zoom values
                    ' are saved so the new renderer keeps the user's current view.
                    pre = dx.GetPreviousValues
                    ' These values must be read before Dispose, while the old device still exists.
                    Dim TmpEye As mdx.Vector3 = dx.EyePosition
                    Dim TmpFocus As mdx.Vector3 = dx.FocusPosition
                    Dim myProj As mdx.Matrix = dx.D3Device.Transform.Projection
                    Dim myView As mdx.Matrix = dx.D3Device.Transform.View
                    Dim TmpdxZoomHeight As Single = dx.DXZoomHeight
                    Dim TmpdxZoomWidth As Single = dx.DXZoomWidth
                    Dim TmpdxZoomFactor As Single = dx.ZoomFactorX
                    Dim TmpdxProjection As Single = dx.DXProjection
                    Dim TmpdyProjection As Single = dx.DyProjection
                    '
                    xApp.ApplicationIsInitializing = True ' Dont serialize
                    '
                    dx.Dispose()
                    dx.DisposeAll()
                    dx = Nothing
                    xApp.ApplicationIsInitializing = False
                    ' The saved values are applied after construction and override the camera that
                    ' the constructor set from the settings.
                    dx = New cGraphicsDX(1, picMain, vrEye, vrFocus, m_OrthoView, m_AperAngle, farplane, nearPlane)
                    dx.EyePosition = TmpEye
                    dx.FocusPosition = TmpFocus
                    dx.D3Device.Transform.View = myView
                    dx.D3Device.Transform.Projection = myProj
                    dx.DXZoomHeight = TmpdxZoomHeight
                    dx.DXZoomWidth = TmpdxZoomWidth
                    dx.ZoomFactorX = TmpdxZoomFactor
                    dx.DXProjection = TmpdxProjection
                    dx.DyProjection = TmpdyProjection
                End If
            End If
            '
            ' Adjust Bounding Box to eliminate any lines outside range
            dx.SetStructureSize(tempbounds.MinX, tempbounds.MinY, tempbounds.MinZ, tempbounds.MaxX, tempbounds.MaxY, tempbounds.MaxZ)
            '
            ' Perform Full View to adjust some parameters of dx (function will handle intialization status automatically)
            ' only for Plan Views ( Orthographic )
            If myDispSet.ViewSetting.ViewType = cModelViewSetting.eMainViewTypes.View2D OrElse m_AperAngle = 0 Then
                ' Eye-to-focus distance of the fitted view, passed to the full-view fit.
                Dim Vdistance As Double = (vrEye - vrFocus).Length
                ' Full view runs only on a rebuild; the pan to the centre runs in either case for
                ' 2D or orthographic views.
                If inRenewDx = True Then dx.PerformFullView(Vdistance, False)
                ' Restore Pan
                dx.PerformPan(picMain, Math.Round(picMain.Width / 2), Math.Round(picMain.Height / 2), picMain.Width / 2, picMain.Height / 2)
            End If
            '
            dx.BackGroundColor = myDispSet.BackColor
            ' Pushes the model's geometry and display settings into the new renderer before the
            ' frame is drawn.
            m_Model.UpdateDisplay(dx, myDispSet)
            '
            If inRenewDx = True Then dx.SetPreviousValues(pre)
            '
            ' Render one frame
            Try
                ' A failed draw is ignored; the next paint or activation tries again.
                dx.oneFrameRender()
            Catch exc As Exception
            End Try
            '
            '
        End If
        '
    End Sub
    ' This Sub is used to refresh the view of the model
    Private Sub RefreshView()
        ' Builds the renderer when the legacy one has never been made; otherwise it reuses dx and
        ' only refreshes the geometry before drawing. On the DX11 path dx stays Nothing, so this
        ' always goes to UpdateModelAndView, which does nothing more once sys exists.
        If dx Is Nothing Then
            UpdateModelAndView()
        Else
            ' Reloads the model display into the existing renderer without touching the camera.
            m_Model.UpdateDisplay(dx, myDispSet)
            Try
                dx.oneFrameRender()
            Catch exc As Exception
            End Try
        End If
        '
    End Sub

End Class
