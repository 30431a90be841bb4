' Converts geometric entities into the arrays that cGraphicsModel takes for DirectX drawing:
' indexed meshes, plain triangle lists, lines and texts. The arrays built here are filled from
' index 1 and leave slot 0 unused, and every triangle or line gets its own vertices instead of
' sharing them. The Mesh overloads fill their arrays inline and call Meshes.AddOneMesh. The
' AddTrianglesToDXModel and AddLinesToDXModel front ends fill arrays through AddTrinagleToArrays
' or AddLineToArrays, which advance a ByRef cursor K1, and then pass the filled count to buffer
' overloads that finish with RefreshBuffer.
Imports ZENLELIX.NAUtil.Gr3D
Imports ZENLELIX.ExtendedTemplates.DX
Friend Module mTemplatesMain

    Sub AddTriangleMeshToDXModel(ByVal inMod As cGraphicsModel, ByVal inMesh As sGMTriangleMesh, ByVal inClr As Integer, ByVal inUseMetalic As Boolean)
        Dim mNPts As Integer, mNTris As Integer
        Dim mTrisConect(,) As Integer = New Integer(0, 0) {}
        Dim mX() As Single = New Single(0) {}
        Dim mY() As Single = New Single(0) {}
        Dim mZ() As Single = New Single(0) {}
        Dim mNx() As Single = New Single(0) {}
        Dim mNy() As Single = New Single(0) {}
        Dim mNz() As Single = New Single(0) {}
        Dim mColr() As Integer = New Integer(0) {}

        ' mNPts and mNTris come back from these calls, and mNPts sizes the colour array below.
        inMesh.GetCords(mNPts, mX, mY, mZ)
        inMesh.GetFacets(mNTris, mTrisConect)
        inMesh.GetNormals(mNx, mNy, mNz)

        ' Colours fill indices 1 to mNPts to match the one-based points, so slot 0 stays zero.
        ReDim mColr(mNPts)
        Dim I As Integer
        For I = 1 To mNPts
            mColr(I) = inClr
        Next I

        inMod.Meshes.AddOneMesh(mNPts, mNTris, mTrisConect, mX, mY, mZ, mColr, mNx, mNy, mNz, 255, 255)
    End Sub
    Sub AddTrianglesToDXModelMesh(ByVal inMod As cGraphicsModel, ByVal tTris As cGMEntities, ByVal inClr As Integer, ByVal inUsePointColor As Boolean, ByVal inUseMetalic As Boolean)
        ' px divides every coordinate by CordFactor, while pn = 1 leaves the normals unscaled.
        Dim px As Double = 1 / CordFactor : Dim pn As Double = 1
        ' MeshTriangleCount is a running total across calls, and it is added to even when the list
        ' turns out to be empty.
        Dim nTri As Integer = tTris.Count : MeshTriangleCount += nTri
        If nTri <= 0 Then Exit Sub
        ' Vertices are not shared: two triangles give six points, with facet 1 = (1, 2, 3) and
        ' facet 2 = (4, 5, 6).
        Dim nPts As Integer = nTri * 3 : Dim nFacets As Integer = nTri
        ' VB array bounds are inclusive, so each array has an unused slot 0 and the facet table
        ' has an unused row 0 and column 0.
        Dim mFacets(nFacets, 3) As Integer
        Dim mX(nPts) As Single : Dim my(nPts) As Single : Dim mz(nPts) As Single
        Dim mNX(nPts) As Single : Dim mNy(nPts) As Single : Dim mNz(nPts) As Single
        Dim mClr(nPts) As Integer

        Dim I As Integer, K As Integer = 0
        For I = 1 To nFacets
            Dim tTri As cGMTriangle = tTris(I)

            K += 1 : mX(K) = tTri.Pt1.X * px : my(K) = tTri.Pt1.Y * px : mz(K) = tTri.Pt1.Z * px
            mNX(K) = tTri.N1.X * pn : mNy(K) = tTri.N1.Y * pn : mNz(K) = tTri.N1.Z * pn
            ' When point colours are off, every vertex gets inClr.
            If inUsePointColor = True Then mClr(K) = tTri.Pt1.Color Else mClr(K) = inClr
            mFacets(I, 1) = K

            K += 1 : mX(K) = tTri.Pt2.X * px : my(K) = tTri.Pt2.Y * px : mz(K) = tTri.Pt2.Z * px
            mClr(K) = tTri.Pt2.Color
            mNX(K) = tTri.N2.X * pn : mNy(K) = tTri.N2.Y * pn : mNz(K) = tTri.N2.Z * pn
            If inUsePointColor = True Then mClr(K) = tTri.Pt2.Color Else mClr(K) = inClr
            mFacets(I, 2) = K

            K += 1 : mX(K) = tTri.Pt3.X * px : my(K) = tTri.Pt3.Y * px : mz(K) = tTri.Pt3.Z * px
            mClr(K) = tTri.Pt2.Color
            mNX(K) = tTri.N3.X * pn : mNy(K) = tTri.N3.Y * pn : mNz(K) = tTri.N3.Z * pn
            If inUsePointColor = True Then mClr(K) = tTri.Pt3.Color Else mClr(K) = inClr
            mFacets(I, 3) = K
        Next I

        inMod.Meshes.AddOneMesh(nPts, nFacets, mFacets, mX, my, mz, mClr, mNX, mNy, mNz, 255, 255)
    End Sub
    ''' <summary>
    ''' Makes two passes using the same filter. The first counts the kept triangles so the arrays
    ''' can be sized exactly, and the second fills them. The two tests must stay identical, or K
    ''' will run past the arrays or leave facets unfilled.
    ''' </summary>
    Sub AddTrianglesToDXModelMesh(ByVal inMod As cGraphicsModel, ByVal tTris As cGMEntities, ByVal inParentID As String, ByVal inClr As Integer, ByVal inUsePointColor As Boolean, ByVal inUseMetalic As Boolean)
        Dim px As Double = 1 / CordFactor : Dim pn As Double = 1
        Dim nTri As Integer = tTris.Count
        If nTri <= 0 Then Exit Sub
        Dim numTri As Integer = 0
        Dim I As Integer
        For I = 1 To nTri
            Dim tTri As cGMTriangle = tTris(I)
            ' A triangle with a parent type is kept only when inParentID is found anywhere in it.
            ' A triangle with an empty parent type is always kept.
            If tTri.ParentType <> "" Then
                ' IndexOf does a substring match, so an ID of F1 also keeps triangles tagged F10,
                ' and an empty inParentID keeps every tagged triangle.
                If tTri.ParentType.IndexOf(inParentID) >= 0 Then numTri += 1
            Else
                numTri += 1
            End If
        Next I
        If numTri <= 0 Then Exit Sub

        Dim nPts As Integer = numTri * 3 : Dim nFacets As Integer = numTri
        Dim mFacets(nFacets, 3) As Integer
        Dim mX(nPts) As Single : Dim my(nPts) As Single : Dim mz(nPts) As Single
        Dim mNX(nPts) As Single : Dim mNy(nPts) As Single : Dim mNz(nPts) As Single
        Dim mClr(nPts) As Integer

        ' numInd is the facet row and K is the vertex slot; after the loop, numInd equals nFacets
        ' and K equals nPts.
        Dim K As Integer = 0 : Dim numInd As Integer = 0
        For I = 1 To nTri
            Dim tTri As cGMTriangle = tTris(I) : Dim uSe As Boolean = False
            If tTri.ParentType <> "" Then
                If tTri.ParentType.IndexOf(inParentID) >= 0 Then uSe = True Else uSe = False
            Else
                uSe = True
            End If
            If uSe = True Then
                numInd += 1
                K += 1 : mX(K) = tTri.Pt1.X * px : my(K) = tTri.Pt1.Y * px : mz(K) = tTri.Pt1.Z * px
                mNX(K) = tTri.N1.X * pn : mNy(K) = tTri.N1.Y * pn : mNz(K) = tTri.N1.Z * pn
                If inUsePointColor = True Then mClr(K) = tTri.Pt1.Color Else mClr(K) = inClr
                mFacets(numInd, 1) = K

                K += 1 : mX(K) = tTri.Pt2.X * px : my(K) = tTri.Pt2.Y * px : mz(K) = tTri.Pt2.Z * px
                mClr(K) = tTri.Pt2.Color
                mNX(K) = tTri.N2.X * pn : mNy(K) = tTri.N2.Y * pn : mNz(K) = tTri.N2.Z * pn
                If inUsePointColor = True Then mClr(K) = tTri.Pt2.Color Else mClr(K) = inClr
                mFacets(numInd, 2) = K

                K += 1 : mX(K) = tTri.Pt3.X * px : my(K) = tTri.Pt3.Y * px : mz(K) = tTri.Pt3.Z * px
                mClr(K) = tTri.Pt2.Color
                mNX(K) = tTri.N3.X * pn : mNy(K) = tTri.N3.Y * pn : mNz(K) = tTri.N3.Z * pn
                If inUsePointColor = True Then mClr(K) = tTri.Pt3.Color Else mClr(K) = inClr
                mFacets(numInd, 3) = K
            End If
        Next I

        inMod.Meshes.AddOneMesh(nPts, nFacets, mFacets, mX, my, mz, mClr, mNX, mNy, mNz, 255, 255)
    End Sub
    Sub AddTrianglesToDXModel(ByVal inMod As cGraphicsModel, ByVal tTris As cGMEntities, ByVal inClr As Integer, ByVal inUsePointColor As Boolean, ByVal inUseMetalic As Boolean)
        ' Four slots are reserved per triangle, but each one uses three, so the arrays always have
        ' room for every triangle.
        Dim nPts As Integer = tTris.Count * 4
        ' K1 is the next free slot. It starts at 1 and AddTrinagleToArrays advances it by 3, so
        ' after two triangles K1 is 7 and K1 - 1 = 6 vertices are passed on.
        Dim K1 As Integer = 1
        Dim tX(nPts) As Single : Dim ty(nPts) As Single : Dim tZ(nPts) As Single
        Dim tNX(nPts) As Single : Dim tNy(nPts) As Single : Dim tNz(nPts) As Single
        Dim tClr(nPts) As Integer

        Dim I As Integer
        For I = 1 To tTris.Count
            Dim tTri As cGMTriangle = tTris(I)
            AddTrinagleToArrays(tTri, inClr, K1, tClr, tX, ty, tZ, tNX, tNy, tNz, inUsePointColor)
        Next I
        AddTrianglesToDXModel(inMod, inUseMetalic, K1 - 1, tClr, tX, ty, tZ, tNX, tNy, tNz)
    End Sub
    ''' <summary>
    ''' Unlike the Mesh overload, this one skips any triangle whose ParentType is empty. If nothing
    ''' matches, K1 stays at 1 and the model is left untouched.
    ''' </summary>
    Sub AddTrianglesToDXModel(ByVal inMod As cGraphicsModel, ByVal tTris As cGMEntities, ByVal inParentID As String, ByVal inClr As Integer, ByVal inUsePointColor As Boolean, ByVal inUseMetalic As Boolean)
        Dim nPts As Integer = tTris.Count * 4
        Dim K1 As Integer = 1
        Dim tX(nPts) As Single : Dim ty(nPts) As Single : Dim tZ(nPts) As Single
        Dim tNX(nPts) As Single : Dim tNy(nPts) As Single : Dim tNz(nPts) As Single
        Dim tClr(nPts) As Integer

        Dim I As Integer
        For I = 1 To tTris.Count
            Dim tTri As cGMTriangle = tTris(I)
            If tTri.ParentType <> "" Then
                If tTri.ParentType.IndexOf(inParentID) >= 0 Then
                    AddTrinagleToArrays(tTri, inClr, K1, tClr, tX, ty, tZ, tNX, tNy, tNz, inUsePointColor)
                End If
            End If
        Next I
        If K1 > 1 Then AddTrianglesToDXModel(inMod, inUseMetalic, K1 - 1, tClr, tX, ty, tZ, tNX, tNy, tNz)
    End Sub
    ''' <summary>
    ''' inCount is the number of vertices, three per triangle, read from index 1. RefreshBuffer is
    ''' called after the data and the metallic flag are set.
    ''' </summary>
    Sub AddTrianglesToDXModel(ByVal inMod As cGraphicsModel, ByVal inUseMetalic As Boolean, ByVal inCount As Integer, ByRef tClr() As Integer, ByRef tX() As Single, ByRef ty() As Single, ByRef tz() As Single, ByRef tNX() As Single, ByRef tNy() As Single, ByRef tNz() As Single)
        inMod.Triangles.AddTriangles(inCount, tX, ty, tz, tNX, tNy, tNz, tClr)
        inMod.Triangles.UseTextureMetalicEfect = inUseMetalic
        inMod.Triangles.RefreshBuffer()
    End Sub
    ''' <summary>
    ''' Works like the overload above, but it also loads inTexImage and turns texturing on before
    ''' refreshing the buffer.
    ''' </summary>
    Sub AddTrianglesToDXModel(ByVal inMod As cGraphicsModel, ByVal inUseMetalic As Boolean, ByVal inTexImage As System.Drawing.Bitmap, ByVal inCount As Integer, ByRef tClr() As Integer, ByRef tX() As Single, ByRef ty() As Single, ByRef tz() As Single, ByRef tNX() As Single, ByRef tNy() As Single, ByRef tNz() As Single)
        inMod.Triangles.AddTriangles(inCount, tX, ty, tz, tNX, tNy, tNz, tClr)
        inMod.Triangles.UseTextureMetalicEfect = inUseMetalic
        inMod.Triangles.LoadTexture(inTexImage, 1.0#)
        inMod.Triangles.UseTexture = True
        inMod.Triangles.RefreshBuffer()
    End Sub
    Sub AddLinesToDXModel(ByVal inMod As cGraphicsModel, ByVal inLins As cGMEntities, ByVal inClr As Integer, ByVal inUsePointColor As Boolean, ByVal inUseMetalic As Boolean)
        ' Each line adds two vertices, so K1 ends at 2n + 1 and 2n points are passed on.
        Dim nPts As Integer = inLins.Count * 2
        Dim K1 As Integer = 1
        Dim tX(nPts) As Single : Dim ty(nPts) As Single : Dim tZ(nPts) As Single
        Dim tNX(nPts) As Single : Dim tNy(nPts) As Single : Dim tNz(nPts) As Single
        Dim tClr(nPts) As Integer

        Dim I As Integer
        For I = 1 To inLins.Count
            Dim tl As cGMLine = inLins(I)
            AddLineToArrays(tl, inClr, K1, tClr, tX, ty, tZ)
        Next I
        AddLinesToDXModel(inMod, True, K1 - 1, tClr, tX, ty, tZ)
    End Sub
    ''' <summary>
    ''' The arrays hold segment ends in consecutive pairs starting at index 1, in the order
    ''' AddLineToArrays writes them.
    ''' </summary>
    Sub AddLinesToDXModel(ByVal inMod As cGraphicsModel, ByVal inUseMetalic As Boolean, ByVal inCount As Integer, ByRef tClr() As Integer, ByRef tX() As Single, ByRef ty() As Single, ByRef tz() As Single)
        inMod.Lines.AddLines(inCount, tX, ty, tz, tClr)
        inMod.Lines.RefreshBuffer()
    End Sub
    Sub AddTextsToDXModel(ByVal inMod As cGraphicsModel, ByVal inUseMetalic As Boolean, ByVal inCount As Integer, ByVal inTxt() As String, ByVal inSize() As Single, ByVal inAng() As Single, ByRef tClr() As Integer, ByRef tX1() As Single, ByRef tY1() As Single, ByRef tZ1() As Single, ByRef tX2() As Single, ByRef tY2() As Single, ByRef tZ2() As Single)
        Dim I As Integer
        For I = 1 To inCount
            inMod.Texts.AddOneText(inTxt(I), tX1(I), tY1(I), tZ1(I), tX2(I), tY2(I), tZ2(I), inSize(I), tClr(I), inAng(I), 0, 0, 0, 0)
        Next I
    End Sub

    ''' <summary>
    ''' Writes the three corners at K1, K1 + 1 and K1 + 2, so the arrays need at least K1 + 3
    ''' elements. Coordinates are copied without CordFactor scaling, and normals are narrowed to
    ''' Single through sVector3.
    ''' </summary>
    Sub AddTrinagleToArrays(ByVal tTri As cGMTriangle, ByVal inColor As Integer, ByRef K1 As Integer, ByRef tClr() As Integer, ByRef tX() As Single, ByRef ty() As Single, ByRef tz() As Single, ByRef tNX() As Single, ByRef tNy() As Single, ByRef tNz() As Single, Optional ByVal inUsePointColor As Boolean = False)
        tX(K1) = tTri.Pt1.X : ty(K1) = tTri.Pt1.Y : tz(K1) = tTri.Pt1.Z
        tX(K1 + 1) = tTri.Pt2.X : ty(K1 + 1) = tTri.Pt2.Y : tz(K1 + 1) = tTri.Pt2.Z
        tX(K1 + 2) = tTri.Pt3.X : ty(K1 + 2) = tTri.Pt3.Y : tz(K1 + 2) = tTri.Pt3.Z
        If inUsePointColor = True Then
            tClr(K1) = tTri.Pt1.Color
            tClr(K1 + 1) = tTri.Pt2.Color
            tClr(K1 + 2) = tTri.Pt3.Color
        Else
            tClr(K1) = inColor
            tClr(K1 + 1) = inColor
            tClr(K1 + 2) = inColor
        End If

        Dim N1 As New sVector3(CSng(tTri.N1.X), CSng(tTri.N1.Y), CSng(tTri.N1.Z))
        Dim N2 As New sVector3(CSng(tTri.N2.X), CSng(tTri.N2.Y), CSng(tTri.N2.Z))
        Dim N3 As New sVector3(CSng(tTri.N3.X), CSng(tTri.N3.Y), CSng(tTri.N3.Z))
        tNX(K1) = N1.X : tNy(K1) = N1.Y : tNz(K1) = N1.Z
        tNX(K1 + 1) = N2.X : tNy(K1 + 1) = N2.Y : tNz(K1 + 1) = N2.Z
        tNX(K1 + 2) = N3.X : tNy(K1 + 2) = N3.Y : tNz(K1 + 2) = N3.Z

        ' Advancing the shared ByRef cursor here is what lets callers use K1 - 1 as the vertex
        ' count.
        K1 += 3
    End Sub
    Sub AddLineToArrays(ByVal tLine As cGMLine, ByVal inColor As Integer, ByRef K1 As Integer, ByRef tClr() As Integer, ByRef tX() As Single, ByRef ty() As Single, ByRef tz() As Single)
        ' Both endpoints are divided by CordFactor, as in the Mesh paths, and both take inColor.
        Dim px As Double = 1 / CordFactor
        tX(K1) = tLine.Pt1.X * px : ty(K1) = tLine.Pt1.Y * px : tz(K1) = tLine.Pt1.Z * px
        tX(K1 + 1) = tLine.Pt2.X * px : ty(K1 + 1) = tLine.Pt2.Y * px : tz(K1 + 1) = tLine.Pt2.Z * px
        tClr(K1) = inColor : tClr(K1 + 1) = inColor
        K1 += 2
    End Sub
End Module
