' Provides a base model that the DirectX view talks to, along with a SAP-oriented model derived
' from it. The base class returns True or empty SAP collections by default, draws a coloured axis
' triad with labels, and turns mouse events into hit tests, zoom windows, pans and camera
' rotations on a cGraphicsDX. Mouse moves record the pointer in shared fields, so each pan or
' rotation works from the previous event's position. cModelForSAP holds frame, cable, shell,
' solid, grid and restraint collections. It redraws by clearing the scene, letting its frames,
' shells and cables add themselves and then optionally adding the axis, and it takes its bounds
' from the frames.
Imports System.Collections.Generic
Imports ZENLELIX.ZENLELIXCommon
Imports ZENLELIX.NAUtil.Common
Imports ZENLELIX.NAUtil.Gr3D
Imports ZENLELIX.ExtendedTemplates.DX
Imports Microsoft.Win32.SafeHandles
Imports System.ComponentModel

''' <summary>
''' Most overridable members here do nothing and return True or an empty collection, so a derived
''' model only overrides what it supports; the axis drawing and mouse handling are shared.
''' </summary>
Public Class cObjectsModel
    Inherits cBaseObject

    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------
    '     VARIABLES
    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------

    ' Mouse clicked counter
    Protected myMouseClickCount As Integer = 0
    Protected myDrawnPoints(0) As sDrawingPoint ' Points provided so far by the user
    ''' <summary>
    ''' Pointer position saved at the end of HandleMouseMove; pan and rotation receive it as the
    ''' previous position. Until the first move it is (0,0), so the first drag measures from the
    ''' origin.
    ''' </summary>
    Protected myCurrentMouseX As Double = 0#
    Protected myCurrentMouseY As Double = 0#

    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------
    '     CLASS CONSTRUCTION
    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------
    Public Sub New()
        MyBase.New
    End Sub
    ''' <summary>
    ''' Passes False to the base constructor and then calls the base Initialize only when
    ''' DoInitialize is True.
    ''' </summary>
    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.New(False)
        If DoInitialize Then
            MyBase.Initialize()
        End If
    End Sub

    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------
    '     METHODS
    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------

#Region "METHODS"

    ''' <summary>
    ''' The default accepts any template and returns True without building anything.
    ''' </summary>
    Public Overridable Function InitializeDefaultTemplate(ByVal inType As BridgeTemplateTypes, ByVal inCablePattern As StayCablePatternTypes, ByVal inEndPlanes As StayCablePlanes, ByVal inMidPlanes As StayCablePlanes) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The default draws nothing and reports success.
    ''' </summary>
    Public Overridable Function UpdateDisplay(ByVal inDx As cGraphicsDX, ByVal inDispSetting As cDisplaySettings) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Builds one cGraphicsModel named "Axis" holding three centred lines, three arrow meshes and
    ''' three text labels, then adds it to the scene. Example: AxisLength 300 gives myLength 10,
    ''' width 0.5, head length 1 and head width 2, so each line spans -2..2.
    ''' </summary>
    Protected Sub AddAxisToView(ByVal inDx As cGraphicsDX, ByVal inDispSetting As cDisplaySettings)

        Dim myLineModel As New cGraphicsModel("Axis", inDx.m_D3DDev)

        Dim myGeometry As cGMEntities
        Dim myMaxArraySize As Integer
        Dim lineNumber As Integer

        Dim x() As Single
        Dim y() As Single
        Dim z() As Single
        Dim cols() As Integer

        ' Each array gets eleven slots (0..10), which leaves room for the three axis lines added
        ' from lineNumber 1.
        myMaxArraySize = 10
        lineNumber = 1 ' count varies as triangles produced

        ReDim x(myMaxArraySize), y(myMaxArraySize), z(myMaxArraySize)
        ReDim cols(myMaxArraySize)

        Dim myLength As Double = inDispSetting.Sizes.AxisLength / 30
        Dim myWidth As Double = myLength / 20.0#
        Dim myHLength As Double = myWidth * 2.0#
        Dim myHWidth As Double = myHLength * 2.0#


        Dim myLine As cGMLine

        ' X is red, Y green and Z blue, and each line is centred on the origin; the arrows below
        ' reuse the same colours.
        myLine = New cGMLine(-myHWidth, 0, 0, myHWidth, 0, 0, "")
        AddLineToArrays(myLine, Color.Red.ToArgb, lineNumber, cols, x, y, z)
        myLine = New cGMLine(0, -myHWidth, 0, 0, myHWidth, 0, "")
        AddLineToArrays(myLine, Color.Green.ToArgb, lineNumber, cols, x, y, z)
        myLine = New cGMLine(0, 0, -myHWidth, 0, 0, myHWidth, "")
        AddLineToArrays(myLine, Color.Blue.ToArgb, lineNumber, cols, x, y, z)

        ' The line arrays become part of myLineModel before any triangles are added.
        AddLinesToDXModel(myLineModel, True, lineNumber, cols, x, y, z)


        ' CREATE ARROWS FOR X Y AND Z AXIS
        Dim X1Arrow As New sArrow(myWidth, myHLength, myHWidth, New sPoint3D(0, 0, 0), New sPoint3D(myLength, 0, 0), myHLength, 0)
        Dim Y1Arrow As New sArrow(myWidth, myHLength, myHWidth, New sPoint3D(0, 0, 0), New sPoint3D(0, myLength, 0), myHLength, 0)
        Dim Z1Arrow As New sArrow(myWidth, myHLength, myHWidth, New sPoint3D(0, 0, 0), New sPoint3D(0, 0, myLength), myHLength, 0)
        ' Each arrow runs from the origin to myLength along its axis and is meshed with the
        ' display's MeshPrefs. The colours are assigned to the meshes before their triangles are
        ' extracted.
        myGeometry = X1Arrow.GetGlobalMesh(inDispSetting.MeshPrefs)
        Dim myGeometryY As cGMEntities = Y1Arrow.GetGlobalMesh(inDispSetting.MeshPrefs)
        Dim myGeometryZ As cGMEntities = Z1Arrow.GetGlobalMesh(inDispSetting.MeshPrefs)
        myGeometry.AssignColor(Color.Red.ToArgb)
        myGeometryY.AssignColor(Color.Green.ToArgb)
        myGeometryZ.AssignColor(Color.Blue.ToArgb)


        ' Both branches merge the Y and Z triangles into the X arrow's triangle set. They differ
        ' only in which DX call receives the set, and both pass Gray as the colour argument.
        If (inDispSetting.UseDXMesh) Then
            ' USE DIRECTX MESH
            Dim myTris1 As cGMEntities = myGeometry.GetEntities(eGeomEntityTypes.eTriangles)
            myTris1.Add(myGeometryY.GetEntities(eGeomEntityTypes.eTriangles))
            myTris1.Add(myGeometryZ.GetEntities(eGeomEntityTypes.eTriangles))

            AddTrianglesToDXModelMesh(myLineModel, myTris1, System.Drawing.Color.Gray.ToArgb, True, False)

        Else       'if use directx mesh...


            Dim myTris As cGMEntities = myGeometry.GetEntities(eGeomEntityTypes.eTriangles)
            myTris.Add(myGeometryY.GetEntities(eGeomEntityTypes.eTriangles))
            myTris.Add(myGeometryZ.GetEntities(eGeomEntityTypes.eTriangles))

            AddTrianglesToDXModel(myLineModel, myTris, System.Drawing.Color.Gray.ToArgb, True, False)

        End If

        Dim myColor As Integer = 255

        ' Only the label positions are divided by CordFactor; the lines and arrows above used the
        ' unscaled length. Example: with CordFactor 10 and myLength 10, textHeight is 10 and
        ' myLength becomes 1.
        Dim textHeight As Double = 100.0# / xApp.CordFactor
        myLength = myLength / xApp.CordFactor

        ' Each label starts just past its axis tip, offset by textHeight. The X label lies along
        ' X, and the Y and Z labels are centred across their axes at myLength + textHeight.
        myLineModel.Texts.AddOneText("X", myLength, 0, 0, myLength + textHeight, 0, 0, 10, myColor, 0, 0, 0, 0, 0)
        myLineModel.Texts.AddOneText("Y", -textHeight, myLength + textHeight, 0, textHeight, myLength + textHeight, 0, 10, myColor, 0, 0, 0, 0, 0)
        myLineModel.Texts.AddOneText("Z", -textHeight, 0, myLength + textHeight, textHeight, 0, myLength + textHeight, 10, myColor, 0, 0, 0, 0, 0)

        ' The model is appended to whatever is already in Models. cModelForSAP.UpdateDisplay
        ' clears that list first, so each redraw holds one axis.
        inDx.GraphicsObjects.Models.Add(myLineModel)


    End Sub

    ''' <summary>
    ''' The default ignores selection changes.
    ''' </summary>
    Public Overridable Sub SetSelected(ByVal inDx As cGraphicsDX, ByVal inNames() As String, ByVal inValue As Boolean, ByVal inDispSetting As cDisplaySettings)
    End Sub

    Public Overridable Function SetHighlighted(ByVal inVal As Boolean) As Boolean
        Return True
    End Function

    Public Overridable Function HandleMouseEnter(ByVal Dx As cGraphicsDX, ByVal inPic As PictureBox, ByVal e As System.EventArgs) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Only a left click with SelectPointer does anything; the other tools and buttons fall
    ''' through, and True is returned whatever the hit test finds.
    ''' </summary>
    Public Overridable Function HandleMouseDown(ByVal inDx As cGraphicsDX, ByVal inPic As PictureBox, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                Select Case xApp.CurrentMouseTool
                    Case eMouseToolTypes.Pointer

                    Case eMouseToolTypes.SelectPointer
                        Dim ModelNumbers(0) As Integer ' Model numbers that have been hit
                        Dim Distances(0) As Double ' Distances from the point hit every object chosen
                        Dim SortedModelNames() As String
                        ' PerformHitTest fills ModelNumbers and Distances. The loop reads from
                        ' index 1, and the model numbers are 1-based, which is why 1 is subtracted
                        ' to index Models.
                        If inDx.GraphicsObjects.PerformHitTest(e.X, e.Y, ModelNumbers, Distances) = True Then
                            Dim CurrentModelName As String = Me.Name
                            If Not ModelNumbers Is Nothing Then
                                Dim myUbound As Integer = ModelNumbers.GetUpperBound(0)
                                ' The names array is sized to the same upper bound, so
                                ' SortedModelNames(i) matches ModelNumbers(i).
                                ReDim SortedModelNames(myUbound)
                                For i As Integer = 1 To myUbound
                                    SortedModelNames(i) = inDx.GraphicsObjects.Models(ModelNumbers(i) - 1).Name
                                Next

                            End If
                        End If

                    Case eMouseToolTypes.MarkForSelection


                End Select

            Case Windows.Forms.MouseButtons.Right

            Case Windows.Forms.MouseButtons.Middle

        End Select

        Return True

    End Function

    ''' <summary>
    ''' Handles drags. It renders a frame even when no button is held and then records the pointer,
    ''' so the next call can compute movement.
    ''' </summary>
    Public Overridable Function HandleMouseMove(ByVal inDx As cGraphicsDX, ByVal inPic As PictureBox, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean
        ' The modifier flags sit above bit 16 (Shift &H10000, Control &H20000, Alt &H40000).
        ' Dividing by 65536 therefore gives 1 for Shift alone, 2 for Control, 4 for Alt and 3 for
        ' Shift+Control.
        Dim key As Short = CShort(System.Windows.Forms.Control.ModifierKeys \ 65536)
        Dim curMouseX As Double = e.X
        Dim curMouseY As Double = e.Y

        If (Not inDx Is Nothing) Then
            ' The update runs before any camera change and the render runs after it, so each move
            ' produces one refreshed frame.
            inDx.oneFrameUpdate() ' we'll re-render everything again
            Select Case e.Button
                Case MouseButtons.Left
                    Select Case xApp.CurrentMouseTool

                        Case eMouseToolTypes.Pointer
                        Case eMouseToolTypes.SelectPointer
                            ' let's just keep rendering the static part for now

                        Case eMouseToolTypes.Zoom
                            ' Only the moving corner of the zoom rectangle is set here; the
                            ' rectangle is hidden again in HandleMouseUp.
                            inDx.DrawWindowBox = True
                            inDx.WindowX2 = curMouseX
                            inDx.WindowY2 = curMouseY
                            ' XOR with RGB(128,128,128), which is &H808080, flips the top bit of
                            ' each colour channel and leaves alpha alone. Example: white FFFFFFFF
                            ' becomes FF7F7F7F, so the box always differs from the background.
                            inDx.WindowClr = inPic.BackColor.ToArgb Xor RGB(128, 128, 128)
                        Case eMouseToolTypes.Camera
                            ' perform a dynamic rotation around last mouse coordinates (keeping the scene centered in the middle of the window)
                            inDx.PerformDynamicRotation(inPic, e.X, e.Y, myCurrentMouseX, myCurrentMouseY)
                        Case eMouseToolTypes.Pan
                            inDx.PerformPan(inPic, e.X, e.Y, myCurrentMouseX, myCurrentMouseY)
                    End Select

                Case MouseButtons.Middle
                    ' With the middle button, Shift alone rotates. Any other modifier state,
                    ' including none, Control or Shift+Control, pans.
                    If key = 1 Then
                        ' perform a dynamic rotation around last mouse coordinates (keeping the scene centered in the middle of the window)
                        inDx.PerformDynamicRotation(inPic, e.X, e.Y, myCurrentMouseX, myCurrentMouseY)
                    Else
                        inDx.PerformPan(inPic, e.X, e.Y, myCurrentMouseX, myCurrentMouseY)
                    End If
            End Select
            ' Render errors are swallowed so a failed frame does not interrupt mouse handling.
            Try
                inDx.oneFrameRender()
            Catch ex As Exception
            End Try

        End If

        ' The position is stored even when inDx is Nothing, so the next event measures from here.
        myCurrentMouseX = e.X
        myCurrentMouseY = e.Y

        Return True

    End Function

    ''' <summary>
    ''' Ends left-button gestures. Zoom hides the box and zooms to the released corner, while Camera
    ''' and Pan revert to SelectPointer. inDx must not be Nothing for a left release, because it is
    ''' used directly.
    ''' </summary>
    Public Overridable Function HandleMouseUp(ByVal inDx As cGraphicsDX, ByVal inPic As PictureBox, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean
        Select Case e.Button
            Case MouseButtons.Left
                Select Case xApp.CurrentMouseTool
                    Case eMouseToolTypes.Pointer
                    Case eMouseToolTypes.Zoom
                        inDx.DrawWindowBox = False
                        inDx.PerformZoomWindow(inPic, e.X, e.Y)
                    Case eMouseToolTypes.Camera
                        ' probably leaving it in this state, causing it to perform camera movement after a single left click
                        ' instead of after a left click and drag
                        ' so we change back to select pointer when they are done zooming with left click
                        xApp.CurrentMouseTool = eMouseToolTypes.SelectPointer
                    Case eMouseToolTypes.Pan
                        ' same 
                        xApp.CurrentMouseTool = eMouseToolTypes.SelectPointer
                End Select
                ' A left release always triggers one render, with errors swallowed as in
                ' HandleMouseMove.
                Try
                    inDx.oneFrameRender()
                Catch ex As Exception
                End Try
            Case MouseButtons.Right
        End Select

        Return True

    End Function

    ''' <summary>
    ''' A new sBounds3D is replaced by the 0..100 cube when its diagonal is above the large
    ''' threshold or below 200. That cube's diagonal is 100·√3 ≈ 173.2.
    ''' </summary>
    Public Overridable Function ComputeBounds() As sBounds3D
        Dim myBnd3d As New sBounds3D
        If myBnd3d.DiagonalLength > 1.7014117331926443E+38 Then
            myBnd3d = New sBounds3D(0, 0, 0, 100, 100, 100)
        ElseIf (myBnd3d.DiagonalLength < 200) Then
            myBnd3d = New sBounds3D(0, 0, 0, 100, 100, 100)
        End If
        Return myBnd3d
    End Function

    Public Sub SetDraftingPlane(ByVal inDx As cGraphicsDX)
    End Sub

    ''' <summary>
    ''' The SAP export getters below all return new empty collections by default, so a caller can
    ''' iterate them without a Nothing check.
    ''' </summary>
    Public Overridable Function GetPointObjectsForSAP(ByVal inOpts As sSAPMeshOptions) As cSAPPoints
        Return New cSAPPoints
    End Function

    Public Overridable Function GetFrameObjectsForSAP(ByVal inOpts As sSAPMeshOptions) As cSAPFrames
        Return New cSAPFrames
    End Function

    Public Overridable Function GetCableObjectsForSAP(ByVal inOpts As sSAPMeshOptions) As cSAPCables
        Return New cSAPCables
    End Function

    Public Overridable Function GetShellObjectsForSAP(ByVal inOpts As sSAPMeshOptions) As cSAPShells
        Return New cSAPShells
    End Function

    Public Overridable Function GetSolidObjectsForSAP(ByVal inOpts As sSAPMeshOptions) As List(Of cSAPSolid)
        Return New List(Of cSAPSolid)
    End Function

    Public Overridable Function GetRestraintsForSAP(ByVal inOpts As sSAPMeshOptions) As cSAPRestraints
        Return New cSAPRestraints
    End Function

    Public Overridable Function GetGridsForSAP(ByVal inOpts As sSAPMeshOptions) As cSAPGrids
        Return New cSAPGrids
    End Function

    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------
    '     PROPERTIES
    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------
#End Region

    ''' <summary>
    ''' Hidden from property grids. The getter returns Nothing and the setter discards its value, so
    ''' callers must handle Nothing.
    ''' </summary>
    <Browsable(False)> _
    Public Overridable Property SubPropertyObjects() As List(Of cSubProperyObject)
        Get
            return nothing
        End Get
        set(value As List(Of cSubProperyObject))

        End Set
        
    End Property


End Class
''' <summary>
''' Holds SAP analysis objects, draws them through the DX scene and computes bounds from its frames.
''' </summary>
Public Class cModelForSAP
    Inherits cObjectsModel

    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------
    '     VARIABLES
    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------

#Region "VARIABLES"
    ''' <summary>
    ''' Initialize creates frames, cables, shells and solids. Grids and restraints stay Nothing
    ''' until they are set or copied from another model.
    ''' </summary>
    Private mFrames As cSAPFrames
    Private mCables As cSAPCables
    Private mShells As cSAPShells
    Private mGrids As cSAPGrids
    Private mRestraints As cSAPRestraints
    Private mSolids As cSAPSolids
    Private mGroups As List(Of cSAPGroup)
#End Region

    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------
    '     CLASS CONSTRUCTION
    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------

#Region "CONSTRUCTION"
    ''' <summary>
    ''' Always runs this class's Initialize, so all four collections exist.
    ''' </summary>
    Public Sub New()
        Me.new(True)
    End Sub

    ''' <summary>
    ''' Calls the parameterless base constructor, then Initialize only when requested; with False
    ''' the collections stay Nothing until the properties are set.
    ''' </summary>
    Public Sub New(ByVal DoInitialize As Boolean)
        MyBase.new
        If DoInitialize = True Then Me.Initialize()
    End Sub

    ''' <summary>
    ''' Initialize must run first, because the loop and the AddRange calls write into the
    ''' collections it creates.
    ''' </summary>
    Public Sub New(ByVal value As cModelForSAP)
        MyBase.new
        Me.Initialize()
        ' The copy takes the source's name and holds its frames, cables, shells and solids in its
        ' own collections; grids and restraints are shared.
        MyBase.InitializeMeFrom(value)
        ' Frames are added one at a time by index, while cables, shells and solids are appended in
        ' bulk.
        For i As Integer = 0 To value.Frames.Count - 1
            mFrames.Add(value.Frames.Item(i))
        Next
        mCables.AddRange(value.Cables) : mShells.AddRange(value.Shells) : mSolids.AddRange(value.Solids)
        mGrids = value.Grids : mRestraints = value.Restraints
    End Sub

    ''' <summary>
    ''' Calls the base Initialize and then replaces the four collections with new empty ones, which
    ''' drops any previous contents.
    ''' </summary>
    Public Overloads Sub Initialize()
        MyBase.Initialize()
        mFrames = New cSAPFrames
        mCables = New cSAPCables
        mShells = New cSAPShells
        mSolids = New cSAPSolids

    End Sub

    ''' <summary>
    ''' Cloning goes through the copy constructor, so grids and restraints end up shared with the
    ''' source.
    ''' </summary>
    Public Overrides Function Clone() As ZENLELIXCommon.cModelBase
        Return New cModelForSAP(Me)
    End Function
#End Region

    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------
    '     PROPERTIES
    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------

#Region "PROPERTIES"
    ''' <summary>
    ''' The setter replaces the whole collection. Setting it to Nothing makes UpdateDisplay and
    ''' ComputeBounds throw when they read Count.
    ''' </summary>
    Public Property Frames() As cSAPFrames
        Get
            Return mFrames
        End Get
        Set(ByVal value As cSAPFrames)
            mFrames = value
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the collection that UpdateDisplay iterates; Nothing makes that loop
    ''' throw.
    ''' </summary>
    Public Property Cables() As cSAPCables
        Get
            Return mCables
        End Get
        Set(ByVal value As cSAPCables)
            mCables = value
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the collection that UpdateDisplay iterates; Nothing makes that loop
    ''' throw.
    ''' </summary>
    Public Property Shells() As cSAPShells
        Get
            Return mShells
        End Get
        Set(ByVal value As cSAPShells)
            mShells = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores a reference, and a clone shares the same object.
    ''' </summary>
    Public Property Restraints() As cSAPRestraints
        Get
            Return mRestraints
        End Get
        Set(ByVal value As cSAPRestraints)
            mRestraints = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores a reference, and a clone shares the same object.
    ''' </summary>
    Public Property Grids() As cSAPGrids
        Get
            Return mGrids
        End Get
        Set(ByVal value As cSAPGrids)
            mGrids = value
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the collection that the copy constructor appends from.
    ''' </summary>
    Public Property Solids() As cSAPSolids
        Get
            Return mSolids
        End Get
        Set(ByVal value As cSAPSolids)
            mSolids = value
        End Set
    End Property

#End Region

    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------
    '     METHODS
    '---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------


#Region "METHODS"

    ''' <summary>
    ''' Clears every model in the scene, not only this model's. It then asks frames, shells and
    ''' cables, in that order, to add their graphics under the name "SAPModel". Solids are not drawn
    ''' here.
    ''' </summary>
    Public Overrides Function UpdateDisplay(ByVal inDx As cGraphicsDX, ByVal inDispSetting As cDisplaySettings) As Boolean


        inDx.GraphicsObjects.Models.Clear()

        For i As Integer = 0 To Me.mFrames.Count - 1
            ' give it a name...
            Me.Frames.Item(i).UpdateDisplay(inDx, inDx.GraphicsObjects, "SAPModel", inDispSetting)
        Next

        For i As Integer = 0 To Me.Shells.Count - 1
            ' give it a name...
            Me.Shells.Item(i).UpdateDisplay(inDx, inDx.GraphicsObjects, "SAPModel", inDispSetting)
        Next

        For i As Integer = 0 To Me.Cables.Count - 1
            ' give it a name...
            Me.Cables.Item(i).UpdateDisplay(inDx, inDx.GraphicsObjects, "SAPModel", inDispSetting)
        Next


        ' The axis is added last, after the scene was cleared, so it appears once per redraw.
        If inDispSetting.VisibleEnities.Axis Then
            AddAxisToView(inDx, inDispSetting)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Each frame enlarges the same bounds through UpdateBounds. Unlike the base version there is
    ''' no fallback cube, so with no frames the bounds are returned as newly created.
    ''' </summary>
    Public Overrides Function ComputeBounds() As sBounds3D
        Dim bnds3d As New sBounds3D
        For i As Integer = 0 To Me.mFrames.Count - 1
            Me.mFrames.Item(i).UpdateBounds(bnds3d)
        Next
        Return bnds3d
    End Function


#End Region

End Class
