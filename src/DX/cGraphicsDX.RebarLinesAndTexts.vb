' Turns the rebar and tendon meshes into Direct3D vertex buffers, draws dashed selection outlines
' and filled screen-space polygons, and writes text and symbols through a shared sprite and fonts.
' The load routines ask each Rebar or Tendon object for a triangle mesh through
' CreateTrianguleMesh and copy it into one managed buffer per element. They also rebuild the
' shared vbLine buffer from the poly-point list, so whichever load routine runs last decides what
' vbLine holds. PrepareSelectedLines projects each selected model line to the screen and hands it
' to DottedLine, which appends dash vertices to vbCubeSelection. The text methods change
' TSprite.Transform for one draw and put back the saved transform afterwards, so later sprite
' drawing is not left rotated.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZENLELIX.ZENLELIXCommon
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Namespace DX
Partial Public Class cGraphicsDX

#Region "Methods"
    'Method to geometry of reinforcement rebars
    Private Sub LoadGeometryRebarTriangles()
        ' Each buffer uses one-based indexing: slot 0 is allocated but never written, and triangle
        ' i of a mesh fills slots 3i-2 to 3i. DxShowRebarTexture picks between colour-lit vertices
        ' and textured vertices. NumberRebarTriangles(e) keeps the triangle count for each
        ' element.
        Dim n, col As Integer
        Dim X(), Y(), z() As Double
        Dim nx() As Double = {}
        Dim ny() As Double = {}
        Dim nz() As Double = {}
        Dim Mval(,) As Integer
        Dim VtxRebarTexture() As CustomVertex.PositionNormalTextured
        Dim VtxRebarColoredLight() As CustomVertex.PositionNormalColored
        Dim dx, dy, dz, uv As Double
        Dim uH2, uW2, UH23, uW23, uH20, uW20 As Double
        Dim nn, ntmp As Integer

        UBound(Rebar)
        Try
            ' One buffer slot per rebar; element 0 is skipped because the loop starts at 1.
            ReDim vbRebarTriangle(UBound(Rebar))

            For e = 1 To UBound(Rebar)
                ReDim X(0)
                ReDim Y(0)
                ReDim z(0)
                ReDim Mval(0, 0)
                If e = 117 Then
                    e = e
                End If
                ' Fills the vertex coordinate and normal arrays by reference, sets ntmp to the
                ' triangle count, and sets Mval(t, k) to the vertex index of corner k (1 to 3) of
                ' triangle t.
                Rebar(e).CreateTrianguleMesh(n, X, Y, z, nx, ny, nz, ntmp, Mval)

                If Not DxShowRebarTexture Then

                    ' Sized ntmp*3+1 so the one-based vertex indices up to 3*ntmp fit.
                    vbRebarTriangle(e) = New VertexBuffer(GetType(CustomVertex.PositionNormalColored), ntmp * 3 + 1, m_D3DDev, 0, VertexFormats.Diffuse Or VertexFormats.Normal Or VertexFormats.Position, Pool.Managed)

                    'lock the vertex buffer
                    VtxRebarColoredLight = CType(vbRebarTriangle(e).Lock(0, 0), CustomVertex.PositionNormalColored())

                    col = Rebar(e).clr

                    For i = 1 To ntmp

                        ' Each corner is looked up through Mval, so a vertex shared by several
                        ' triangles is copied once per triangle. All three corners get the element
                        ' colour.
                        VtxRebarColoredLight((i - 1) * 3 + 1) = New CustomVertex.PositionNormalColored(X(Mval(i, 1)), Y(Mval(i, 1)), z(Mval(i, 1)), nx(Mval(i, 1)), ny(Mval(i, 1)), nz(Mval(i, 1)), col)
                        VtxRebarColoredLight((i - 1) * 3 + 2) = New CustomVertex.PositionNormalColored(X(Mval(i, 2)), Y(Mval(i, 2)), z(Mval(i, 2)), nx(Mval(i, 2)), ny(Mval(i, 2)), nz(Mval(i, 2)), col)
                        VtxRebarColoredLight((i - 1) * 3 + 3) = New CustomVertex.PositionNormalColored(X(Mval(i, 3)), Y(Mval(i, 3)), z(Mval(i, 3)), nx(Mval(i, 3)), ny(Mval(i, 3)), nz(Mval(i, 3)), col)

                    Next
                    NumberRebarTriangles(e) = ntmp
                    vbRebarTriangle(e).Unlock()

                Else

                    vbRebarTriangle(e) = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), ntmp * 3 + 1, m_D3DDev, 0, VertexFormats.Position Or VertexFormats.Normal Or VertexFormats.Texture1, Pool.Managed)

                    'lock the vertex buffer
                    VtxRebarTexture = CType(vbRebarTriangle(e).Lock(0, 0), CustomVertex.PositionNormalTextured())

                    col = Rebar(e).clr

                    For i = 1 To ntmp
                        i = i - 1

                        For nn = 1 To 12

                            i = i + 1
                            dx = Math.Sqrt((X(Mval(i, 1)) - X(Mval(i, 2))) ^ 2 + (Y(Mval(i, 1)) - Y(Mval(i, 2))) ^ 2 + (z(Mval(i, 1)) - z(Mval(i, 2))) ^ 2)
                            dy = Math.Sqrt((X(Mval(i, 3)) - X(Mval(i, 2))) ^ 2 + (Y(Mval(i, 3)) - Y(Mval(i, 2))) ^ 2 + (z(Mval(i, 3)) - z(Mval(i, 2))) ^ 2)
                            dz = Math.Sqrt((X(Mval(i, 3)) - X(Mval(i, 1))) ^ 2 + (Y(Mval(i, 3)) - Y(Mval(i, 1))) ^ 2 + (z(Mval(i, 3)) - z(Mval(i, 1))) ^ 2)
                            dx = dx / dy
                            ' dy becomes 1 whenever the edge length is nonzero, so the u values
                            ' below run in steps of 1/6 and uv is the 1-3 edge length divided by
                            ' m_LengthFactor. For example, an edge of 500 with a factor of 100
                            ' gives v = 5.
                            dy = dy / dy
                            uv = dz / dy / m_LengthFactor

                            ' Pass nn covers u from (nn-1)/6 to nn/6, so the 12 passes of a block
                            ' cover u from 0 to 2 around the bar.
                            uH2 = dy * (nn - 1) / 6
                            uW2 = uv
                            UH23 = dy * nn / 6
                            uW23 = 0

                            'TEXTURE COORDENATES
                            uH20 = dy * (nn - 1) / 6
                            uW20 = 0

                            ' The first triangle of a pair takes corners (u0, v), (u1, 0) and (u0,
                            ' 0), where u0 = (nn-1)/6 and u1 = nn/6.
                            VtxRebarTexture((i - 1) * 3 + 1) = New CustomVertex.PositionNormalTextured(X(Mval(i, 1)), Y(Mval(i, 1)), z(Mval(i, 1)), nx(Mval(i, 1)), ny(Mval(i, 1)), nz(Mval(i, 1)), uH2, uW2)
                            VtxRebarTexture((i - 1) * 3 + 2) = New CustomVertex.PositionNormalTextured(X(Mval(i, 2)), Y(Mval(i, 2)), z(Mval(i, 2)), nx(Mval(i, 2)), ny(Mval(i, 2)), nz(Mval(i, 2)), UH23, uW23)
                            VtxRebarTexture((i - 1) * 3 + 3) = New CustomVertex.PositionNormalTextured(X(Mval(i, 3)), Y(Mval(i, 3)), z(Mval(i, 3)), nx(Mval(i, 3)), ny(Mval(i, 3)), nz(Mval(i, 3)), uH20, uW20)

                            i = i + 1
                            ' For the second triangle the length used for v is the 1-2 edge, not
                            ' the 1-3 edge.
                            dz = Math.Sqrt((X(Mval(i, 1)) - X(Mval(i, 2))) ^ 2 + (Y(Mval(i, 1)) - Y(Mval(i, 2))) ^ 2 + (z(Mval(i, 1)) - z(Mval(i, 2))) ^ 2)
                            dy = Math.Sqrt((X(Mval(i, 3)) - X(Mval(i, 2))) ^ 2 + (Y(Mval(i, 3)) - Y(Mval(i, 2))) ^ 2 + (z(Mval(i, 3)) - z(Mval(i, 2))) ^ 2)

                            dx = Math.Sqrt((X(Mval(i, 3)) - X(Mval(i, 1))) ^ 2 + (Y(Mval(i, 3)) - Y(Mval(i, 1))) ^ 2 + (z(Mval(i, 3)) - z(Mval(i, 1))) ^ 2)

                            dx = dx / dy
                            dy = dy / dy
                            uv = dz / dy / m_LengthFactor

                            uH2 = dy * (nn) / 6
                            uW2 = 0
                            UH23 = dy * (nn) / 6
                            uW23 = uv
                            uH20 = dy * (nn - 1) / 6

                            'TEXTURE COORDENATES
                            uW20 = uv

                            ' The second triangle takes corners (u1, 0), (u1, v) and (u0, v).
                            ' Together with the first triangle it covers the u0..u1 by 0..v
                            ' rectangle of the texture.
                            VtxRebarTexture((i - 1) * 3 + 1) = New CustomVertex.PositionNormalTextured(X(Mval(i, 1)), Y(Mval(i, 1)), z(Mval(i, 1)), nx(Mval(i, 1)), ny(Mval(i, 1)), nz(Mval(i, 1)), uH2, uW2)
                            VtxRebarTexture((i - 1) * 3 + 2) = New CustomVertex.PositionNormalTextured(X(Mval(i, 2)), Y(Mval(i, 2)), z(Mval(i, 2)), nx(Mval(i, 2)), ny(Mval(i, 2)), nz(Mval(i, 2)), UH23, uW23)
                            VtxRebarTexture((i - 1) * 3 + 3) = New CustomVertex.PositionNormalTextured(X(Mval(i, 3)), Y(Mval(i, 3)), z(Mval(i, 3)), nx(Mval(i, 3)), ny(Mval(i, 3)), nz(Mval(i, 3)), uH20, uW20)

                        Next
                    Next
                    NumberRebarTriangles(e) = ntmp
                    vbRebarTriangle(e).Unlock()

                End If
            Next


            'Load Geometry for Lines
            'lock the vertex buffer to start writing to it

            vbLine = New VertexBuffer(GetType(CustomVertex.PositionColored), UBound(RebarPolyPoints) + 1, m_D3DDev, 0, VertexFormats.Diffuse Or VertexFormats.Position, Pool.Managed)

            ' Line vertices start at index 1 to match RebarPolyPoints, which is read from 1; every
            ' point gets the same fixed colour.
            Dim VtxLine() As CustomVertex.PositionColored = CType(vbLine.Lock(0, 0), CustomVertex.PositionColored())
            For e = 1 To UBound(RebarPolyPoints)

                VtxLine(e) = New CustomVertex.PositionColored(RebarPolyPoints(e).X, RebarPolyPoints(e).Y, RebarPolyPoints(e).Z, &HFF00)
            Next
            vbLine.Unlock()

        Catch ex As Exception
            Dim lll As Integer
            lll = lll + 1
        End Try

    End Sub
    'Method to geometry of tendons
    Private Sub LoadGeometryTendonTriangles()
        ' Follows the colour-lit path of the rebar loader for every tendon, with no texture option
        ' and no exception handler, so a failing mesh call propagates to the caller.
        Dim n, col As Integer
        Dim X(), Y(), z() As Double
        Dim nx() As Double = {}
        Dim ny() As Double = {}
        Dim nz() As Double = {}
        Dim Mval(,) As Integer
        Dim VtxRebarColoredLight() As CustomVertex.PositionNormalColored
        Dim ntmp As Integer

        ReDim vbTendonTriangle(UBound(Tendon))

        For e = 1 To UBound(Tendon)
            ReDim X(0)
            ReDim Y(0)
            ReDim z(0)
            ReDim Mval(0, 0)

            Tendon(e).CreateTrianguleMesh(n, X, Y, z, nx, ny, nz, ntmp, Mval)


            ' ntmp*3+1 vertices, with slot 0 left unused as in the rebar buffers.
            vbTendonTriangle(e) = New VertexBuffer(GetType(CustomVertex.PositionNormalColored), ntmp * 3 + 1, m_D3DDev, 0, VertexFormats.Diffuse Or VertexFormats.Normal Or VertexFormats.Position, Pool.Managed)

            'lock the vertex buffer
            VtxRebarColoredLight = CType(vbTendonTriangle(e).Lock(0, 0), CustomVertex.PositionNormalColored())

            col = Tendon(e).clr

            For i = 1 To ntmp

                VtxRebarColoredLight((i - 1) * 3 + 1) = New CustomVertex.PositionNormalColored(X(Mval(i, 1)), Y(Mval(i, 1)), z(Mval(i, 1)), nx(Mval(i, 1)), ny(Mval(i, 1)), nz(Mval(i, 1)), col)
                VtxRebarColoredLight((i - 1) * 3 + 2) = New CustomVertex.PositionNormalColored(X(Mval(i, 2)), Y(Mval(i, 2)), z(Mval(i, 2)), nx(Mval(i, 2)), ny(Mval(i, 2)), nz(Mval(i, 2)), col)
                VtxRebarColoredLight((i - 1) * 3 + 3) = New CustomVertex.PositionNormalColored(X(Mval(i, 3)), Y(Mval(i, 3)), z(Mval(i, 3)), nx(Mval(i, 3)), ny(Mval(i, 3)), nz(Mval(i, 3)), col)

            Next
            ' The draw code reads the triangle count for this tendon from here.
            NumberTendonTriangles(e) = ntmp
            vbTendonTriangle(e).Unlock()


        Next


        'Load Geometry for Lines
        'lock the vertex buffer to start writing to it

        vbLine = New VertexBuffer(GetType(CustomVertex.PositionColored), UBound(TendonPolyPoints) + 1, m_D3DDev, 0, VertexFormats.Diffuse Or VertexFormats.Position, Pool.Managed)

        ' Overwrites the vbLine built by the rebar loader, so after this call the line buffer
        ' holds only tendon points.
        Dim VtxLine() As CustomVertex.PositionColored = CType(vbLine.Lock(0, 0), CustomVertex.PositionColored())
        For e = 1 To UBound(TendonPolyPoints)

            VtxLine(e) = New CustomVertex.PositionColored(TendonPolyPoints(e).X, TendonPolyPoints(e).Y, TendonPolyPoints(e).Z, &HFF00)
        Next
        vbLine.Unlock()

    End Sub
    'Method to Change Projection to Display to draw good the rebars
    Public Sub ChangeProjection(ByVal inMatrix As Matrix)

        ' Affects every draw issued on the device after this call, until the projection is set
        ' again.
        m_D3DDev.Transform.Projection = inMatrix

    End Sub
    ''' <summary>
    ''' Works in two passes over SelectedList. The first pass only sizes the buffer, and the second
    ''' writes red dashes into vbCubeSelection. Entry i of the list stands for the model line whose
    ''' end points are vertices 2i and 2i+1 of m.Lines. On return tot holds the number of vertices
    ''' written, starting at slot 1.
    ''' </summary>
    Private Function PrepareSelectedLines(ByVal SelectedLines As Integer, ByVal SelectedList() As Boolean, ByRef tot As Integer, m As cGraphicsModel) As Boolean

        Dim i As Integer
        Dim n As Integer
        Dim c As Integer
        Dim L As Double = 0
        Dim iLenPoints As Integer
        Dim cll As Integer
        Dim maxInd As Integer
        Dim x1 As Double
        Dim y1 As Double
        Dim z1 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim z2 As Double
        Dim V As CustomVertex.PositionColored

        maxInd = UBound(SelectedList)
        For i = 0 To maxInd

            If SelectedList(i) = True Then

                n = i * 2
                c = i * 2 + 1
                V = m.Lines.Vertices(n)
                TransformRealToScreen(V.X, V.Y, V.Z, x1, y1, z1)
                V = m.Lines.Vertices(c)
                TransformRealToScreen(V.X, V.Y, V.Z, x2, y2, z2)

                ' Length in screen pixels; only x and y count, so screen depth does not change the
                ' dash budget.
                L = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)

                ' DottedLine draws a 10-pixel dash every 15 pixels, so L/15 rounded, plus one,
                ' bounds the dash count. For L = 40 this gives 4, and the three dashes 0-10, 15-25
                ' and 30-40 fit.
                iLenPoints = iLenPoints + CInt(L / 15) + 1
            End If

        Next


        If vbCubeSelection IsNot Nothing Then vbCubeSelection.Dispose()
        ' Two vertices per dash, plus slot 0 left unused because DottedLine increments tot before
        ' writing.
        vbCubeSelection = New VertexBuffer(GetType(CustomVertex.TransformedColored), iLenPoints * 2 + 1, m_D3DDev, 0, VertexFormats.Transformed Or VertexFormats.Diffuse, Pool.Managed)

        'lock the vertex buffer to start writing to it
        Dim VtxSelection() As CustomVertex.TransformedColored = CType(vbCubeSelection.Lock(0, 0), CustomVertex.TransformedColored())

        ' tot is reset here and then shared ByRef with DottedLine, which appends after the last
        ' vertex written.
        tot = 0
        For i = 0 To UBound(SelectedList)

            If SelectedList(i) = True Then

                n = i * 2
                c = i * 2 + 1

                V = m.Lines.Vertices(n)
                cll = System.Drawing.Color.FromArgb(255, 255, 0, 0).ToArgb()
                TransformRealToScreen(V.X, V.Y, V.Z, x1, y1, z1)
                V = m.Lines.Vertices(c)
                TransformRealToScreen(V.X, V.Y, V.Z, x2, y2, z2)

                ' The screen z values are dropped and replaced by 0, so the dashes are drawn flat
                ' on the screen plane.
                DottedLine(x1, y1, 0, x2, y2, 0, cll, VtxSelection, tot)

            End If
        Next


        vbCubeSelection.Unlock()

        Return True


    End Function
    ''' <summary>
    ''' Appends the segment as line-list vertex pairs at vline(tot+1) onward and advances tot. A
    ''' zero-length segment adds nothing. A segment of 10 pixels or less becomes one solid piece. A
    ''' longer one is split into 10-pixel dashes with 5-pixel gaps.
    ''' </summary>
    Private Function DottedLine(ByVal sx1 As Double, sy1 As Double, sz1 As Double, sx2 As Double, sy2 As Double, _
                                sz2 As Double, ByVal cll As Integer, ByRef vline() As CustomVertex.TransformedColored, ByRef tot As Integer) As Boolean
        Dim ix1 As Double
        Dim ix2 As Double
        Dim L As Double
        Dim i As Double
        Dim x3 As Double
        Dim y3 As Double
        Dim z3 As Double
        Dim x4 As Double
        Dim y4 As Double
        Dim z4 As Double
        Dim xdiff As Double
        Dim ydiff As Double

        ' The z inputs are ignored for the length and for the dashes below, which always use z =
        ' 0.
        L = Math.Sqrt((sx1 - sx2) ^ 2 + (sy1 - sy2) ^ 2)
        If L = 0 Then
            Return True
        End If
        ' Unit direction in screen space; dividing by L is safe because the zero case has already
        ' returned.
        xdiff = (sx2 - sx1) / L
        ydiff = (sy2 - sy1) / L

        If L <= 10 Then

            tot = tot + 1
            vline(tot) = New CustomVertex.TransformedColored(sx1, sy1, sz1, 0, cll)
            tot = tot + 1
            vline(tot) = New CustomVertex.TransformedColored(sx2, sy2, sz2, 0, cll)

        Else


            ' Starting at -5 makes the first step land on 0. Each later step lands 5 pixels past
            ' the end of the previous dash, which leaves the 5-pixel gap.
            i = -5
            Do While i <> L
                i = i + 5
                If i > L Then
                    Exit Do
                End If

                ix1 = i
                ix2 = i + 10
                ' Clamping shortens the last dash. For L = 37 the dashes are 0-10, 15-25 and
                ' 30-37, and i then equals L, which ends the loop.
                If ix2 > L Then ix2 = L
                x3 = sx1 + ix1 * xdiff
                y3 = sy1 + ix1 * ydiff
                z3 = 0

                x4 = sx1 + ix2 * xdiff
                y4 = sy1 + ix2 * ydiff
                z4 = 0

                tot = tot + 1
                vline(tot) = New CustomVertex.TransformedColored(x3, y3, z3, 0, cll)
                tot = tot + 1
                vline(tot) = New CustomVertex.TransformedColored(x4, y4, z4, 0, cll)

                i = ix2

            Loop

        End If

        Return True

    End Function
    ''' <summary>
    ''' Fills a screen-space polygon as a triangle fan around point 1, using X1/Y1/Z1 from index 1
    ''' to n as pre-transformed vertices. At least 3 points are needed to produce a triangle. The
    ''' polygon should be convex for the fan to cover it correctly.
    ''' </summary>
    Public Function DrawWindowBoxFill(ByVal n As Integer, ByVal X1() As Double, ByVal Y1() As Double, ByVal Z1() As Double, ByVal clr As Integer, ByVal alpha As Integer) As Boolean

        Dim i As Integer


        If vbCubeG IsNot Nothing Then vbCubeG.Dispose()
        ' Rebuilt on every call, sized n+1 so the one-based point indices map straight into the
        ' buffer.
        vbCubeG = New VertexBuffer(GetType(CustomVertex.TransformedColored), n + 1, m_D3DDev, 0, VertexFormats.Transformed Or VertexFormats.Diffuse, Pool.Managed)

        'lock the vertex buffer to start writing to it

        Dim VBCubeGVal() As CustomVertex.TransformedColored = CType(vbCubeG.Lock(0, 0), CustomVertex.TransformedColored())

        ' clr and alpha are combined into one ARGB value so the fill can be translucent.
        Dim col As System.Drawing.Color = ConvertIntegerToColor(clr, alpha)
        Dim cll As Integer = col.ToArgb()

        Dim ii As Integer = 0

        For i = 1 To n

            ii = ii + 1
            VBCubeGVal(ii) = New CustomVertex.TransformedColored(X1(i), Y1(i), Z1(i), 0, cll)

        Next

        vbCubeG.Unlock()

        'Setup the device to begin drawing triangles 
        m_D3DDev.SetStreamSource(0, vbCubeG, 0)
        ' Clearing texture stage 0 makes the fill show only the vertex colour.
        m_D3DDev.VertexFormat = VertexFormats.Transformed Or VertexFormats.Diffuse
        m_D3DDev.SetTexture(0, Nothing)


        ' Blending is switched on only for this draw and switched off again, so later draws stay
        ' opaque.
        m_D3DDev.RenderState.AlphaBlendEnable = True
        m_D3DDev.RenderState.AntiAliasedLineEnable = False
        ' Starts at vertex 1 because slot 0 is unused; n points give n-2 fan triangles.
        m_D3DDev.DrawPrimitives(PrimitiveType.TriangleFan, 1, n - 2)
        m_D3DDev.RenderState.AlphaBlendEnable = False
        m_D3DDev.RenderState.AntiAliasedLineEnable = False

        Return True

    End Function
    ''' <summary>
    ''' Draws text centred on (x, y), rotated about that point by -Angle, with an optional
    ''' horizontal shear. Every Justified value currently draws left-aligned inside the same centred
    ''' box.
    ''' </summary>
    Public Function DisplayText(ByVal InText As String, ByVal x As Double, ByVal y As Double, ByVal clr As Integer, _
                                ByVal Angle As Double, ByVal Justified As String, Optional ByVal ShearValue As Double = 0) As Boolean

        Dim col As System.Drawing.Color = System.Drawing.Color.FromArgb(clr)
        ' An integer colour with a zero alpha byte would be invisible, so such colours are made
        ' fully opaque.
        If col.A = 0 Then col = System.Drawing.Color.FromArgb(255, col.R, col.G, col.B)

        Dim ScaleTrans As Matrix = TSprite.Transform
        ' The rotation centre and the angle are the only active parts: no scaling and no
        ' translation.
        Dim RotTrans As Matrix = Matrix.Transformation2D(New Vector2(CSng(x), CSng(y)), 0.0F, New Vector2(1, 1), New Vector2(CSng(x), CSng(y)), CSng(-Angle), New Vector2(0, 0))

        If ShearValue <> 0 Then
            ' Adding the shear to M21 moves x by ShearValue times the sprite y. The M41 offset of
            ' -y*ShearValue cancels that shift on the anchor row. With a shear of 0.2 and y = 100,
            ' a pixel on row 100 stays in place and one on row 110 moves by 2.
            RotTrans.M21 = RotTrans.M21 + CSng(ShearValue)
            RotTrans.M41 = RotTrans.M41 + CSng(y * (-ShearValue))
        End If
        TSprite.Transform = RotTrans

        ' Only the measured width and height are used; the next two lines set the position so the
        ' box centre lands on (x, y).
        Dim fntBounds As System.Drawing.Rectangle = fntOut.MeasureString(TSprite, InText, DrawTextFormat.Center Or DrawTextFormat.VerticalCenter, col)

        fntBounds.X = CInt(x - fntBounds.Width / 2)
        fntBounds.Y = CInt(y - fntBounds.Height / 2)
        Select Case Justified
            Case "L"
                fntOut.DrawText(TSprite, InText, fntBounds, DrawTextFormat.Left, col)
            Case "R"
                fntOut.DrawText(TSprite, InText, fntBounds, DrawTextFormat.Left, col)

            Case Else
                fntOut.DrawText(TSprite, InText, fntBounds, DrawTextFormat.Left, col)
        End Select

        ' Puts back the transform saved before the rotation, so later sprite draws are not
        ' affected by it.
        TSprite.Transform = ScaleTrans

        Return True

    End Function
    ''' <summary>
    ''' Draws a symbol string from fntSymbol centred on (x, y). It rotates by +Angle about that
    ''' point, unlike DisplayText, and only when Angle is nonzero. The centred box is then
    ''' registered with m for hit testing.
    ''' </summary>
    Public Function DisplaySymbol(ByRef m As cGraphicsSymbol, ByVal InText As String, ByVal x As Double, ByVal y As Double, ByVal clr As Integer, _
                                ByVal Angle As Double, ByVal Justified As String) As Boolean

        Dim ScaleTrans As Matrix
        ' Unlike DisplayText, the alpha byte of clr is used as given.
        Dim col As System.Drawing.Color = System.Drawing.Color.FromArgb(clr)

        If Angle <> 0 Then
            ' ScaleTrans is saved and restored only inside the Angle <> 0 guards, so it is never
            ' read unassigned.
            ScaleTrans = TSprite.Transform
            Dim RotTrans As Matrix = Matrix.Transformation2D(New Vector2(0, 0), 0.0F, New Vector2(1, 1), New Vector2(CSng(x), CSng(y)), CSng(Angle), New Vector2(0, 0))
            TSprite.Transform = RotTrans
        End If

        Dim fntBounds As System.Drawing.Rectangle = fntSymbol.MeasureString(TSprite, InText, DrawTextFormat.Center Or DrawTextFormat.VerticalCenter, col)
        fntBounds.X = CInt(x - fntBounds.Width / 2)
        fntBounds.Y = CInt(y - fntBounds.Height / 2)
        Select Case Justified
            Case "L"
                fntSymbol.DrawText(TSprite, InText, fntBounds, DrawTextFormat.Left, col)
            Case "R"
                fntSymbol.DrawText(TSprite, InText, fntBounds, DrawTextFormat.Left, col)
            Case Else
                fntSymbol.DrawText(TSprite, InText, fntBounds, DrawTextFormat.Left, col)
        End Select

        If Angle <> 0 Then
            TSprite.Transform = ScaleTrans
        End If


        ' The rectangle passed in is the unrotated, centred draw box.
        m.SetHitTestParameter(True, fntBounds)

        Return True

    End Function
    ''' <summary>
    ''' Behaves like the colour overload above, but takes both the font and the colour from the
    ''' style tables indexed by inStyle.
    ''' </summary>
    Public Function DisplaySymbol(ByRef m As cGraphicsSymbol, ByVal InText As String, ByVal inStyle As eSymbolTypes, _
                                        ByVal x As Double, ByVal y As Double, _
                                        ByVal Angle As Double, ByVal Justified As String) As Boolean

        Dim ScaleTrans As Matrix
        Dim col As System.Drawing.Color = mSymbolStyles(inStyle).Color

        If Angle <> 0 Then
            ScaleTrans = TSprite.Transform
            Dim RotTrans As Matrix = Matrix.Transformation2D(New Vector2(0, 0), 0.0F, New Vector2(1, 1), New Vector2(CSng(x), CSng(y)), CSng(Angle), New Vector2(0, 0))
            TSprite.Transform = RotTrans
        End If

        Dim f As Microsoft.DirectX.Direct3D.Font = mSymbolFonts(inStyle)
        Dim fntBounds As System.Drawing.Rectangle = f.MeasureString(TSprite, InText, DrawTextFormat.Center Or DrawTextFormat.VerticalCenter, col)
        fntBounds.X = CInt(x - fntBounds.Width / 2)
        fntBounds.Y = CInt(y - fntBounds.Height / 2)
        Select Case Justified
            Case "L"
                f.DrawText(TSprite, InText, fntBounds, DrawTextFormat.Left, col)
            Case "R"
                f.DrawText(TSprite, InText, fntBounds, DrawTextFormat.Left, col)
            Case Else
                f.DrawText(TSprite, InText, fntBounds, DrawTextFormat.Left, col)
        End Select

        If Angle <> 0 Then
            TSprite.Transform = ScaleTrans
        End If


        m.SetHitTestParameter(True, fntBounds)

        Return True

    End Function

    ''' <summary>
    ''' Draws snap labels in the small font with a fixed alpha of 200. For "L" and "R" the box's
    ''' top-left corner is at (x, y); any other value centres the box on (x, y). Nothing is drawn
    ''' once sfntOut has been disposed.
    ''' </summary>
    Public Function DisplayTextForSnap(ByVal InText As String, ByVal x As Double, ByVal y As Double, ByVal clr As Integer, _
                                       ByVal Angle As Double, ByVal Justified As String) As Boolean

        Dim ScaleTrans As Matrix
        Dim alphaclr As Integer = 200
        Dim col As System.Drawing.Color = ConvertIntegerToColor(clr, alphaclr)

        ' An angle whose cosine is -1, such as 3.14159, would draw the label upside down, so it is
        ' treated as 0 and the label stays upright.
        If Math.Abs(Math.Cos(Angle) + 1) < 0.0001 Then Angle = 0

        If Angle <> 0 Then
            ScaleTrans = TSprite.Transform
            Dim RotTrans As Matrix = Matrix.Transformation2D(New Vector2(0, 0), 0.0F, New Vector2(1, 1), New Vector2(CSng(x), CSng(y)), CSng(Angle), New Vector2(0, 0))
            TSprite.Transform = RotTrans
        End If
        If Not (sfntOut.Disposed) Then
            Dim fntBounds As System.Drawing.Rectangle = sfntOut.MeasureString(TSprite, InText, DrawTextFormat.Center Or DrawTextFormat.VerticalCenter, col)
            Try
                ' CInt throws when x or y is outside the Integer range. The empty handler then
                ' leaves the box where MeasureString placed it.
                fntBounds.X = CInt(x)
                fntBounds.Y = CInt(y)
            Catch ex As Exception
                Dim lll As Integer = lll
            End Try
            Select Case Justified
                Case "L"
                    sfntOut.DrawText(TSprite, InText, fntBounds, DrawTextFormat.Left, col)
                Case "R"
                    sfntOut.DrawText(TSprite, InText, fntBounds, DrawTextFormat.Left, col)
                Case Else
                    fntBounds.X = CInt(x - fntBounds.Width / 2)
                    fntBounds.Y = CInt(y - fntBounds.Height / 2)

                    sfntOut.DrawText(TSprite, InText, fntBounds, DrawTextFormat.Left, col)
            End Select

            ' Restoring the transform inside the disposed-font check means a rotation is set and
            ' left in place when the font has been disposed.
            If Angle <> 0 Then
                TSprite.Transform = ScaleTrans
            End If
        End If
        Return True

    End Function
    ''' <summary>
    ''' Same as DisplayTextForSnap, except that the caller passes a ready Color and the alpha is not
    ''' overridden.
    ''' </summary>
    Public Function DisplayTextForSnapAxes(ByVal InText As String, ByVal x As Double, ByVal y As Double, ByVal colr As System.Drawing.Color, _
                          ByVal Angle As Double, ByVal Justified As String) As Boolean

        Dim ScaleTrans As Matrix

        ' Angles whose cosine is -1 are reset to 0 so axis labels do not turn upside down.
        If Math.Abs(Math.Cos(Angle) + 1) < 0.0001 Then Angle = 0

        If Angle <> 0 Then
            ScaleTrans = TSprite.Transform
            Dim RotTrans As Matrix = Matrix.Transformation2D(New Vector2(0, 0), 0.0F, New Vector2(1, 1), New Vector2(CSng(x), CSng(y)), CSng(Angle), New Vector2(0, 0))
            TSprite.Transform = RotTrans
        End If

        If Not (sfntOut.Disposed) Then
            Dim fntBounds As System.Drawing.Rectangle = sfntOut.MeasureString(TSprite, InText, DrawTextFormat.Center Or DrawTextFormat.VerticalCenter, colr)
            Try
                fntBounds.X = CInt(x)
                fntBounds.Y = CInt(y)
            Catch ex As Exception
                Dim lll As Integer = lll
            End Try
            Select Case Justified
                Case "L"
                    sfntOut.DrawText(TSprite, InText, fntBounds, DrawTextFormat.Left, colr)
                Case "R"
                    sfntOut.DrawText(TSprite, InText, fntBounds, DrawTextFormat.Left, colr)
                Case Else
                    ' Only the default case centres the box; "L" and "R" keep the top-left corner
                    ' at (x, y).
                    fntBounds.X = CInt(x - fntBounds.Width / 2)
                    fntBounds.Y = CInt(y - fntBounds.Height / 2)

                    sfntOut.DrawText(TSprite, InText, fntBounds, DrawTextFormat.Left, colr)
            End Select

            If Angle <> 0 Then
                TSprite.Transform = ScaleTrans
            End If
        End If

        Return True

    End Function

#End Region

End Class
End Namespace
