' Keeps Direct3D line geometry and answers screen-space picking for it at two levels: a collection
' of graphics models that picks among models, and a line collection built on a keyed vertex store.
' Lines are added as consecutive vertex pairs, so each line remembers only the key of its first
' endpoint and finds the second at that key plus one. Callers add or remove lines, then call
' RefreshBuffer to rebuild the vertex buffer and the selection snapshot before drawing. Line hit
' tests project each endpoint through the device's current viewport and transforms, so they
' reflect whatever view was last set on the shared device. The model collection reports hits as
' one-based list positions sorted by the distance each model reports.
Imports System.Drawing

Namespace DX
''' <summary>
''' Ordered list of graphics models with name-based replacement and picking; positions returned by
''' the hit tests are one-based into the list, while GetIndexByName returns a zero-based list index.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("449feb50-ac98-46b4-95b3-0009774a52fe")> _
Public Class cGraphicsModelCollection
    Private m_Models As New System.Collections.Generic.List(Of cGraphicsModel)
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Empties the list; the models themselves are not disposed here.
    ''' </summary>
    Public Sub Dispose()
        Finalize()
        m_Models.Clear()
    End Sub
    ''' <summary>
    ''' The setter replaces the whole list, so later Add calls and hit tests act on the new list.
    ''' </summary>
    Public Property Models() As System.Collections.Generic.List(Of cGraphicsModel)
        Get
            Return m_Models
        End Get
        Set(ByVal value As System.Collections.Generic.List(Of cGraphicsModel))
            m_Models = value
        End Set
    End Property
    ''' <summary>
    ''' When xApp.UpdateModel is set, a model whose Name matches an existing entry replaces the
    ''' first such entry in place, keeping its position; with no match, or when the flag is off, the
    ''' model is appended, so duplicate names can arise only while the flag is off.
    ''' </summary>
    Public Sub Add(ByVal inModel As cGraphicsModel)
        Dim iIndex As Integer
        If xApp.UpdateModel Then 'update 
            iIndex = GetIndexByName(inModel.Name)
            If iIndex <> -1 Then
                m_Models(iIndex) = inModel
            Else
                m_Models.Add(inModel)
            End If
        Else
            m_Models.Add(inModel)
        End If
    End Sub
    ''' <summary>
    ''' Linear scan returning the zero-based position of the first model with an exactly equal Name,
    ''' or -1 when none matches or the list is empty.
    ''' </summary>
    Public Function GetIndexByName(ByVal inName As String) As Integer
        Dim iIndex As Integer
        iIndex = 0
        For Each gModel In m_Models
            If gModel.Name = inName Then
                GetIndexByName = iIndex
                Exit Function
            End If
            iIndex += 1
        Next
        GetIndexByName = -1
    End Function
    ''' <summary>
    ''' Returns the one-based position of the hit model with the smallest reported distance, or 0
    ''' when nothing is hit. For example, if the second and fifth models report hits at 0.7 and 0.3,
    ''' slots 1 and 2 hold (2, 0.7) and (5, 0.3), sorting puts (5, 0.3) first and 5 is returned.
    ''' </summary>
    Public Function PerformMouseHover(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim Index(m_Models.Count) As Integer, SortingArray(m_Models.Count) As Double
        Dim iIndex As Integer
        iIndex = 0
        Dim jIndex As Integer
        jIndex = 0
        For Each gModel In m_Models
            iIndex += 1
            Dim dDistance As Double
            If gModel.PerformHitTest(x, y, dDistance) Then
                jIndex += 1
                Index(jIndex) = iIndex
                SortingArray(jIndex) = dDistance
            End If
        Next
        ' Trims both arrays to the hit count while keeping slot 0, so a miss leaves single-element
        ' arrays.
        ReDim Preserve Index(jIndex)
        ReDim Preserve SortingArray(jIndex)
        If jIndex > 0 Then
            ' Sorts only slots 1 to jIndex, keyed by distance with Index reordered alongside,
            ' which keeps the unused slot 0 out of the sort.
            Array.Sort(SortingArray, Index, 1, jIndex)
            PerformMouseHover = Index(1)
        Else
            PerformMouseHover = 0
        End If
        Exit Function
    End Function
    ''' <summary>
    ''' Same picking as PerformMouseHover but hands back every hit: on return ModelList(1..n) holds
    ''' one-based model positions and Distance(1..n) their distances in ascending order, with slot 0
    ''' unused; when nothing is hit both arrays have only slot 0 and the result is False.
    ''' </summary>
    Public Function PerformHitTest(ByVal x As Integer, ByVal y As Integer, ByRef ModelList() As Integer, ByRef Distance() As Double) As Boolean
        ReDim ModelList(m_Models.Count), Distance(m_Models.Count)
        Dim iIndex As Integer
        iIndex = 0
        Dim jIndex As Integer
        jIndex = 0
        For Each gModel In m_Models
            iIndex += 1
            Dim dDistance As Double
            If gModel.PerformHitTest(x, y, dDistance) Then
                jIndex += 1
                ModelList(jIndex) = iIndex
                Distance(jIndex) = dDistance
            End If
        Next
        ReDim Preserve ModelList(jIndex)
        ReDim Preserve Distance(jIndex)
        If jIndex > 0 Then
            Array.Sort(Distance, ModelList, 1, jIndex)
            PerformHitTest = True
        Else
            PerformHitTest = False
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Box selection over models: fills ModelList(1..n) with the one-based positions of models
    ''' whose own box test succeeds, in list order without sorting; slot 0 is unused and the result
    ''' tells whether n is above zero.
    ''' </summary>
    Public Function PerformHitTest(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByRef ModelList() As Integer) As Boolean
        ReDim ModelList(m_Models.Count)
        Dim iIndex As Integer
        iIndex = 0
        Dim jIndex As Integer
        jIndex = 0
        For Each gModel In m_Models
            iIndex += 1
            If gModel.PerformHitTest(x1, y1, x2, y2) Then
                jIndex += 1
                ModelList(jIndex) = iIndex
            End If
        Next
        ReDim Preserve ModelList(jIndex)
        If jIndex > 0 Then
            PerformHitTest = True
        Else
            PerformHitTest = False
        End If
        Exit Function
    End Function
End Class
''' <summary>
''' Line store over a vertex collection: each line gets an id from an increasing counter that is
''' never reused, m_StartingPointIndex maps the id to the key of its first vertex, and m_Selected
''' holds one flag per live line in ascending id order.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("d1271aea-30bb-4b25-b78c-2f0e594cf00f")> _
Public Class cGraphicsPositionColoredLineCollection
    Private m_D3DDev As Microsoft.DirectX.Direct3D.Device
    ''' <summary>
    ''' Because both vertices of a line are added back to back and vertex keys come from one
    ''' increasing counter, the second endpoint sits at this key plus one.
    ''' </summary>
    Private m_StartingPointIndex As New System.Collections.Generic.SortedDictionary(Of Integer, Integer)
    ''' <summary>
    ''' Positions in this list follow the sorted key order of m_StartingPointIndex, so a removal
    ''' must find the position from that order before the key is removed.
    ''' </summary>
    Private m_Selected As New System.Collections.Generic.List(Of Boolean)
    Private m_CurrentIndex As Integer
    Private m_SelectedLines As Integer
    ''' <summary>
    ''' Snapshot of m_Selected taken by RefreshBuffer; it and m_SelectedLines go stale after any
    ''' change until the next refresh.
    ''' </summary>
    Private m_SelectedList() As Boolean
    Private m_GraphicsPositionColoredVertices As cGraphicsPositionColoredVertexCollection


    Public ReadOnly Property VBLines() As Microsoft.DirectX.Direct3D.VertexBuffer
        Get
            VBLines = m_GraphicsPositionColoredVertices.vbLines
        End Get
    End Property
    Public ReadOnly Property VBTrianglesForSelection() As Microsoft.DirectX.Direct3D.VertexBuffer
        Get
            VBTrianglesForSelection = m_GraphicsPositionColoredVertices.vbLinesForSelection
        End Get
    End Property

    Public ReadOnly Property Vertices() As System.Collections.Generic.SortedDictionary(Of Integer, Microsoft.DirectX.Direct3D.CustomVertex.PositionColored)
        Get
            Vertices = m_GraphicsPositionColoredVertices.Vertices()
        End Get
    End Property
    Public ReadOnly Property SelectedList() As Boolean()
        Get
            SelectedList = m_SelectedList
        End Get
    End Property
    Public ReadOnly Property SelectedLines() As Integer
        Get
            SelectedLines = m_SelectedLines
        End Get
    End Property

    Public Sub New(ByVal CurrentD3DDev As Microsoft.DirectX.Direct3D.Device)
        m_GraphicsPositionColoredVertices = New cGraphicsPositionColoredVertexCollection(CurrentD3DDev)
        m_D3DDev = CurrentD3DDev
    End Sub
    ''' <summary>
    ''' Adds one line and returns its id; only the first AddOneVertex key is stored, since the
    ''' second endpoint's key is implied as one more.
    ''' </summary>
    Public Function AddOneLine(ByVal x1 As Single, ByVal y1 As Single, ByVal z1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal z2 As Single, ByVal color1 As Integer, ByVal color2 As Integer) As Integer
        Dim StartingIndex As Integer
        StartingIndex = m_GraphicsPositionColoredVertices.AddOneVertex(x1, y1, z1, color1)
        Call m_GraphicsPositionColoredVertices.AddOneVertex(x2, y2, z2, color2)
        m_CurrentIndex += 1
        Call m_StartingPointIndex.Add(m_CurrentIndex - 1, StartingIndex)
        m_Selected.Add(False)
        AddOneLine = m_CurrentIndex - 1
    End Function
    ''' <summary>
    ''' Pairs consecutive points of one-based arrays into lines: for TotalPoints 4, x(1) and x(2)
    ''' form the first line and x(3) and x(4) the second, and result(1) and result(2) receive their
    ''' ids with result(0) unused.
    ''' </summary>
    Public Function AddLines(ByVal TotalPoints As Integer, ByVal x() As Single, ByVal y() As Single, ByVal z() As Single, ByVal Color As Integer()) As Integer()
        Dim StartingIndex As Integer, kTemp As Integer, result() As Integer
        ReDim result(CInt(TotalPoints / 2))
        kTemp = 0
        For k = 1 To CInt(TotalPoints / 2)
            kTemp += 1
            StartingIndex = m_GraphicsPositionColoredVertices.AddOneVertex(x(kTemp), y(kTemp), z(kTemp), Color(kTemp))
            kTemp += 1
            Call m_GraphicsPositionColoredVertices.AddOneVertex(x(kTemp), y(kTemp), z(kTemp), Color(kTemp))
            m_CurrentIndex += 1
            Call m_StartingPointIndex.Add(m_CurrentIndex - 1, StartingIndex)
            m_Selected.Add(False)
            result(k) = m_CurrentIndex - 1
        Next
        AddLines = result
    End Function

    ''' <summary>
    ''' Rebuilds the vertex buffer, then copies the selection flags into m_SelectedList and counts
    ''' the True entries; with no lines the list becomes one False element and the count 0, so
    ''' callers always get a non-empty array.
    ''' </summary>
    Public Function RefreshBuffer() As Boolean
        Call m_GraphicsPositionColoredVertices.RefreshBuffer()
        If m_Selected.Count > 0 Then
            m_SelectedList = m_Selected.ToArray()
            m_SelectedLines = 0
            For i = 0 To UBound(m_SelectedList)
                If SelectedList(i) Then
                    m_SelectedLines += 1
                End If
            Next
        Else
            ReDim m_SelectedList(0)
            m_SelectedLines = 0
        End If
        RefreshBuffer = True
    End Function

    ''' <summary>
    ''' Adds TotalLines lines from parallel one-based endpoint arrays, entry i1 giving both ends of
    ''' one line; ids go to result(1..TotalLines) and result(0) is left 0.
    ''' </summary>
    Public Function AddLines(ByVal TotalLines As Integer, ByVal x1() As Single, ByVal y1() As Single, ByVal z1() As Single, ByVal x2() As Single, ByVal y2() As Single, ByVal z2() As Single, ByVal color1() As Integer, ByVal color2() As Integer) As Integer()
        Dim StartingIndex As Integer, result() As Integer
        ReDim result(TotalLines)
        For i1 As Integer = 1 To TotalLines
            StartingIndex = m_GraphicsPositionColoredVertices.AddOneVertex(x1(i1), y1(i1), z1(i1), color1(i1))
            Call m_GraphicsPositionColoredVertices.AddOneVertex(x2(i1), y2(i1), z2(i1), color2(i1))
            m_CurrentIndex += 1
            Call m_StartingPointIndex.Add(m_CurrentIndex - 1, StartingIndex)
            m_Selected.Add(False)
            result(i1) = m_CurrentIndex - 1
        Next
        AddLines = result
    End Function

    ''' <summary>
    ''' Removes both vertices of the line with this id, then its selection flag; the flag's position
    ''' is looked up in the sorted keys while the id is still present, which is why the dictionary
    ''' entry is removed last. An id that is not present makes the Item lookup throw
    ''' KeyNotFoundException.
    ''' </summary>
    Public Function RemoveLine(ByVal Index As Integer) As Boolean
        Dim actualStartIndex As Integer
        actualStartIndex = m_StartingPointIndex.Item(Index)
        Call m_GraphicsPositionColoredVertices.RemoveVertex(actualStartIndex)             'remove the first point
        Call m_GraphicsPositionColoredVertices.RemoveVertex(actualStartIndex + 1)         'remove the second point
        Call m_Selected.RemoveAt(m_StartingPointIndex.Keys.ToList.IndexOf(Index))
        Call m_StartingPointIndex.Remove(Index)
        RemoveLine = True
    End Function
    ''' <summary>
    ''' Applies the single-line removal to Index(1..TotalLines) one at a time, so each position
    ''' lookup sees the keys left after earlier removals.
    ''' </summary>
    Public Function RemoveLines(ByVal TotalLines As Integer, ByVal Index() As Integer) As Boolean
        Dim actualStartIndex As Integer
        For iIndex = 1 To TotalLines
            actualStartIndex = m_StartingPointIndex.Item(Index(iIndex))
            Call m_GraphicsPositionColoredVertices.RemoveVertex(actualStartIndex)             'remove the first point
            Call m_GraphicsPositionColoredVertices.RemoveVertex(actualStartIndex + 1)         'remove the second point
            Call m_Selected.RemoveAt(m_StartingPointIndex.Keys.ToList.IndexOf(Index(iIndex)))
            Call m_StartingPointIndex.Remove(Index(iIndex))
        Next
        RemoveLines = True
    End Function
    ''' <summary>
    ''' Reads or writes a flag by its position in m_Selected, which matches the line id only while
    ''' no line has been removed; out-of-range positions throw from the List indexer.
    ''' </summary>
    Default Public Property LineSelected(ByVal index As Integer) As Boolean
        Get
            LineSelected = m_Selected(index)
            Exit Property
        End Get
        Set(ByVal value As Boolean)
            m_Selected(index) = value
        End Set
    End Property
    ''' <summary>
    ''' Disposes the underlying vertex collection; line ids, start keys and selection flags are not
    ''' cleared.
    ''' </summary>
    Public Sub Dispose()
        Finalize()
        m_GraphicsPositionColoredVertices.Dispose()
    End Sub
    ''' <summary>
    ''' Point pick against every line: both endpoints are projected to screen space through the
    ''' device's current viewport, projection, view and world transforms, and a line counts as hit
    ''' when the point lies within 5 pixels of the segment. minDistance receives the smallest
    ''' projected depth at the nearest point along any hit line, and is left untouched when nothing
    ''' is hit.
    ''' </summary>
    Public Function PerformHitTest(ByVal x As Integer, ByVal y As Integer, ByRef minDistance As Double) As Boolean
        Dim isHit As Boolean
        isHit = False
        ' The vertices at positions i and i+1 in key order are treated as the two ends of one line,
        ' matching the order in which the AddLines methods add them.
        For i = 0 To m_GraphicsPositionColoredVertices.Vertices.Count - 1 Step 2
            Dim fromVertex = m_GraphicsPositionColoredVertices.Vertices.ElementAt(i).Value
            Dim toVertex = m_GraphicsPositionColoredVertices.Vertices.ElementAt(i + 1).Value
            Dim projVector1 As New Microsoft.DirectX.Vector3(fromVertex.X, fromVertex.Y, fromVertex.Z)
            projVector1.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            Dim xi1 As Single, yi1 As Single, Zi1 As Single
            xi1 = projVector1.X
            yi1 = projVector1.Y
            Zi1 = projVector1.Z
            Dim projVector2 As New Microsoft.DirectX.Vector3(toVertex.X, toVertex.Y, toVertex.Z)
            projVector2.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            Dim xj1 As Single, yj1 As Single, Zj1 As Single
            xj1 = projVector2.X
            yj1 = projVector2.Y
            Zj1 = projVector2.Z

            Dim Distance As Double, RD As Double
            If FindLineSnapClick(x, y, xi1, yi1, xj1, yj1, Distance, RD, 5, True) Then
                If Not isHit Then
                    ' Interpolates the projected z at the foot of the perpendicular: with Zi1 0.2,
                    ' Zj1 0.6 and RD 0.5 the depth is 0.4.
                    minDistance = Zi1 + (Zj1 - Zi1) * RD
                Else
                    minDistance = Math.Min(minDistance, Zi1 + (Zj1 - Zi1) * RD)
                End If
                isHit = True
            End If
        Next
        PerformHitTest = isHit
        Exit Function
    End Function

    ''' <summary>
    ''' Rectangle pick with two modes chosen by drag direction: when x1 is at least x2 and y1 at
    ''' least y2, every line must have both projected endpoints inside the box; any other direction
    ''' selects on the first line that touches it.
    ''' </summary>
    Public Function PerformHitTest(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Boolean
        Dim boxInside As Boolean
        Dim left As Integer, top As Integer, right As Integer, bottom As Integer
        boxInside = True
        Dim hRect As New Rectangle(left, top, right - left, bottom - top)
        ' For example, corners (100, 80) and (20, 10) keep boxInside True, and the normalized box
        ' starts at (20, 10) with a size of 80 by 70.
        If x1 < x2 Or y1 < y2 Then boxInside = False
        left = Math.Min(x1, x2)
        right = Math.Max(x1, x2)
        top = Math.Min(y1, y2)
        bottom = Math.Max(y1, y2)
        hRect = New Rectangle(left, top, right - left, bottom - top)
        Dim isHit As Boolean
        isHit = False

        For i = 0 To m_GraphicsPositionColoredVertices.Vertices.Count - 1 Step 2
            Dim fromVertex = m_GraphicsPositionColoredVertices.Vertices.ElementAt(i).Value
            Dim toVertex = m_GraphicsPositionColoredVertices.Vertices.ElementAt(i + 1).Value
            Dim projVector1 As New Microsoft.DirectX.Vector3(fromVertex.X, fromVertex.Y, fromVertex.Z)
            projVector1.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            Dim xi1 As Single, yi1 As Single
            xi1 = projVector1.X
            yi1 = projVector1.Y
            Dim projVector2 As New Microsoft.DirectX.Vector3(toVertex.X, toVertex.Y, toVertex.Z)
            projVector2.Project(m_D3DDev.Viewport, m_D3DDev.Transform.Projection, m_D3DDev.Transform.View, m_D3DDev.Transform.World)
            Dim xj1 As Single, yj1 As Single
            xj1 = projVector2.X
            yj1 = projVector2.Y
            If boxInside Then
                ' In enclosing mode one endpoint outside ends the test with False; True needs
                ' every line checked, and an empty collection gives False.
                If Not (hRect.Contains(xi1, yi1)) Then Return False
                If Not (hRect.Contains(xj1, yj1)) Then Return False
                isHit = True
            Else
                If (hRect.Contains(xi1, yi1)) Then Return True
                If (hRect.Contains(xj1, yj1)) Then Return True
                ' Touch mode also accepts lines whose endpoints are both outside when the
                ' segment's own bounding rectangle overlaps the box.
                Dim hRect2 As New Rectangle(Math.Min(xi1, xj1), Math.Min(yi1, yj1), Math.Abs(xi1 - xj1), Math.Abs(yi1 - yj1))
                If hRect.IntersectsWith(hRect2) Then Return True
            End If
        Next
        Return isHit
    End Function
    ''' <summary>
    ''' Tests whether point (xp, yp) lies within db of the segment from (XI, YI) to (xj, yj),
    ''' returning the perpendicular distance and RD, the position of the foot along the segment with
    ''' 0 at the first end and 1 at the second.
    ''' </summary>
    Private Function FindLineSnapClick(ByRef xp As Double, ByRef yp As Double, _
                                       ByRef XI As Double, ByRef YI As Double, _
                                       ByRef xj As Double, ByRef yj As Double, _
                                       ByRef Distance As Double, ByRef RD As Double, _
                                       ByRef db As Double, Optional ByVal LimitForInSegment As Boolean = True) As Boolean
        Dim minX As Double, maxBound As Double, minY As Double
        Dim dx As Double, dY As Double, L As Double
        Dim dxr As Double, dyr As Double, Lr As Double
        FindLineSnapClick = False
        Distance = 0
        RD = 0
        If XI < xj Then
            minX = XI - db
            maxBound = xj + db
        Else
            minX = xj - db
            maxBound = XI + db
        End If
        ' With LimitForInSegment the point must first fall inside the segment's bounding box grown
        ' by db on each side, which discards points beyond the ends before any distance is
        ' computed; maxBound is reused for the y range below.
        If LimitForInSegment Then
            If (xp < minX) Or (xp > maxBound) Then Exit Function
        End If
        If YI < yj Then
            minY = YI - db
            maxBound = yj + db
        Else
            minY = yj - db
            maxBound = YI + db
        End If
        If LimitForInSegment Then
            If (yp < minY) Or (yp > maxBound) Then Exit Function
        End If
        ' Worked case: segment (0,0) to (10,0), point (4,3), db 5: L is 10, Distance is |10*3 -
        ' 4*0| / 10 = 3, which is within 5, and RD is (10*4 + 0*3) / 100 = 0.4.
        dx = xj - XI
        dY = yj - YI
        L = Math.Sqrt(dx * dx + dY * dY)
        dxr = xp - XI
        dyr = yp - YI
        Lr = Math.Sqrt(dxr * dxr + dyr * dyr)
        ' A zero-length segment falls back to the distance from its single point, and RD stays 0.
        If L = 0 Then
            Distance = Lr
        Else
            Distance = Math.Abs((dx * dyr - dxr * dY) / L)
        End If
        If Not (Distance > db) Then
            FindLineSnapClick = True
            If L <> 0 Then
                RD = (dx * dxr + dY * dyr) / (L * L)
                ' Clamping keeps RD within the segment, so the depth interpolated in
                ' PerformHitTest stays between the two endpoint depths.
                If RD < 0 Then
                    If LimitForInSegment Then RD = 0
                ElseIf RD > 1 Then
                    If LimitForInSegment Then RD = 1
                End If
            End If
        End If
        Exit Function
    End Function
