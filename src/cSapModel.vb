Imports ZENLELIX.ExtendedTemplates.DX
Imports ZENLELIX.NAUtil.Gr3D

''' <summary>
''' The model handed to the analysis program: areas with their shell properties, and body
''' constraints.
''' </summary>
Public Class cSapModel
    Public ReadOnly Property Areas As New List(Of cSapArea)
    Public ReadOnly Property AreaProps As New List(Of cSAPAreaProp)
    Public ReadOnly Property Constraints As New List(Of cSAPConstraint)

    ''' <summary>The property of equal thickness, or a new one named Asec1, Asec2 and so on.</summary>
    Public Function AddToAreaProps(ByVal inThickness As Double, ByVal inMaterial As String) As cSAPAreaProp
        Dim r As cSAPAreaProp = Nothing
        For Each p As cSAPAreaProp In AreaProps
            If p.Thickness = inThickness Then
                r = p
                Exit For
            End If
        Next
        If r Is Nothing Then
            r = New cSAPAreaProp(inThickness, inMaterial) With {.Name = "Asec" & (AreaProps.Count + 1)}
            AreaProps.Add(r)
        End If
        Return r
    End Function
End Class

''' <summary>A 4-corner shell area; Points is 1-based.</summary>
Public Class cSapArea
    Public Property Name As String
    Public Property Points As sPoint3D()
    Public Property Thickness As Double
    Public Property MembraneThickness As Double
    Public Property Material As String
    Public Property MatAngle As Double
    Public Property ShellType As eShellTypes
    Public Property AreaProp As cSAPAreaProp

    Public Sub New(ByVal inName As String, ByVal inPoints As sPoint3D(), ByVal inThickness As Double, ByVal inMembraneThickness As Double, ByVal inMaterial As String, ByVal inAngle As Double, ByVal inType As eShellTypes)
        Name = inName : Points = inPoints : Thickness = inThickness : MembraneThickness = inMembraneThickness
        Material = inMaterial : MatAngle = inAngle : ShellType = inType
    End Sub
End Class

''' <summary>The analysis program's shell types (1 is a thin shell).</summary>
Public Enum eShellTypes
    ShellThin = 1
End Enum

Public Class cSAPAreaProp
    Public Property Name As String
    Public Property ShellType As eShellTypes = eShellTypes.ShellThin
    Public Property MatProp As String
    Public Property MatAng As Double
    Public Property Thickness As Double
    Public Property Bending As Double

    Public Sub New(ByVal inThickness As Double, ByVal inMaterial As String)
        Thickness = inThickness : Bending = inThickness : MatProp = inMaterial
    End Sub
End Class

''' <summary>
''' A body constraint: points that move together. The transformations move the points as
''' cGMEntities moves its points.
''' </summary>
Public Class cSAPConstraint
    Public Property Points As New List(Of sPoint3D)

    ''' <summary>Adds the points that are not already within inTol of one of its points.</summary>
    Public Sub AddToPoints(ByVal inPoints As List(Of sPoint3D), ByVal inTol As Double)
        For Each p As sPoint3D In inPoints
            Dim aNear As Boolean = False
            For Each q As sPoint3D In Points
                If q.DistanceFromPoint(p) <= inTol Then
                    aNear = True
                    Exit For
                End If
            Next
            If Not aNear Then Points.Add(p)
        Next
    End Sub

    Public Sub MirrorAboutAxis(ByVal inPlane As eMirrorPlaneTypes, ByVal inReverseOrder As Boolean)
        For i As Integer = 0 To Points.Count - 1
            Points(i) = Points(i).Mirrored(inPlane)
        Next
    End Sub

    Public Sub Scale(ByVal sx As Double, ByVal sy As Double, ByVal sz As Double)
        For i As Integer = 0 To Points.Count - 1
            Points(i) = Points(i).Scaled(sx, sy, sz)
        Next
    End Sub

    Public Sub Rotate(ByVal inAxis As eAxisDirections, ByVal inDegrees As Double)
        For i As Integer = 0 To Points.Count - 1
            Points(i) = Points(i).Rotated(inAxis, inDegrees)
        Next
    End Sub

    Public Sub Move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
        For i As Integer = 0 To Points.Count - 1
            Points(i) = Points(i).Scaled(1, 1, 1, dx, dy, dz)
        Next
    End Sub
