Imports ZENLELIX.ZENLELIXCommon
Imports ZENLELIX.NAUtil.Gr3D

Public Class FrameworkTests

    <Fact>
    Public Sub SetViewLooksAtTheCentreFromFarEnoughToSeeTheBox()
        Dim v As New cModelViewSetting
        Dim b As New sBounds3D(0, 0, 0, 10, 20, 30)
        v.SetView(b)
        ' The focus is the centre of the box: half of 10, 20 and 30.
        Assert.Equal(New Double() {5, 10, 15}, New Double() {v.Focus.X, v.Focus.Y, v.Focus.Z})
        Dim dist = v.Eye.DistanceFromPoint(v.Focus)
        Dim radius = b.DiagonalLength / 2
        ' The sphere of radius half the diagonal must fit the view cone. Apperture is a full angle
        ' in degrees, so its half angle in radians is Apperture·π/360.
        Assert.True(radius / dist <= Math.Sin(v.Apperture * Math.PI / 360) + 0.000001)
        Assert.True(v.NearPlane <= dist - radius AndAlso v.FarPlane >= dist + radius)
    End Sub

    <Fact>
    Public Sub InitializeApplicationSetsTheLengthFactor()
        xApp.InitializeApplication(New cUnits With {.Length = cUnits.eLength.mm})
        Assert.Equal(25.4, xApp.ApproxLFactor, 9)
        ' Puts the default units back so the mm length factor does not leak into later tests.
        xApp.InitializeApplication(New cUnits)
    End Sub

End Class
