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
        Dim sx As Double = 0, sy As Double = 0, sz As Double = 0
        For Each p As sPoint3D In Points
            sx += p.X : sy += p.Y : sz += p.Z
        Next
        Center = New sPoint3D(sx / Points.Count, sy / Points.Count, sz / Points.Count)
    End Sub

    ''' <summary>
    ''' A cGMEntities of point entities holding the centre and the points. The transformations run
    ''' the mesh's transformation on it and read them back with ReadBack, so the plane moves
    ''' exactly as the mesh does.
    ''' </summary>
    Private Function GetPointEntities() As cGMEntities
        Dim aEnts As New cGMEntities
        aEnts.Add(New cGMPoint(Center))
        For Each p As sPoint3D In Points
            aEnts.Add(New cGMPoint(p))
        Next
        Return aEnts
    End Function

    ''' <summary>Takes the centre and the points back from the entities GetPointEntities made.</summary>
    Private Sub ReadBack(ByVal inEnts As cGMEntities)
        Center = CType(inEnts(1), cGMPoint).Pt
        For i As Integer = 0 To Points.Count - 1
            Points(i) = CType(inEnts(i + 2), cGMPoint).Pt
        Next
    End Sub

    Public Sub Scale(ByVal sx As Double, ByVal sy As Double, ByVal sz As Double)
        Dim aEnts As cGMEntities = GetPointEntities()
        aEnts.Scale(sx, sy, sz)
        ReadBack(aEnts)
    End Sub

    Public Sub MirrorAboutAxis(ByVal inPlane As eMirrorPlaneTypes, ByVal inReverseOrder As Boolean)
        Dim aEnts As cGMEntities = GetPointEntities()
        aEnts.MirrorAboutAxis(inPlane, inReverseOrder)
        ReadBack(aEnts)
    End Sub

    Public Sub Rotate(ByVal inAxis As eAxisDirections, ByVal inDegrees As Double)
        Dim aEnts As cGMEntities = GetPointEntities()
        aEnts.Rotate(inAxis, inDegrees)
        ReadBack(aEnts)
    End Sub

    Public Sub Move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        Dim aEnts As cGMEntities = GetPointEntities()
        aEnts.Move(dx, dy, dz)
        ReadBack(aEnts)
    End Sub

    ''' <summary>Adds each point to inMesh as a point entity unless a point entity of the mesh lies within inTol of it.</summary>
    Public Sub AddPointsAtPlane(ByVal inMesh As cGMEntities, ByVal inTol As Double)
        Dim aPointEnts As cGMEntities = inMesh.GetEntities(eGeomEntityTypes.Point_3D)
        Dim aHave As New List(Of sPoint3D)
        For i As Integer = 1 To aPointEnts.Count
            aHave.Add(CType(aPointEnts(i), cGMPoint).Pt)
        Next
        For Each p As sPoint3D In Points
            Dim aNear As Boolean = False
            For Each q As sPoint3D In aHave
                If q.DistanceFromPoint(p) <= inTol Then
                    aNear = True
                    Exit For
                End If
            Next
            If Not aNear Then
                inMesh.Add(New cGMPoint(p))
                aHave.Add(p)
            End If
        Next
    End Sub

End Class