End Class
''' <summary>
''' Vertex store keyed by an increasing counter: keys are never reused, so removals leave gaps, and
''' the sorted key order is the order in which vertices were added.
''' </summary>
<ZENLELIX.ZENLELIXCommon.cClassIDAttribute("6913a6a2-f8a9-4d77-8206-dcfbd6290825")> _
Public Class cGraphicsPositionColoredVertexCollection
    Private m_PositionColoredVertex As System.Collections.Generic.SortedDictionary(Of Integer, Microsoft.DirectX.Direct3D.CustomVertex.PositionColored)
    Private m_CurrentIndex As Integer
    Private m_vbLines As Microsoft.DirectX.Direct3D.VertexBuffer
    Private m_vbLinesForSelection As Microsoft.DirectX.Direct3D.VertexBuffer
    Private m_D3DDev As Microsoft.DirectX.Direct3D.Device

    Public Sub New(ByVal CurrentD3DDev As Microsoft.DirectX.Direct3D.Device)
        m_D3DDev = CurrentD3DDev
        m_CurrentIndex = 0
        m_PositionColoredVertex = New System.Collections.Generic.SortedDictionary(Of Integer, Microsoft.DirectX.Direct3D.CustomVertex.PositionColored)
    End Sub
    Public Function Vertices() As _
        System.Collections.Generic.SortedDictionary(Of Integer, Microsoft.DirectX.Direct3D.CustomVertex.PositionColored)
        Vertices = m_PositionColoredVertex
    End Function
    Public ReadOnly Property vbLines() As Microsoft.DirectX.Direct3D.VertexBuffer
        Get
            vbLines = m_vbLines
        End Get
    End Property
    Public ReadOnly Property vbLinesForSelection() As Microsoft.DirectX.Direct3D.VertexBuffer
        Get
            vbLinesForSelection = m_vbLinesForSelection
        End Get
    End Property
    ''' <summary>
    ''' Adds the vertex under the next counter value and returns that key; consecutive calls return
    ''' consecutive keys, which the line collection relies on.
    ''' </summary>
    Public Function AddOneVertex(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal color As Integer) As Integer
        m_CurrentIndex += 1
        Call m_PositionColoredVertex.Add(m_CurrentIndex - 1, New Microsoft.DirectX.Direct3D.CustomVertex.PositionColored(New Microsoft.DirectX.Vector3(x, y, z), color))
        AddOneVertex = m_CurrentIndex - 1
    End Function

    ''' <summary>
    ''' Takes one-based arrays: vertex i gets the next key, stored in result(i), and result(0) is
    ''' unused.
    ''' </summary>
    Public Function AddVertices(ByVal TotalVertices As Integer, ByVal x() As Single, ByVal y() As Single, ByVal z() As Single, ByVal color() As Integer) As Integer()
        Dim result(TotalVertices) As Integer
        For i = 1 To TotalVertices
            m_CurrentIndex += 1
            Call m_PositionColoredVertex.Add(m_CurrentIndex - 1, New Microsoft.DirectX.Direct3D.CustomVertex.PositionColored(New Microsoft.DirectX.Vector3(x(i), y(i), z(i)), color(i)))
            result(i) = m_CurrentIndex - 1
        Next
        AddVertices = result
    End Function

    ''' <summary>
    ''' SortedDictionary.Remove returns False for a missing key without throwing, so this reports
    ''' True either way.
    ''' </summary>
    Public Function RemoveVertex(ByVal Index As Integer) As Boolean
        Call m_PositionColoredVertex.Remove(Index)
        RemoveVertex = True
    End Function
    Public Function RemoveVertices(ByVal TotalVertices As Integer, ByVal Index() As Integer) As Boolean
        For i = 1 To TotalVertices
            Call m_PositionColoredVertex.Remove(Index(i))
        Next
        RemoveVertices = True
    End Function
    Public Sub Dispose()
        Finalize()
    End Sub
    ''' <summary>
    ''' Discards the previous buffer and writes all vertices in key order into a new managed buffer
    ''' of Count+1 entries, starting at slot 1 so that slot 0 keeps a default vertex; three stored
    ''' vertices give four slots, with the vertices in slots 1 to 3. Adds and removals reach the
    ''' buffer only through this call.
    ''' </summary>
    Public Function RefreshBuffer() As Boolean
        Dim i As Integer
        If Not m_vbLines Is Nothing Then m_vbLines.Dispose()
        m_vbLines = New Microsoft.DirectX.Direct3D.VertexBuffer(GetType( _
                Microsoft.DirectX.Direct3D.CustomVertex.PositionColored), _
                m_PositionColoredVertex.Count + 1, m_D3DDev, Microsoft.DirectX.Direct3D.Usage.None, _
                Microsoft.DirectX.Direct3D.CustomVertex.PositionColored.Format, Microsoft.DirectX.Direct3D.Pool.Managed)
        Dim data As Microsoft.DirectX.Direct3D.CustomVertex.PositionColored() _
            = CType(m_vbLines.Lock(0, Microsoft.DirectX.Direct3D.LockFlags.None), _
            Microsoft.DirectX.Direct3D.CustomVertex.PositionColored())
        For i = 1 To m_PositionColoredVertex.Count
            data(i) = m_PositionColoredVertex.ElementAt(i - 1).Value
        Next

        ' Unlock commits the written data to the buffer, after which the array returned by Lock is
        ' no longer used.
        m_vbLines.Unlock()
        RefreshBuffer = True
    End Function
End Class
End Namespace
