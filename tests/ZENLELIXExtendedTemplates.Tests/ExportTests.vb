Imports ZENLELIX.NAUtil.Gr3D

Public Class ExportTests

    ''' <summary>
    ''' Builds a thin-shell area from four x,y corners at z = 0. Slot 0 of the point array stays
    ''' default, and the corners go in indices 1 to 4.
    ''' </summary>
    Private Shared Function Quad(ByVal name As String, ByVal t As Double, ParamArray xy() As Double) As cSapArea
        Dim pts(4) As sPoint3D
        For i = 1 To 4
            pts(i) = New sPoint3D(xy(2 * i - 2), xy(2 * i - 1), 0)
        Next
        Return New cSapArea(name, pts, t, t, "4000Psi", 0, eShellTypes.ShellThin)
    End Function

    <Fact>
    Public Sub AQuadTheProgramRefusesIsSentAsItsGoodTriangle()
        Dim m As New cSapModel
        ' The corners (0,0), (10,0), (10,0), (0,10) repeat the second point, so only three
        ' distinct corners remain. The test expects a single area line naming points 1, 2, 3.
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
        ' The temp folder does not contain the program, so the captured output must be exactly
        ' empty.
        Assert.Equal("", CaptureExport(Sub() xSap2000Handler.ExportToSAPModel(m), IO.Path.GetTempPath()))
    End Sub

End Class