End Class

''' <summary>A shell of the analysis model; Points is 1-based.</summary>
Public Class cSAPShell
    Public Name As String
    Public NumberPoints As Integer
    Public Points As sPoint3D()

    ''' <summary>Draws the shell as triangles and edge lines in a model named parent|name.</summary>
    Function UpdateDisplay(ByVal inDx As cGraphicsDX, ByVal inDxModels As cGraphicsModelCollection, ByVal inParentID As String, ByVal inDispSetting As cDisplaySettings) As Boolean
        ' Both arrays are 1-based: slot 0 stays empty.
        Dim tPts(NumberPoints) As sPoint3D
        For i As Integer = 1 To NumberPoints
            tPts(i) = Points(i)
        Next
        Dim tPoly As New cGMPolygon(Name, tPts, 0)
        Dim tTris As New cGMEntities
        Dim tTriangles() As cGMTriangle = tPoly.GetTriangles(True)
        For i As Integer = 1 To tTriangles.Length - 1
            tTris.Add(tTriangles(i))
        Next
        Dim tDiso As cObjDisplayOpt = inDispSetting.GetObjectDisplayProps(System.Drawing.Color.Gray, System.Drawing.Color.Red)
        Dim tMod As New cGraphicsModel(inParentID & "|" & Name, inDx.m_D3DDev)
        AddTrianglesToDXModelMesh(tMod, tTris, tDiso.FillColor.ToArgb, inDispSetting.UsePointColors, True)
        AddLinesToDXModel(tMod, tPoly.GetEdgeLines(), tDiso.LineColor.ToArgb, False, True)
        inDx.GraphicsObjects.Models.Add(tMod)
        Return True
    End Function
End Class

Public Class cSAPShells
    Inherits List(Of cSAPShell)
End Class

''' <summary>A cable between two points.</summary>
Public Class cSAPCable
    Public Name As String
    Public Pt1 As cSAPPoint, Pt2 As cSAPPoint

    ''' <summary>Draws the cable as a line in a model named parent|name.</summary>
    Function UpdateDisplay(ByVal inDx As cGraphicsDX, ByVal inDxModels As cGraphicsModelCollection, ByVal inParentID As String, ByVal inDispSetting As cDisplaySettings) As Boolean
        Dim tLins As New cGMEntities
        tLins.Add(New cGMLine(Pt1.X, Pt1.Y, Pt1.Z, Pt2.X, Pt2.Y, Pt2.Z, ""))
        Dim tDiso As cObjDisplayOpt = inDispSetting.GetObjectDisplayProps(System.Drawing.Color.Gray, System.Drawing.Color.Red)
        Dim tMod As New cGraphicsModel(inParentID & "|" & Name, inDx.m_D3DDev)
        AddLinesToDXModel(tMod, tLins, tDiso.LineColor.ToArgb, False, True)
        inDx.GraphicsObjects.Models.Add(tMod)
        Return True
    End Function
End Class

Public Class cSAPCables
    Inherits List(Of cSAPCable)
End Class

Public Class cSAPSolid
End Class

Public Class cSAPSolids
    Inherits List(Of cSAPSolid)
End Class

Public Class cSAPRestraint
End Class

Public Class cSAPRestraints
    Inherits List(Of cSAPRestraint)
End Class

Public Class cSAPGrids
End Class

Public Class cSAPGroup
End Class

''' <summary>Meshing options of the Get*ForSAP calls.</summary>
Public Structure sSAPMeshOptions
    Public MaxMeshSize As Double
End Structure
