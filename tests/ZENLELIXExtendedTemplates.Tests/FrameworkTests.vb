Imports System.ComponentModel
Imports ZENLELIX.ZENLELIXCommon
Imports ZENLELIX.NAUtil.Gr3D

Public Class FrameworkTests

    Public Enum eSample
        <Description("Second")> B = 1
        <Description("First")> A = 0
        C = 2
    End Enum

    <Fact>
    Public Sub EnumDescriptionsComeInValueOrderWithNameFallback()
        Assert.Equal({"First", "Second", "C"}, xApp.GetEnumDescriptionArray(GetType(eSample)))
    End Sub

    <TypeConverter(GetType(Sorted.Sorter))>
    Public Class Sorted
        Public Property Alpha As Double
        Public Property Zulu As Double
        Public Property Mike As Double
        Public Class Sorter
            Inherits cPropertyNameSorterBase
            Public Sub New()
                Me.SortOrder = {"Zulu", "Mike"}
            End Sub
        End Class
    End Class

    <Fact>
    Public Sub SorterPutsSortOrderFirstThenTheRest()
        Dim props = New Sorted.Sorter().GetProperties(Nothing, New Sorted, Nothing)
        Assert.Equal({"Zulu", "Mike", "Alpha"}, props.Cast(Of PropertyDescriptor).Select(Function(p) p.Name).ToArray())
    End Sub

    <Fact>
    Public Sub SetViewLooksAtTheCentreFromFarEnoughToSeeTheBox()
        Dim v As New cModelViewSetting
        Dim b As New sBounds3D(0, 0, 0, 10, 20, 30)
        v.SetView(b)
        Assert.Equal(New Double() {5, 10, 15}, New Double() {v.Focus.X, v.Focus.Y, v.Focus.Z})
        Dim dist = v.Eye.DistanceFromPoint(v.Focus)
        Dim radius = b.DiagonalLength / 2
        Assert.True(radius / dist <= Math.Sin(v.Apperture * Math.PI / 360) + 0.000001)
        Assert.True(v.NearPlane <= dist - radius AndAlso v.FarPlane >= dist + radius)
    End Sub

    <Theory>
    <InlineData(cUnits.eLength.inch, 1.0)>
    <InlineData(cUnits.eLength.ft, 1 / 12)>
    <InlineData(cUnits.eLength.mm, 25.4)>
    Public Sub InitializeApplicationSetsTheLengthFactor(ByVal l As cUnits.eLength, ByVal factor As Double)
        xApp.InitializeApplication(New cUnits With {.Length = l})
        Assert.Equal(factor, xApp.ApproxLFactor, 9)
        xApp.InitializeApplication(New cUnits)
    End Sub

    Private Class Part
        Inherits ZENLELIX.NAUtil.Common.cBaseObject
        Public Size As Double
        Public Sub New()
        End Sub
        Public Sub New(ByVal p As Part)
            MyBase.New(p)
        End Sub
        Protected Overrides Sub InitializeMeFrom(ByVal inValue As cModelBase)
            MyBase.InitializeMeFrom(inValue)
            Dim src = TryCast(inValue, Part)
            Size = If(src Is Nothing, 7, src.Size)
        End Sub
    End Class

    <Fact>
    Public Sub BaseObjectInitializesDerivedDefaultsAndCopies()
        Dim p As New Part With {.Name = "P1", .Size = 3}
        Dim c As New Part(p)
        Assert.Equal("P1", c.Name)
        Assert.Equal(3, c.Size)
        c.Initialize()
        Assert.Equal(7, c.Size)
        Assert.Equal("", c.Name)
    End Sub

End Class
