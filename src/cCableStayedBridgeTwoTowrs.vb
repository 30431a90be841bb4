Imports ZENLELIX.NAUtil.Gr3D

''' <summary>
''' A two-tower cable-stayed bridge: a deck over the side and main spans, a pylon at each tower
''' for each cable plane, and the stays between pylons and deck.
''' </summary>
Public Class cCableStayedBridgeTwoTowrs
    Inherits cObjectsModel

    Public Property SideSpan As Double = 250
    Public Property MainSpan As Double = 600
    Public Property DeckWidth As Double = 40
    Public Property DeckDepth As Double = 8
    ''' <summary>Height of the pylons above the deck.</summary>
    Public Property PylonHeight As Double = 150
    Public Property PylonWidth As Double = 8
    Public Property StaysPerSide As Integer = 8
    Public ReadOnly Property Parts As New List(Of cBridgeComponent)

    ''' <summary>
    ''' Rebuilds the parts. Stays toward the bridge ends lie in inEndPlanes, those toward mid-span in
    ''' inMidPlanes; Harp spaces the pylon anchors up the top half of the pylon and the deck anchors
    ''' over the outer half of the reach, so the stays of a side are parallel; Fan puts them all at
    ''' the top and spreads the deck anchors over the whole reach.
    ''' </summary>
    Public Overrides Function InitializeDefaultTemplate(ByVal inType As BridgeTemplateTypes, ByVal inCablePattern As StayCablePatternTypes, ByVal inEndPlanes As StayCablePlanes, ByVal inMidPlanes As StayCablePlanes) As Boolean
        Parts.Clear()
        Parts.Add(New cBridgeDeck With {.Name = "Deck", .Length = 2 * SideSpan + MainSpan, .Width = DeckWidth, .Depth = DeckDepth})
        For Each towerX As Double In {SideSpan, SideSpan + MainSpan}
            ' The outer side reaches the deck end, the inner side mid-span.
            ' Side 0 is the outer side, side 1 the inner: direction along X, reach and plane offsets.
            Dim dirs() As Integer = {If(towerX = SideSpan, -1, 1), If(towerX = SideSpan, 1, -1)}
            Dim reaches() As Double = {SideSpan, MainSpan / 2}
            Dim planes()() As Double = {PlaneOffsets(inEndPlanes), PlaneOffsets(inMidPlanes)}
            ' One pylon at each distinct plane offset, the outer side's first.
            Dim pylonYs As New List(Of Double)
            For s As Integer = 0 To 1
                For Each y As Double In planes(s)
                    If Not pylonYs.Contains(y) Then pylonYs.Add(y)
                Next
            Next
            For Each y As Double In pylonYs
                Parts.Add(New cBridgePylon With {.Name = "Pylon" & Parts.Count, .X0 = towerX, .Y0 = y, .Width = PylonWidth, .Height = PylonHeight})
            Next
            For s As Integer = 0 To 1
                For Each y As Double In planes(s)
                    For i As Integer = 1 To StaysPerSide
                        Dim t As Double = If(inCablePattern = StayCablePatternTypes.Fan, i / StaysPerSide, (1 + i / StaysPerSide) / 2)
                        Dim topZ As Double = If(inCablePattern = StayCablePatternTypes.Fan, PylonHeight, PylonHeight * t)
                        Parts.Add(New cBridgeStayCable With {.Name = "Stay" & Parts.Count,
                            .PylonAnchor = New sPoint3D(towerX, y, topZ),
                            .DeckAnchor = New sPoint3D(towerX + dirs(s) * reaches(s) * t, y, 0)})
                    Next
                Next
            Next
        Next
        Return True
    End Function

    ''' <summary>Single: the deck centre line; Double: both deck edges.</summary>
    Private Function PlaneOffsets(ByVal inPlanes As StayCablePlanes) As Double()
        Return If(inPlanes = StayCablePlanes.Single, {0.0}, {-DeckWidth / 2, DeckWidth / 2})
    End Function

    Public Overrides Function ComputeBounds() As sBounds3D
        Dim b As New sBounds3D
        For Each p In Parts
            p.UpdateBounds(b)
        Next
        Return b
    End Function

    Public Overrides Function UpdateDisplay(ByVal inDx As DX.cGraphicsDX, ByVal inDispSetting As cDisplaySettings) As Boolean
        For Each p In Parts
            p.UpdateDisplay(inDx, inDx.GraphicsObjects, Name, CType(inDispSetting, cDisplaySettingsPiping))
        Next
        If inDispSetting.VisibleEnities.Axis Then AddAxisToView(inDx, inDispSetting)
        Return True
    End Function

    Public Function GetTriangles(ByVal inDispSetting As cDisplaySettingsPiping) As cGMEntities
        Dim r As New cGMEntities
        For Each p In Parts
            r.Add(p.GetTriangles(Name, inDispSetting))
        Next
        Return r
    End Function

    Public Function GetLines(ByVal inDispSetting As cDisplaySettingsPiping) As cGMEntities
        Dim r As New cGMEntities
        For Each p In Parts
            r.Add(p.GetLines(Name, inDispSetting))
        Next
        Return r
    End Function
End Class

