' Converts Gr3D geometry entities (triangle meshes, loose triangles, lines and texts) into the
' flat 1-based coordinate, normal and color arrays taken by a DirectX graphics model's Meshes,
' Triangles, Lines and Texts collections, then hands the arrays over. The entity-level routines
' walk a cGMEntities collection, cast each item, optionally filter it by a parent identifier, and
' fill arrays through AddTrinagleToArrays or AddLineToArrays. Those helpers share a ByRef write
' index that they advance past each item. The filled count then goes to array-level overloads,
' which add the data and call RefreshBuffer. The line, text and filtered-mesh paths divide
' coordinates by xApp.CordFactor, while AddTrinagleToArrays copies coordinates unscaled.
Option Compare Text
Option Explicit On
Option Strict On
Imports ZENLELIX.NAUtil
Imports ZENLELIX.NAUtil.Gr3D
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Drawing

''' <summary>
''' Every member is Shared and no fields exist, so callers use the routines without creating an
''' instance.
''' </summary>
Public Class xGraphicsSupport


  ''' <summary>
  ''' Copies vertices, facets and normals out of a prepared triangle mesh and adds them to the model
  ''' as one mesh in a single color.
  ''' </summary>
  Public Shared Sub AddTriangleMeshToDXModel(ByVal inMod As ExtendedTemplates.DX.cGraphicsModel, _
                    ByVal inMesh As NAUtil.Gr3D.sGMTriangleMesh, _
                    ByVal inClr As Integer, _
                    ByVal inUseMetalic As Boolean)
    '======================================================
    Dim Vc As Integer, Fc As Integer
    Dim Fv(0, 0) As Integer
    Dim px(0) As Single, py(0) As Single, pz(0) As Single
    Dim nx(0) As Single, ny(0) As Single, nz(0) As Single
    Dim pClr(0) As Integer

    ' Vc receives the vertex count, which sizes the color array below.
    inMesh.GetCords(Vc, px, py, pz)
    inMesh.GetFacets(Fc, Fv)
    inMesh.GetNormals(nx, ny, nz)

    ' Slot 0 stays unused; slots 1 to Vc each get inClr, so the mesh is drawn in one color.
    ReDim pClr(Vc)
    For N As Integer = 1 To Vc
      pClr(N) = inClr
    Next
    inMod.Meshes.AddOneMesh(Vc, Fc, Fv, px, py, pz, pClr, nx, ny, nz, inClr)


  End Sub

  ''' <summary>
  ''' Hands the whole collection to the model's own mesh builder, so no filtering, scaling or array
  ''' building happens here.
  ''' </summary>
  Public Shared Sub AddTrianglesToDXModelMesh(ByVal inMod As ExtendedTemplates.DX.cGraphicsModel, _
                    ByVal tTris As NAUtil.Gr3D.cGMEntities, _
                    ByVal inClr As Integer, _
                    ByVal inUsePointColor As Boolean, _
                    ByVal inUseMetalic As Boolean)
    '============================================
    inMod.Meshes.AddOneMesh(tTris, inClr, inUsePointColor, inUseMetalic, 255)


  End Sub

  ''' <summary>
  ''' Works in two passes: the first counts the triangles that pass the parent filter, the second
  ''' fills arrays sized to exactly that count.
  ''' </summary>
  Public Shared Sub AddTrianglesToDXModelMesh(ByVal inMod As ExtendedTemplates.DX.cGraphicsModel, _
       ByVal tTris As NAUtil.Gr3D.cGMEntities, _
       ByVal inParentID As String, _
       ByVal inClr As Integer, _
       ByVal inUsePointColor As Boolean, _
       ByVal inUseMetalic As Boolean)
    '============================================
    Dim tFactor As Double = 1 / xApp.CordFactor
    ' Normals are multiplied by 1, so they pass through unchanged while coordinates are scaled.
    Dim tnFactor As Double = 1

    Dim tC As Integer = tTris.Count
    Dim TCT As Integer = 0
    Dim tTri As cGMTriangle

    ' An empty collection adds nothing to the model.
    If tC > 0 Then
      'Get the tri Count
      For N As Integer = 1 To tC
        tTri = CType(tTris.Item(N), cGMTriangle)
        ' A triangle with no ParentType is always kept; otherwise its ParentType must contain
        ' inParentID as a substring, so an ID of "A1" also matches "A12".
        If tTri.ParentType <> "" Then
          If tTri.ParentType.IndexOf(inParentID) >= 0 Then TCT += 1
        Else
          TCT += 1
        End If
      Next N

      If TCT > 0 Then
        ' Each kept triangle gets three vertices of its own with no sharing, e.g. 4 kept triangles
        ' give 12 vertices and 4 facet rows.
        Dim tVC As Integer = TCT * 3
        ' Row 0 and column 0 stay unused; facet rows 1 to TCT each hold three 1-based vertex
        ' indices.
        Dim pFV(TCT, 3) As Integer
        Dim tX(tVC) As Single, ty(tVC) As Single, tZ(tVC) As Single
        Dim tNX(tVC) As Single, tNy(tVC) As Single, tNz(tVC) As Single
        Dim tClr(tVC) As Integer
        Dim ttvC As Integer = 0
        Dim ttFC As Integer = 0
        For N As Integer = 1 To tC
          tTri = CType(tTris.Item(N), cGMTriangle)
          ' This test must match the counting pass exactly, or the writes below would not fit the
          ' arrays sized from TCT.
          Dim KeepTri As Boolean = False
          If tTri.ParentType <> "" Then
            If tTri.ParentType.IndexOf(inParentID) >= 0 Then KeepTri = True
          Else
            KeepTri = True
          End If
          If KeepTri Then
            ' Facet ttFC refers to vertices 3*ttFC-2 to 3*ttFC, e.g. the second kept triangle uses
            ' vertices 4, 5 and 6.
            ttFC += 1
            ttvC += 1
            tX(ttvC) = CSng(tTri.Pt1.X * tFactor)
            ty(ttvC) = CSng(tTri.Pt1.Y * tFactor)
            tZ(ttvC) = CSng(tTri.Pt1.Z * tFactor)
            tNX(ttvC) = CSng(tTri.N1.X * tnFactor)
            tNy(ttvC) = CSng(tTri.N1.Y * tnFactor)
            tNz(ttvC) = CSng(tTri.N1.Z * tnFactor)
            ' With point colors each vertex takes its own point's color; otherwise the whole
            ' triangle takes inClr.
            If inUsePointColor Then
              tClr(ttvC) = tTri.Pt1.Color
            Else
              tClr(ttvC) = inClr
            End If
            pFV(ttFC, 1) = ttvC

            ttvC += 1
            tX(ttvC) = CSng(tTri.Pt2.X * tFactor)
            ty(ttvC) = CSng(tTri.Pt2.Y * tFactor)
            tZ(ttvC) = CSng(tTri.Pt2.Z * tFactor)
            tClr(ttvC) = tTri.Pt2.Color
            tNX(ttvC) = CSng(tTri.N2.X * tnFactor)
            tNy(ttvC) = CSng(tTri.N2.Y * tnFactor)
            tNz(ttvC) = CSng(tTri.N2.Z * tnFactor)
            If inUsePointColor Then
              tClr(ttvC) = tTri.Pt2.Color
            Else
              tClr(ttvC) = inClr
            End If
            pFV(ttFC, 2) = ttvC

            ttvC += 1
            tX(ttvC) = CSng(tTri.Pt3.X * tFactor)
            ty(ttvC) = CSng(tTri.Pt3.Y * tFactor)
            tZ(ttvC) = CSng(tTri.Pt3.Z * tFactor)
            tClr(ttvC) = tTri.Pt2.Color
            tNX(ttvC) = CSng(tTri.N3.X * tnFactor)
            tNy(ttvC) = CSng(tTri.N3.Y * tnFactor)
            tNz(ttvC) = CSng(tTri.N3.Z * tnFactor)
            If inUsePointColor Then
              tClr(ttvC) = tTri.Pt3.Color
            Else
              tClr(ttvC) = inClr
            End If
            pFV(ttFC, 3) = ttvC
          End If
        Next N

        ' The vertex and facet counts come from the counting pass and equal the slots filled by
        ' the loop.
        inMod.Meshes.AddOneMesh(tVC, TCT, pFV, tX, ty, tZ, tClr, tNX, tNy, tNz, 255, 255)
      End If

    End If

  End Sub

  ''' <summary>
  ''' Sends every triangle in the collection, without filtering, to the model's triangle list.
  ''' </summary>
  Public Shared Sub AddTrianglesToDXModel(ByVal inMod As ExtendedTemplates.DX.cGraphicsModel, _
                     ByVal tTris As NAUtil.Gr3D.cGMEntities, _
                     ByVal inClr As Integer, _
                     ByVal inUsePointColor As Boolean, _
                     ByVal inUseMetalic As Boolean)
    '============================================
    Dim tVC As Integer = tTris.Count * 4
    ' K1 is the next free 1-based slot and is advanced by AddTrinagleToArrays.
    Dim K1 As Integer = 1
    Dim tX(tVC) As Single, ty(tVC) As Single, tZ(tVC) As Single
    Dim TNX(tVC) As Single, Tny(tVC) As Single, Tnz(tVC) As Single
    Dim tClr(tVC) As Integer
    Dim tTri As cGMTriangle

    For N As Integer = 1 To tTris.Count
      tTri = CType(tTris.Item(N), cGMTriangle)
      AddTrinagleToArrays(tTri, inClr, K1, tClr, tX, ty, tZ, TNX, Tny, Tnz, inUsePointColor)
    Next

    ' K1 - 1 is the number of vertex slots filled, e.g. 5 triangles end with K1 = 16 and pass 15.
    AddTrianglesToDXModel(inMod, inUseMetalic, K1 - 1, tClr, tX, ty, tZ, TNX, Tny, Tnz)

  End Sub

  ''' <summary>
  ''' Filtered variant of the routine above; unlike AddTrianglesToDXModelMesh, a triangle with an
  ''' empty ParentType is skipped here.
  ''' </summary>
  Public Shared Sub AddTrianglesToDXModel(ByVal inMod As ExtendedTemplates.DX.cGraphicsModel, _
                 ByVal tTris As NAUtil.Gr3D.cGMEntities, _
                 ByVal inParentID As String, _
                 ByVal inClr As Integer, _
                 ByVal inUsePointColor As Boolean, _
                 ByVal inUseMetalic As Boolean)
    '============================================
    Dim tVC As Integer = tTris.Count * 4
    Dim K1 As Integer = 1
    Dim tX(tVC) As Single, ty(tVC) As Single, tZ(tVC) As Single
    Dim TNX(tVC) As Single, Tny(tVC) As Single, Tnz(tVC) As Single
    Dim tClr(tVC) As Integer
    Dim tTri As cGMTriangle

    For N As Integer = 1 To tTris.Count
      tTri = CType(tTris.Item(N), cGMTriangle)
      If tTri.ParentType <> "" Then
        If tTri.ParentType.IndexOf(inParentID) >= 0 Then
          AddTrinagleToArrays(tTri, inClr, K1, tClr, tX, ty, tZ, TNX, Tny, Tnz, inUsePointColor)
        End If
      End If
    Next

    ' When no triangle matched, K1 is still 1, so nothing is sent to the model.
    If K1 > 1 Then AddTrianglesToDXModel(inMod, inUseMetalic, K1 - 1, tClr, tX, ty, tZ, TNX, Tny, Tnz)

  End Sub

  ''' <summary>
  ''' Adds filled vertex arrays to the model's triangle list, sets the metallic flag, and rebuilds
  ''' the buffer once everything is in place.
  ''' </summary>
  Public Shared Sub AddTrianglesToDXModel(ByVal inMod As ExtendedTemplates.DX.cGraphicsModel, _
                 ByVal inUseMetalic As Boolean, _
                 ByVal inCount As Integer, _
                  ByRef tClr() As Integer, _
                 ByRef tX() As Single, _
                 ByRef ty() As Single, _
                 ByRef tz() As Single, _
                 ByRef tNX() As Single, _
                 ByRef tNy() As Single, _
                 ByRef tNz() As Single)
    '============================================
    inMod.Triangles.AddTriangles(inCount, tX, ty, tz, tNX, tNy, tNz, tClr)
    inMod.Triangles.UseTextureMetalicEfect = inUseMetalic
    inMod.Triangles.RefreshBuffer()


  End Sub

  ''' <summary>
  ''' Same as the overload above, but also loads the bitmap as a texture and switches texturing on
  ''' before the buffer is rebuilt.
  ''' </summary>
  Public Shared Sub AddTrianglesToDXModel(ByVal inMod As ExtendedTemplates.DX.cGraphicsModel, _
                   ByVal inUseMetalic As Boolean, _
                   ByVal inTexImage As Bitmap, _
                   ByVal inCount As Integer, _
                    ByRef tClr() As Integer, _
                   ByRef tX() As Single, _
                   ByRef ty() As Single, _
                   ByRef tz() As Single, _
                   ByRef tNX() As Single, _
                   ByRef tNy() As Single, _
                   ByRef tNz() As Single)
    '============================================
    inMod.Triangles.AddTriangles(inCount, tX, ty, tz, tNX, tNy, tNz, tClr)
    inMod.Triangles.UseTextureMetalicEfect = inUseMetalic
    inMod.Triangles.LoadTexture(inTexImage, 1)
    inMod.Triangles.UseTexture = True
    inMod.Triangles.RefreshBuffer()


  End Sub

  ''' <summary>
  ''' Builds two vertices per line, colored inClr unless point colors are requested, and sends them
  ''' to the model's line list.
  ''' </summary>
  Public Shared Sub AddLinesToDXModel(ByVal inMod As ExtendedTemplates.DX.cGraphicsModel, _
                                ByVal inLins As NAUtil.Gr3D.cGMEntities, _
                                ByVal inClr As Integer, _
                                  ByVal inUsePointColor As Boolean, _
                                 ByVal inUseMetalic As Boolean)
    '==============================================
    Dim tVC As Integer = inLins.Count * 2
    Dim K1 As Integer = 1
    Dim tX(tVC) As Single, ty(tVC) As Single, tZ(tVC) As Single
    Dim TNX(tVC) As Single, Tny(tVC) As Single, Tnz(tVC) As Single
    Dim tClr(tVC) As Integer
    Dim tlin As cGMLine

    For N As Integer = 1 To inLins.Count
      tlin = DirectCast(inLins.Item(N), cGMLine)
      AddLineToArrays(tlin, inClr, K1, tClr, tX, ty, tZ)
      If inUsePointColor Then
        ' Line N occupies slots 2N-1 and 2N because K1 starts at 1 and advances by 2, e.g. the
        ' third line fills slots 5 and 6.
        tClr(2 * N - 1) = tlin.Pt1.Color
        tClr(2 * N) = tlin.Pt2.Color
      End If
    Next
    AddLinesToDXModel(inMod, True, K1 - 1, tClr, tX, ty, tZ)

  End Sub

  ''' <summary>
  ''' Same as the overload above, except that each line's own Color is the default instead of a
  ''' single caller-supplied color.
  ''' </summary>
  Public Shared Sub AddLinesToDXModel(ByVal inMod As ExtendedTemplates.DX.cGraphicsModel, _
                                ByVal inLins As NAUtil.Gr3D.cGMEntities, _
                                ByVal inUsePointColor As Boolean, _
                               ByVal inUseMetalic As Boolean)
    '==============================================
    Dim tVC As Integer = inLins.Count * 2
    Dim K1 As Integer = 1
    Dim tX(tVC) As Single, ty(tVC) As Single, tZ(tVC) As Single
    Dim TNX(tVC) As Single, Tny(tVC) As Single, Tnz(tVC) As Single
    Dim tClr(tVC) As Integer
    Dim tlin As cGMLine

    For N As Integer = 1 To inLins.Count
      tlin = DirectCast(inLins.Item(N), cGMLine)
      AddLineToArrays(tlin, tlin.Color, K1, tClr, tX, ty, tZ)
      If inUsePointColor Then
        tClr(2 * N - 1) = tlin.Pt1.Color
        tClr(2 * N) = tlin.Pt2.Color
      End If
    Next
    AddLinesToDXModel(inMod, True, K1 - 1, tClr, tX, ty, tZ)

  End Sub


  ''' <summary>
  ''' Adds filled line-vertex arrays to the model's line list and rebuilds the buffer after the data
  ''' is added.
  ''' </summary>
  Public Shared Sub AddLinesToDXModel(ByVal inMod As ExtendedTemplates.DX.cGraphicsModel, _
                                 ByVal inUseMetalic As Boolean, _
                                   ByVal inCount As Integer, _
                               ByRef tClr() As Integer, _
                               ByRef tX() As Single, _
                               ByRef ty() As Single, _
                               ByRef tz() As Single)
    '============================================
    inMod.Lines.AddLines(inCount, tX, ty, tz, tClr)
    inMod.Lines.RefreshBuffer()

  End Sub

  ''' <summary>
  ''' Writes one triangle into slots K1 to K1+2 of every array, so the arrays must reach at least
  ''' index K1+2.
  ''' </summary>
  Public Shared Sub AddTrinagleToArrays(ByVal tTri As NAUtil.Gr3D.cGMTriangle, _
                                          ByVal inColor As Integer, _
                                         ByRef K1 As Integer, _
                               ByRef tClr() As Integer, _
                               ByRef tX() As Single, _
                               ByRef ty() As Single, _
                               ByRef tz() As Single, _
                                ByRef tNX() As Single, _
                               ByRef tNy() As Single, _
                               ByRef tNz() As Single, _
                                 Optional ByVal inUsePointColor As Boolean = False)
    '============================================
    tX(K1) = CSng(tTri.Pt1.X)
    ty(K1) = CSng(tTri.Pt1.Y)
    tz(K1) = CSng(tTri.Pt1.Z)
    tX(K1 + 1) = CSng(tTri.Pt2.X)
    ty(K1 + 1) = CSng(tTri.Pt2.Y)
    tz(K1 + 1) = CSng(tTri.Pt2.Z)
    tX(K1 + 2) = CSng(tTri.Pt3.X)
    ty(K1 + 2) = CSng(tTri.Pt3.Y)
    tz(K1 + 2) = CSng(tTri.Pt3.Z)

    ' Point colors come from each vertex; otherwise all three vertices share inColor.
    If inUsePointColor Then
      tClr(K1) = tTri.Pt1.Color
      tClr(K1 + 1) = tTri.Pt2.Color
      tClr(K1 + 2) = tTri.Pt3.Color

    Else
      tClr(K1) = inColor
      tClr(K1 + 1) = inColor
      tClr(K1 + 2) = inColor
    End If

    ' Normals are only converted to Single here and are not renormalized.
    Dim V1 As New Vector3(CSng(tTri.N1.X), CSng(tTri.N1.Y), CSng(tTri.N1.Z))
    Dim V2 As New Vector3(CSng(tTri.N2.X), CSng(tTri.N2.Y), CSng(tTri.N2.Z))
    Dim V3 As New Vector3(CSng(tTri.N3.X), CSng(tTri.N3.Y), CSng(tTri.N3.Z))

    tNX(K1) = V1.X
    tNy(K1) = V1.Y
    tNz(K1) = V1.Z
    tNX(K1 + 1) = V2.X
    tNy(K1 + 1) = V2.Y
    tNz(K1 + 1) = V2.Z
    tNX(K1 + 2) = V3.X
    tNy(K1 + 2) = V3.Y
    tNz(K1 + 2) = V3.Z


    ' K1 is ByRef, so the caller's next triangle starts right after this one.
    K1 = K1 + 3

  End Sub

  ''' <summary>
  ''' Writes one line's two scaled endpoints and a shared color into slots K1 and K1+1.
  ''' </summary>
  Public Shared Sub AddLineToArrays(ByVal tLine As NAUtil.Gr3D.cGMLine, _
                                         ByVal inColor As Integer, _
                                        ByRef K1 As Integer, _
                              ByRef tClr() As Integer, _
                              ByRef tX() As Single, _
                              ByRef ty() As Single, _
                              ByRef tz() As Single)
    '============================================
    Dim tFactor As Double = 1 / xApp.CordFactor
    tX(K1) = CSng(tLine.Pt1.X * tFactor)
    ty(K1) = CSng(tLine.Pt1.Y * tFactor)
    tz(K1) = CSng(tLine.Pt1.Z * tFactor)
    tX(K1 + 1) = CSng(tLine.Pt2.X * tFactor)
    ty(K1 + 1) = CSng(tLine.Pt2.Y * tFactor)
    tz(K1 + 1) = CSng(tLine.Pt2.Z * tFactor)
    tClr(K1) = inColor
    tClr(K1 + 1) = inColor
    ' Moves the caller's write index past both endpoints.
    K1 = K1 + 2

  End Sub

  ''' <summary>
  ''' Reads every array from index 1 to inCount, so each array needs at least inCount+1 elements and
  ''' index 0 is ignored.
  ''' </summary>
  Public Shared Sub AddTextsToDXModel(ByVal inMod As ExtendedTemplates.DX.cGraphicsModel, _
                               ByVal inUseMetalic As Boolean, _
                               ByVal inCount As Integer, _
                               ByVal inTxt() As String, _
                             ByVal inSize() As Single, _
                             ByVal inAng() As Single, _
                               ByRef tClr() As Integer, _
                               ByRef tX1() As Single, _
                               ByRef tY1() As Single, _
                               ByRef tZ1() As Single, _
                               ByRef tX2() As Single, _
                               ByRef tY2() As Single, _
                               ByRef tZ2() As Single)
    '============================================

    For N As Integer = 1 To inCount
      ' The angle array fills the same argument position that the entity overload fills with each
      ' text's Align value.
      inMod.Texts.AddOneText(inTxt(N), tX1(N), tY1(N), tZ1(N), _
                          tX2(N), tY2(N), tZ2(N), inSize(N), tClr(N), inAng(N), 0, 0, 0, 0)
    Next N


  End Sub

  ''' <summary>
  ''' Adds each text entity with its caption, scaled anchor points, size, color and alignment.
  ''' </summary>
  Public Shared Sub AddTextsToDXModel(ByVal inMod As ExtendedTemplates.DX.cGraphicsModel, _
                                ByVal inTxts As NAUtil.Gr3D.cGMEntities)
    '==============================================
    Dim tFactor As Double = 1 / xApp.CordFactor
    Dim tTxt As cGMText

    For N As Integer = 1 To inTxts.Count
      ' DirectCast throws InvalidCastException if an item is not a cGMText.
      tTxt = DirectCast(inTxts.Item(N), cGMText)
      ' Pt1 and Pt2 are scaled to display units as they are read, leaving the texts unchanged.
      inMod.Texts.AddOneText(tTxt.Caption, CSng(tTxt.Pt1.X * tFactor), CSng(tTxt.Pt1.Y * tFactor), CSng(tTxt.Pt1.Z * tFactor), _
      CSng(tTxt.Pt2.X * tFactor), CSng(tTxt.Pt2.Y * tFactor), CSng(tTxt.Pt2.Z * tFactor), tTxt.Size, tTxt.Color, tTxt.Align, 0, 0, 0, 0)
    Next

  End Sub


End Class
