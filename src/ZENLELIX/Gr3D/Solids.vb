Namespace Global.ZENLELIX.NAUtil.Gr3D

    ''' <summary>How finely round solids are meshed.</summary>
    Public Class cMeshPrefs
        Public RadialSegments As Integer = 12
    End Class

    ''' <summary>A round bar of the radius from Pt1 to Pt2.</summary>
    Public Structure sCylinder
        Public Radius As Double, Pt1 As sPoint3D, Pt2 As sPoint3D
        Public Sub New(ByVal inR As Double, ByVal inPt1 As sPoint3D, ByVal inPt2 As sPoint3D)
            Radius = inR : Pt1 = inPt1 : Pt2 = inPt2
        End Sub

        ''' <summary>
        ''' The side as triangles, cut into inDivisions lengths (at least one), and the two end rings
        ''' as lines. inSides 0 takes the sides from inPrefs.
        ''' </summary>
        Public Function GetGlobalMesh(ByVal inPrefs As cMeshPrefs, ByVal inSides As Integer, ByVal inDivisions As Integer) As cGMEntities
            Dim mesh As New cGMEntities
            Dim n As Integer = If(inSides > 0, inSides, inPrefs.RadialSegments)
            Dim d As Integer = Math.Max(inDivisions, 1)
            Dim v As sPoint3D = Pt2.Minus(Pt1)
            For i As Integer = 1 To d
                AddFrustum(mesh, Pt1.Plus(v.Times((i - 1) / d)), Radius, Pt1.Plus(v.Times(i / d)), Radius, v, n)
            Next
            For Each c As sPoint3D In {Pt1, Pt2}
                Dim ring() As sPoint3D = GetRing(c, v, Radius, n)
                For k As Integer = 0 To n - 1
                    mesh.Add(New cGMLine(ring(k).X, ring(k).Y, ring(k).Z, ring(k + 1).X, ring(k + 1).Y, ring(k + 1).Z, ""))
                Next
            Next
            Return mesh
        End Function

        ''' <summary>
        ''' Points 0..n (point n repeats point 0) of a circle of radius inR about inCentre, normal to inAxis, turning
        ''' right-handed about inAxis.
        ''' </summary>
        Friend Shared Function GetRing(ByVal inCentre As sPoint3D, ByVal inAxis As sPoint3D, ByVal inR As Double, ByVal n As Integer) As sPoint3D()
            Dim u As sPoint3D = inAxis.Unit()
            Dim e1 As sPoint3D = u.Cross(If(Math.Abs(u.X) < 0.9, New sPoint3D(1, 0, 0), New sPoint3D(0, 1, 0))).Unit()
            Dim e2 As sPoint3D = u.Cross(e1)
            Dim r(n) As sPoint3D
            For k As Integer = 0 To n
                Dim a As Double = 2 * Math.PI * k / n
                r(k) = inCentre.Plus(e1.Times(inR * Math.Cos(a)).Plus(e2.Times(inR * Math.Sin(a))))
            Next
            Return r
        End Function

        ''' <summary>
        ''' Adds the side of a cone frustum about inAxis from a ring of radius r1 at c1 to a ring of
        ''' radius r2 at c2 (a flat ring when c1 = c2), with smooth normals facing away from the
        ''' axis, or backward along it for a flat ring widening forward. A zero radius is a point;
        ''' the triangles it would make degenerate are left out.
        ''' </summary>
        Friend Shared Sub AddFrustum(ByVal ioMesh As cGMEntities, ByVal c1 As sPoint3D, ByVal r1 As Double, ByVal c2 As sPoint3D, ByVal r2 As Double, ByVal inAxis As sPoint3D, ByVal n As Integer)
            Dim u As sPoint3D = inAxis.Unit(), h As Double = c2.Minus(c1).Dot(inAxis.Unit())
            Dim a() As sPoint3D = GetRing(c1, u, r1, n), b() As sPoint3D = GetRing(c2, u, r2, n), d() As sPoint3D = GetRing(New sPoint3D, u, 1, n)
            For k As Integer = 0 To n - 1
                Dim n0 As sPoint3D = d(k).Times(h).Plus(u.Times(r1 - r2)).Unit(), n1 As sPoint3D = d(k + 1).Times(h).Plus(u.Times(r1 - r2)).Unit()
                If r1 <> 0 Then ioMesh.Add(New cGMTriangle(a(k), a(k + 1), b(k + 1)) With {.N1 = n0, .N2 = n1, .N3 = n1})
                If r2 <> 0 Then ioMesh.Add(New cGMTriangle(a(k), b(k + 1), b(k)) With {.N1 = n0, .N2 = n1, .N3 = n0})
            Next
        End Sub
    End Structure

    ''' <summary>
    ''' A round arrow from Pt1 to Pt2: a shaft starting StartOffset along the way from Pt1, closed by
    ''' a disc, and a cone head of HeadLength ending at Pt2. NumSides 0 takes the sides from the
    ''' mesh preferences.
    ''' </summary>
    Public Structure sArrow
        Public ShaftDia As Double, HeadDia As Double, HeadLength As Double
        Public Pt1 As sPoint3D, Pt2 As sPoint3D
        Public StartOffset As Double, NumSides As Integer
        Public Sub New(ByVal inShaftDia As Double, ByVal inHeadDia As Double, ByVal inHeadLength As Double, ByVal inPt1 As sPoint3D, ByVal inPt2 As sPoint3D, ByVal inStartOffset As Double, ByVal inNumSides As Integer)
            ShaftDia = inShaftDia : HeadDia = inHeadDia : HeadLength = inHeadLength
            Pt1 = inPt1 : Pt2 = inPt2 : StartOffset = inStartOffset : NumSides = inNumSides
        End Sub

        ''' <summary>The closed surface as triangles.</summary>
        Public Function GetGlobalMesh(ByVal inPrefs As cMeshPrefs) As cGMEntities
            Dim mesh As New cGMEntities
            Dim n As Integer = If(NumSides > 0, NumSides, inPrefs.RadialSegments)
            Dim v As sPoint3D = Pt2.Minus(Pt1)
            Dim s As sPoint3D = Pt1.Plus(v.Unit().Times(StartOffset)), hb As sPoint3D = Pt2.Minus(v.Unit().Times(HeadLength))
            sCylinder.AddFrustum(mesh, s, 0, s, ShaftDia / 2, v, n)
            sCylinder.AddFrustum(mesh, s, ShaftDia / 2, hb, ShaftDia / 2, v, n)
            sCylinder.AddFrustum(mesh, hb, ShaftDia / 2, hb, HeadDia / 2, v, n)
            sCylinder.AddFrustum(mesh, hb, HeadDia / 2, Pt2, 0, v, n)
            Return mesh
        End Function
    End Structure

End Namespace
