Imports ZENLELIX.NAUtil.Gr3D

''' <summary>
''' An open pipe or tube end: the centre and the points of its end ring. The owning component
''' transforms it like its mesh; joined ends are found by their centres and tied by their points.
''' </summary>
Public Class cComponentEndPlane

    Public Property Center As sPoint3D
    Public Property Points As List(Of sPoint3D)

    ''' <summary>Center is the mean of the ring points, which is the ring's centre for the circle and rectangle rings.</summary>
    Public Sub New(ByVal inRing As List(Of sPoint3D))
        Points = New List(Of sPoint3D)(inRing)
        Center = New sPoint3D(Points.Average(Function(p) p.X), Points.Average(Function(p) p.Y), Points.Average(Function(p) p.Z))
    End Sub

    ''' <summary>
    ''' Runs inTransform on a cGMEntities of point entities holding the centre and the points and
    ''' reads them back, so the plane moves exactly as the mesh does.
    ''' </summary>
    Private Sub Transform(ByVal inTransform As Action(Of cGMEntities))
        Dim aEnts As New cGMEntities
        aEnts.Add(New cGMPoint(Center))
        Points.ForEach(Sub(p) aEnts.Add(New cGMPoint(p)))
        inTransform(aEnts)
        Center = CType(aEnts(1), cGMPoint).Pt
        For i As Integer = 0 To Points.Count - 1
            Points(i) = CType(aEnts(i + 2), cGMPoint).Pt
        Next
    End Sub

    Public Sub Scale(ByVal sx As Double, ByVal sy As Double, ByVal sz As Double)
        Transform(Sub(e) e.Scale(sx, sy, sz))
    End Sub

    Public Sub MirrorAboutAxis(ByVal inPlane As eMirrorPlaneTypes, ByVal inReverseOrder As Boolean)
        Transform(Sub(e) e.MirrorAboutAxis(inPlane, inReverseOrder))
    End Sub

    Public Sub Rotate(ByVal inAxis As eAxisDirections, ByVal inDegrees As Double)
        Transform(Sub(e) e.Rotate(inAxis, inDegrees))
    End Sub

    Public Sub Move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        Transform(Sub(e) e.Move(dx, dy, dz))
    End Sub

    ''' <summary>Adds each point to inMesh as a point entity unless a point entity of the mesh lies within inTol of it.</summary>
    Public Sub AddPointsAtPlane(ByVal inMesh As cGMEntities, ByVal inTol As Double)
        Dim aHave As List(Of sPoint3D) = inMesh.GetEntities(eGeomEntityTypes.Point_3D).Items.Skip(1).Select(Function(e) CType(e, cGMPoint).Pt).ToList
        For Each p As sPoint3D In Points
            If Not aHave.Any(Function(q) q.DistanceFromPoint(p) <= inTol) Then
                inMesh.Add(New cGMPoint(p))
                aHave.Add(p)
            End If
        Next
    End Sub

End Class
