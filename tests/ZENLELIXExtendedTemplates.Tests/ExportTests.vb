Imports ZENLELIX.NAUtil.Gr3D

Public Class ExportTests

    Private Shared Function Quad(ByVal name As String, ByVal t As Double, ParamArray xy() As Double) As cSapArea
        Dim pts(4) As sPoint3D
        For i = 1 To 4
            pts(i) = New sPoint3D(xy(2 * i - 2), xy(2 * i - 1), 0)
        Next
        Return New cSapArea(name, pts, t, t, "4000Psi", 0, eShellTypes.ShellThin)
    End Function

    <Fact>
    Public Sub AreasGoOutWithOnePropertyPerThicknessAndTheirConstraints()
        Dim m As New cSapModel
        m.Areas.Add(Quad("A1", 0.5, 0, 0, 10, 0, 10, 10, 0, 10))
        m.Areas.Add(Quad("A2", 0.5, 10, 0, 20, 0, 20, 10, 10, 10))
        m.Areas.Add(Quad("A3", 1, 20, 0, 30, 0, 30, 10, 20, 10))
        For Each a In m.Areas
            a.AreaProp = m.AddToAreaProps(a.Thickness, "A992Fy50")
        Next
        Dim c As New cSAPConstraint
        c.AddToPoints(New List(Of sPoint3D) From {New sPoint3D(10, 0, 0), New sPoint3D(10, 0.01, 0), New sPoint3D(20, 0, 0)}, 0.1)
        m.Constraints.Add(c)

        Assert.Equal(2, m.AreaProps.Count)
        Assert.Equal(2, c.Points.Count)
        Dim text = CaptureExport(Sub() xSap2000Handler.ExportToSAPModel(m))
        Assert.Contains("Asec1: shell type 1, material A992Fy50, angle 0, thickness 0.5", text)
        Assert.Contains("Asec2: shell type 1, material A992Fy50, angle 0, thickness 1", text)
        Assert.Contains("1: property Asec1, points 1, 2, 3, 4", text)
        Assert.Contains("2: property Asec1, points 2, 5, 6, 3", text)
        Assert.Contains("3: property Asec2, points 5, 7, 8, 6", text)
        Assert.Contains("C0: body True True True True True True, points 2, 5", text)
    End Sub

    <Fact>
    Public Sub AQuadTheProgramRefusesIsSentAsItsGoodTriangle()
        Dim m As New cSapModel
        m.Areas.Add(Quad("A1", 0.5, 0, 0, 10, 0, 10, 0, 0, 10))
        m.Areas(0).AreaProp = m.AddToAreaProps(0.5, "A992Fy50")
        Dim text = CaptureExport(Sub() xSap2000Handler.ExportToSAPModel(m))
        Assert.Contains("1: property Asec1, points 1, 2, 3" & Environment.NewLine, text)
        Assert.DoesNotContain("2: property", text)
    End Sub

    <Fact>
    Public Sub NothingIsExportedWhenTheProgramIsNotInstalled()
        Dim m As New cSapModel
        m.Areas.Add(Quad("A1", 0.5, 0, 0, 10, 0, 10, 10, 0, 10))
        Assert.Equal("", CaptureExport(Sub() xSap2000Handler.ExportToSAPModel(m), IO.Path.GetTempPath()))
    End Sub

End Class
