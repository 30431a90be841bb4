' Holds a list of 3D snap points, edges that join pairs of those points, and small 2D marker
' styles, and finds which point or edge lies nearest to a screen position. Points, edges and
' styles are kept in arrays indexed from 1, with slot 0 as a placeholder, so each count equals the
' highest used index. PerformSnap projects each live point, and the endpoints of each live edge,
' to the screen through the given cGraphicsDX object. It keeps the closest candidate within the
' tolerance and favours points over edges. Edges refer to points by index, so the points must be
' added before any edge that uses them.
Imports System
Imports ZENLELIX.ZENLELIXCommon

Namespace DX

  <cClassID("653be4f3-50da-4336-9200-82ee61d5bd87")>
  Public Class cDXSnapModel

    'Basic model information
    Private m_NumberPoints As Integer = 0
    Private m_NumberEdges As Integer = 0
    Private m_NumberStyles As Integer = 0
    ''' <summary>
    ''' A one-element array gives index 0 something to hold, so the first ReDim Preserve has a valid
    ''' array to grow.
    ''' </summary>
    Private m_SnapPoints() As snpPoint = New snpPoint(0) {}
    Private m_SnapEdges() As snpEdge = New snpEdge(0) {}
    Private m_SnapStyles() As snpStyle = New snpStyle(0) {}

    ''' <summary>
    ''' Fills style slot 0 with a square marker from -5 to 5 on each axis, with four corners joined
    ''' in order and the last corner joined back to the first. NumberStyles stays 0, so this style
    ''' can only be reached as SnapStyle(0).
    ''' </summary>
    Public Sub New()

      'Default style: a square marker
      With Me.m_SnapStyles(0)
        .NumberPoints = 4
        .NumberLines = 4
        ReDim .x(0 To .NumberPoints)
        ReDim .y(0 To .NumberPoints)
        ReDim .NodeI(0 To .NumberLines)
        ReDim .NodeJ(0 To .NumberLines)

        .x(1) = -5
        .y(1) = -5
        .x(2) = 5
        .y(2) = -5
        .x(3) = 5
        .y(3) = 5
        .x(4) = -5
        .y(4) = 5

        .NodeI(1) = 1
        .NodeJ(1) = 2
        .NodeI(2) = 2
        .NodeJ(2) = 3
        .NodeI(3) = 3
        .NodeJ(3) = 4
        .NodeI(4) = 4
        .NodeJ(4) = 1

        .clr = 255
      End With

    End Sub

    Public ReadOnly Property NumberPoints() As Integer
      Get
        Return Me.m_NumberPoints
      End Get
    End Property

    Public ReadOnly Property NumberEdges() As Integer
      Get
        Return Me.m_NumberEdges
      End Get
    End Property

    Public ReadOnly Property NumberStyles() As Integer
      Get
        Return Me.m_NumberStyles
      End Get
    End Property

    ''' <summary>
    ''' As the default property, model(i) returns point i; valid indices run from 1 to NumberPoints.
    ''' </summary>
    Default Public ReadOnly Property SnapPoint(ByVal i As Integer) As snpPoint
      Get
        Return Me.m_SnapPoints(i)
      End Get
    End Property

    Public ReadOnly Property SnapEdge(ByVal i As Integer) As snpEdge
      Get
        Return Me.m_SnapEdges(i)
      End Get
    End Property

    Public ReadOnly Property SnapStyle(ByVal i As Integer) As snpStyle
      Get
        Return Me.m_SnapStyles(i)
      End Get
    End Property

    Public Function ClearSnapPoints() As Boolean
      'Empty Snap Points and set number of points to Zero (0)
      Try
        Me.m_NumberPoints = 0
        ' Resetting to one element puts back the placeholder at index 0; later adds again start at
        ' index 1.
        Me.m_SnapPoints = New snpPoint(0) {}
        Return True
      Catch ex As Exception
        Return False
      End Try

    End Function

    Public Function ClearSnapEdges() As Boolean
      'Empty Snap edges and set number of edges to 0
      Try
        Me.m_NumberEdges = 0
        Me.m_SnapEdges = New snpEdge(0) {}
        Return True
      Catch ex As Exception
        Return False
      End Try

    End Function

    Public Function ClearSnapStyles() As Boolean
      'Empty snap styles and set number of styles to 0
      Try
        Me.m_NumberStyles = 0
        ' This also drops the square style built in the constructor, so slot 0 becomes an empty
        ' style.
        Me.m_SnapStyles = New snpStyle(0) {}
        Return True
      Catch ex As Exception
        Return False
      End Try

    End Function


    Public Function AddSnapPoints(ByVal NumberPoints As Integer, ByVal X() As Double, ByVal Y() As Double, ByVal Z() As Double, ByVal Style() As Integer) As Boolean

      Try

        Dim i As Integer
        ' New points go after the existing ones: with 3 points stored and NumberPoints = 2, the
        ' array grows to 0..5 and input items 1 and 2 land in slots 4 and 5.
        Dim PtOffset As Integer = Me.m_NumberPoints

        ReDim Preserve Me.m_SnapPoints(0 To Me.m_NumberPoints + NumberPoints)

        'Add the new points to the current list of points
        For i = 1 To NumberPoints
          ' Input arrays are read from index 1 up to NumberPoints, so each one needs at least
          ' NumberPoints + 1 elements.
          Me.m_SnapPoints(PtOffset + i).x = X(i)
          Me.m_SnapPoints(PtOffset + i).y = Y(i)
          Me.m_SnapPoints(PtOffset + i).z = Z(i)
          Me.m_SnapPoints(PtOffset + i).alive = True
          Me.m_SnapPoints(PtOffset + i).Style = Style(i)
        Next

        ' The count changes only after every copy has finished, so an exception inside the loop
        ' leaves the count as it was and the grown slots stay out of reach of PerformSnap.
        Me.m_NumberPoints = Me.m_NumberPoints + NumberPoints

      Catch ex As Exception

      End Try

      Return True

    End Function

    Public Function AddSnapEdges(ByVal NumberEdges As Integer, ByVal NodeI() As Integer, ByVal NodeJ() As Integer, ByVal Style() As Integer) As Boolean

      Try

        Dim i As Integer
        Dim EdgeOffset As Integer = Me.m_NumberEdges

        ReDim Preserve Me.m_SnapEdges(0 To Me.m_NumberEdges + NumberEdges)

        'Add the new points to the current list of edges
        For i = 1 To NumberEdges
          ' NodeI and NodeJ are stored as given, with no check. GetEdgeMinDistance later uses them
          ' as indices into the point list.
          Me.m_SnapEdges(EdgeOffset + i).NodeI = NodeI(i)
          Me.m_SnapEdges(EdgeOffset + i).NodeJ = NodeJ(i)
          Me.m_SnapEdges(EdgeOffset + i).alive = True
          Me.m_SnapEdges(EdgeOffset + i).Style = Style(i)
        Next

        Me.m_NumberEdges = Me.m_NumberEdges + NumberEdges

      Catch ex As Exception

      End Try

      Return True

    End Function

    Public Function AddOneSnapStyle(ByVal NumberPoints As Integer, ByVal NumberLines As Integer, ByVal X() As Integer, _
        ByVal Y() As Integer, ByVal NodeI() As Integer, ByVal NodeJ() As Integer, ByVal clr As Integer) As Boolean

      'Store one new style
      Try

        Dim i As Integer

        ' The count goes up before the resize, so the first added style lands at index 1 and the
        ' constructor's default stays at 0.
        Me.m_NumberStyles = Me.m_NumberStyles + 1
        ReDim Preserve Me.m_SnapStyles(0 To Me.m_NumberStyles)

        With Me.m_SnapStyles(Me.m_NumberStyles)
          .NumberPoints = NumberPoints
          .NumberLines = NumberLines
          ' Each style gets fresh 1-based arrays sized from its own counts, and the caller's X, Y,
          ' NodeI and NodeJ are read from index 1.
          ReDim .x(0 To .NumberPoints)
          ReDim .y(0 To .NumberPoints)
          ReDim .NodeI(0 To .NumberLines)
          ReDim .NodeJ(0 To .NumberLines)

          For i = 1 To NumberPoints
            .x(i) = X(i)
            .y(i) = Y(i)
          Next

          For i = 1 To NumberLines
            .NodeI(i) = NodeI(i)
            .NodeJ(i) = NodeJ(i)
          Next

          .clr = clr
        End With

      Catch ex As Exception

      End Try

      Return True

    End Function

    ''' <summary>
    ''' InX and InY are a screen position, and inDM is the tolerance in the same screen units. The
    ''' method returns True and fills the Out values for the chosen point or edge, or returns False
    ''' when nothing lies within the tolerance.
    ''' </summary>
    Public Function PerformSnap(ByVal inDX As cGraphicsDX, ByVal InX As Integer, ByVal InY As Integer, ByVal inDM As Integer, _
     ByRef OutMinDistance As Integer, ByRef OutPointNumber As Integer, ByRef OutEdgeNumber As Integer, _
     ByRef OutStyleNumber As Integer, ByRef outEdgeRd As Double) As Boolean

      'Performs a snap and returns the snap result
      Dim i As Integer
      Dim minPtDist As Double
      Dim minEdgeDist As Double
      Dim edgeRD As Double

      Dim PtNumber As Integer = 0
      Dim EdgeNumber As Integer = 0

      Dim ptDist As Double
      Dim edgeDist As Double
      Dim edgeRelDist As Double

      'Find the snap point
      For i = 1 To Me.m_NumberPoints
        If Me.m_SnapPoints(i).alive Then

          ' Only a strictly smaller distance replaces the current best, so on a tie the lower
          ' point index wins.
          If GetPointMinDistance(inDX, inDM, InX, InY, i, ptDist) Then
            If PtNumber = 0 Then
              minPtDist = ptDist
              PtNumber = i
            ElseIf ptDist < minPtDist Then
              minPtDist = ptDist
              PtNumber = i
            End If
          End If

        End If
      Next

      'Find the edge snap
      For i = 1 To Me.m_NumberEdges
        If Me.m_SnapEdges(i).alive Then

          If GetEdgeMinDistance(inDX, inDM, InX, InY, i, edgeDist, edgeRelDist) Then
            If EdgeNumber = 0 Then
              minEdgeDist = edgeDist
              EdgeNumber = i
              ' The edge's relative position is stored together with its distance, so it always
              ' belongs to the edge that ends up chosen.
              edgeRD = edgeRelDist
            ElseIf edgeDist < minEdgeDist Then
              minEdgeDist = edgeDist
              EdgeNumber = i
              edgeRD = edgeRelDist
            End If
          End If

        End If
      Next

      'Return the desired values
      If EdgeNumber > 0 And PtNumber > 0 Then
        'both edge and point were found
        If minPtDist <= (minEdgeDist + inDM) Then
          'use the point
          OutPointNumber = PtNumber
          ' The point is kept whenever its distance is no more than the edge distance plus inDM.
          ' With inDM = 10, a point 8 away beats an edge 1 away, because 8 <= 1 + 10.
          OutEdgeNumber = 0
          ' CInt rounds to the nearest integer and sends .5 to the even neighbour, so 7.5 becomes
          ' 8 and 6.5 becomes 6.
          OutMinDistance = CInt(minPtDist)
          OutStyleNumber = Me.m_SnapPoints(PtNumber).Style
          outEdgeRd = 0
          Return True
        Else
          'use the edge
          OutPointNumber = 0
          OutEdgeNumber = EdgeNumber
          OutMinDistance = CInt(minEdgeDist)
          OutStyleNumber = Me.m_SnapEdges(EdgeNumber).Style
          ' outEdgeRd is the fraction along the edge, from 0 at NodeI to 1 at NodeJ.
          outEdgeRd = edgeRD
          Return True
        End If
      ElseIf EdgeNumber > 0 Then
        'only edge found
        OutPointNumber = 0
        OutEdgeNumber = EdgeNumber
        OutMinDistance = CInt(minEdgeDist)
        OutStyleNumber = Me.m_SnapEdges(EdgeNumber).Style
        outEdgeRd = edgeRD
        Return True
      ElseIf PtNumber > 0 Then
        'only point found
        OutPointNumber = PtNumber
        OutEdgeNumber = 0
        OutMinDistance = CInt(minPtDist)
        OutStyleNumber = Me.m_SnapPoints(PtNumber).Style
        outEdgeRd = 0
        Return True
      Else
        'nothing found
        OutPointNumber = 0
        OutEdgeNumber = 0
        OutPointNumber = 0
        OutStyleNumber = 0
        Return False
      End If


    End Function

    ''' <summary>
    ''' Projects one point to the screen and reports its distance to (x, y). It returns True only
    ''' when that distance is strictly below inDm, and any exception counts as no match.
    ''' </summary>
    Private Function GetPointMinDistance(ByVal inDX As cGraphicsDX, ByVal inDm As Integer, ByVal x As Integer, ByVal y As Integer, ByVal ptNumber As Integer, ByRef outDistance As Double) As Boolean

      Dim sx As Double
      Dim sy As Double
      Dim sz As Double

      With Me.m_SnapPoints(ptNumber)

        Dim px As Double = .x
        Dim py As Double = .y
        Dim pz As Double = .z

        Try

          Dim dist As Double

          inDX.TransformRealToScreen(px, py, pz, sx, sy, sz)

          ' Only screen x and y count, and depth is ignored. A point projected to (103, 104) with
          ' a click at (100, 100) gives 5, which is accepted only if inDm is above 5.
          dist = Math.Sqrt((sx - x) ^ 2 + (sy - y) ^ 2)

          If dist < inDm Then
            outDistance = dist
            Return True
          End If

        Catch ex As Exception

        End Try

        Return False

      End With

    End Function

    Private Function GetEdgeMinDistance(ByVal inDX As cGraphicsDX, ByVal inDm As Integer, ByVal x As Integer, ByVal y As Integer, ByVal EdgeNumber As Integer, ByRef outDistance As Double, ByRef RelativeDistance As Double) As Boolean

      Dim x1 As Double
      Dim y1 As Double
      Dim z1 As Double

      Dim x2 As Double
      Dim y2 As Double
      Dim z2 As Double

      ' The endpoint lookup runs before the Try, so NodeI and NodeJ must be valid point indices,
      ' or the error leaves this method.
      With Me.m_SnapPoints(Me.m_SnapEdges(EdgeNumber).NodeI)
        x1 = .x
        y1 = .y
        z1 = .z
      End With
      With Me.m_SnapPoints(Me.m_SnapEdges(EdgeNumber).NodeJ)
        x2 = .x
        y2 = .y
        z2 = .z
      End With

      Try
        Dim xi As Double
        Dim yi As Double
        Dim zi As Double

        Dim xj As Double
        Dim yj As Double
        Dim zj As Double

        ' Both endpoints are projected so that the distance test works in the same screen units as
        ' the tolerance.
        inDX.TransformRealToScreen(x1, y1, z1, xi, yi, zi)
        inDX.TransformRealToScreen(x2, y2, z2, xj, yj, zj)

        Dim d As Double
        Dim t As Double

        If FindLineSnapClick(x, y, xi, yi, xj, yj, d, t, inDm) Then
          outDistance = d
          RelativeDistance = t
          Return True
        End If


      Catch ex As Exception

      End Try

      Return False

    End Function

    Private Function FindLineSnapClick(ByVal xp As Double, ByVal yp As Double, _
        ByVal XI As Double, ByVal YI As Double, _
        ByVal xj As Double, ByVal yj As Double, _
        ByRef Distance As Double, ByRef RD As Double, ByRef DB As Double) As Boolean
      'Used to select lines for context
      'DB = Distance desired
      'Distance = calulated distance
      'RD = relative distance to the point (middle of the line)

      ''Find the shortest distance from the line passing through i and j to the
      ' point p

      'Initialize the Distance variables
      FindLineSnapClick = False
      Distance = 0
      RD = 0

      'Local variables
      Dim a As Double
      Dim b As Double

      Dim aP As Double
      Dim bP As Double

      Dim L As Double
      Dim LNP As Double

      Dim xs1 As Double
      Dim xs2 As Double

      Dim ys1 As Double
      Dim ys2 As Double

      'Find if the point is "close"
      'Lets build a box around the line
      If XI < xj Then
        ' Widening the segment's bounding box by DB on each side rejects far-away clicks before
        ' any square roots are taken.
        xs1 = XI - DB
        xs2 = xj + DB
      Else
        xs1 = xj - DB
        xs2 = XI + DB
      End If

      'Find if xt is within the tolerance
      If xp < xs1 Or xp > xs2 Then
        Exit Function
      End If

      'Lets build a box around the line
      If YI < yj Then
        ys1 = YI - DB
        ys2 = yj + DB
      Else
        ys1 = yj - DB
        ys2 = YI + DB
      End If

      'Find if yt is within the tolerance
      If yp < ys1 Or yp > ys2 Then
        Exit Function
      End If

      'Store the difference between i and j
      a = xj - XI
      b = yj - YI

      'Find the length of the line
      L = Math.Sqrt(a * a + b * b)

      'Store the difference between i and p
      aP = xp - XI
      bP = yp - YI

      'Find the length of line ip
      LNP = Math.Sqrt(aP * aP + bP * bP)

      'Find the distance
      If L = 0 Then
        ' For a zero-length edge, the distance is simply the distance from p to endpoint I.
        Distance = LNP
      Else
        Distance = Math.Abs((a * bP - aP * b) / L)
      End If

      'Test the distance
      If Distance > DB Then
        Exit Function
      End If

      FindLineSnapClick = True

      If L <> 0 Then
        ' This projects IP onto IJ as a fraction of its length. For the same example, (10*4 + 0*3)
        ' / 100 = 0.4.
        RD = (a * aP + b * bP) / (L * L)
      End If

      ' Points past an end but still inside the widened box report 0 or 1.
      If RD < 0 Then
        RD = 0
      ElseIf RD > 1 Then
        RD = 1
      End If

    End Function


  End Class

End Namespace