''' <summary>The box-section deck along +X from (X0, Y0, Z0).</summary>
Public Class cBridgeDeck
    Inherits cBridgeComponent

    Public Length, Width, Depth As Double

    Public Sub New()
        BridgeObjectType = BridgeObjectTypes.Deck
    End Sub

    Public Sub New(ByVal value As cBridgeDeck)
        MyBase.New(value)
        BridgeObjectType = BridgeObjectTypes.Deck
        Length = value.Length : Width = value.Width : Depth = value.Depth
    End Sub

    Public Overrides Function Clone() As ZENLELIXCommon.cModelBase
        Return New cBridgeDeck(Me)
    End Function

    Public Overrides Function GetGeometicMesh(ByVal inDispSetting As cDisplaySettings) As cGMEntities
        Return SweepSection(GetPointsForXSSection(Width, Depth), New sPoint3D(X0, Y0, Z0), New sPoint3D(0, 1, 0), New sPoint3D(0, 0, 1), New sPoint3D(Length, 0, 0))
    End Function

    Public Overrides Sub UpdateBounds(ByRef inB As sBounds3D)
        GetGeometicMesh(Nothing).UpdateBounds(inB)
    End Sub
End Class

''' <summary>A box-section pylon up +Z from (X0, Y0, Z0).</summary>
Public Class cBridgePylon
    Inherits cBridgeComponent

    Public Width, Height As Double

    Public Sub New()
        BridgeObjectType = BridgeObjectTypes.Pylon
    End Sub

    Public Sub New(ByVal value As cBridgePylon)
        MyBase.New(value)
        BridgeObjectType = BridgeObjectTypes.Pylon
        Width = value.Width : Height = value.Height
    End Sub

    Public Overrides Function Clone() As ZENLELIXCommon.cModelBase
        Return New cBridgePylon(Me)
    End Function

    Public Overrides Function GetGeometicMesh(ByVal inDispSetting As cDisplaySettings) As cGMEntities
        Return SweepSection(GetPointsForXSSection(Width, Width), New sPoint3D(X0, Y0, Z0), New sPoint3D(1, 0, 0), New sPoint3D(0, 1, 0), New sPoint3D(0, 0, Height))
    End Function

    Public Overrides Sub UpdateBounds(ByRef inB As sBounds3D)
        GetGeometicMesh(Nothing).UpdateBounds(inB)
    End Sub
End Class

''' <summary>A stay from its pylon anchor to its deck anchor.</summary>
Public Class cBridgeStayCable
    Inherits cBridgeComponent

    Public PylonAnchor, DeckAnchor As sPoint3D

    Public Sub New()
        BridgeObjectType = BridgeObjectTypes.Cable
    End Sub

    Public Sub New(ByVal value As cBridgeStayCable)
        MyBase.New(value)
        BridgeObjectType = BridgeObjectTypes.Cable
        PylonAnchor = value.PylonAnchor : DeckAnchor = value.DeckAnchor
    End Sub

    Public Overrides Function Clone() As ZENLELIXCommon.cModelBase
        Return New cBridgeStayCable(Me)
    End Function

    Public Overrides Function GetGeometicMesh(ByVal inDispSetting As cDisplaySettings) As cGMEntities
        Dim r As New cGMEntities
        r.Add(New cGMLine(PylonAnchor.X, PylonAnchor.Y, PylonAnchor.Z, DeckAnchor.X, DeckAnchor.Y, DeckAnchor.Z, ""))
        Return r
    End Function

    Public Overrides Sub UpdateBounds(ByRef inB As sBounds3D)
        GetGeometicMesh(Nothing).UpdateBounds(inB)
    End Sub
End Class

Friend Module mBridgeMesh
    ''' <summary>
    ''' Sweeps a 1-based section outline (its X along inU, its Y along inV) from inOrigin by
    ''' inRun: two triangles for each outline edge, and the outline as lines at both ends.
    ''' </summary>
    Function SweepSection(ByVal inOutline() As sPoint3D, ByVal inOrigin As sPoint3D, ByVal inU As sPoint3D, ByVal inV As sPoint3D, ByVal inRun As sPoint3D) As cGMEntities
        Dim r As New cGMEntities
        For k As Integer = 1 To inOutline.Length - 2
            ' Outline points k and k + 1 at the start (0) and the end (1) of the run.
            Dim a0 As sPoint3D = SectionPoint(inOutline, k, inOrigin, inU, inV, inRun, 0), b0 As sPoint3D = SectionPoint(inOutline, k + 1, inOrigin, inU, inV, inRun, 0)
            Dim a1 As sPoint3D = SectionPoint(inOutline, k, inOrigin, inU, inV, inRun, 1), b1 As sPoint3D = SectionPoint(inOutline, k + 1, inOrigin, inU, inV, inRun, 1)
            r.Add(New cGMTriangle(a0, b0, b1))
            r.Add(New cGMTriangle(a0, b1, a1))
            r.Add(New cGMLine(a0.X, a0.Y, a0.Z, b0.X, b0.Y, b0.Z, ""))
            r.Add(New cGMLine(a1.X, a1.Y, a1.Z, b1.X, b1.Y, b1.Z, ""))
        Next
        Return r
    End Function

    ''' <summary>Outline point inK of the section at inT (0 to 1) along the sweep.</summary>
    Private Function SectionPoint(ByVal inOutline() As sPoint3D, ByVal inK As Integer, ByVal inOrigin As sPoint3D, ByVal inU As sPoint3D, ByVal inV As sPoint3D, ByVal inRun As sPoint3D, ByVal inT As Double) As sPoint3D
        Return inOrigin.Plus(inU.Times(inOutline(inK).X)).Plus(inV.Times(inOutline(inK).Y)).Plus(inRun.Times(inT))
    End Function
End Module
