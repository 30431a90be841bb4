''' <summary>
''' Checks the template model behind the piping dialog. Every enum category and type must create its
''' matching component. The model's conversion by GetSAPModel must add joint constraints and area
''' properties according to its AutoAddConstraints and AutoAddAreaSections switches.
''' UpdateComponentMesh runs before GetSAPModel so that the meshes exist when the model is
''' converted.
''' </summary>
Public Class TemplateModelTests

    <Fact>
    Public Sub EveryCategoryAndTypeCreatesItsComponent()
        Dim cats = xApp.GetEnumDescriptionArray(GetType(eComponentCategories)).Length
        Dim types = {GetType(eComponentPipes), GetType(eComponentTubes), GetType(eComponentPlatesRectangular),
                     GetType(eComponentPlatesCircular), GetType(eComponentTransitions), GetType(eComponentConnections)}
        Using f = ShowDialogForm()
            For c = 0 To cats - 1
                For t = 0 To [Enum].GetValues(types(c)).Length - 1
                    DefineAndAdd(f, c, t)
                    Dim added = ModelOf(f).Components.Last()
                    ' The class name is "c" plus the enum member's name, and the default name is
                    ' that member's name plus 1.
                    Assert.Equal("c" & [Enum].GetName(types(c), t), added.GetType().Name)
                    Assert.Equal([Enum].GetName(types(c), t) & "1", added.Name)
                Next
            Next
            ' Seventeen components in all across the six enums.
            Assert.Equal(17, f.lstMain.Items.Count)
        End Using
    End Sub

    ' Two straight pipes end to end, the second moved along +X by the first one's length.
    Private Shared Function TwoPipes() As cTemplateModel
        Dim m As New cTemplateModel
        m.Components.Add(New cPipeStraight)
        ' Dx = 60 is a straight pipe's length, so the second pipe's start ring meets the first
        ' pipe's end ring.
        m.Components.Add(New cPipeStraight With {.Transformation = New cObjectTransformation With {.Dx = 60}})
        m.UpdateComponentMesh()
        Return m
    End Function

    <Fact>
    Public Sub JoinedEndsGiveOneBodyConstraintOnlyWhenAutoAddConstraintsIsOn()
        Dim m = TwoPipes()
        m.AutoAddConstraints = True
        Dim sap = m.GetSAPModel()
        ' Only the shared ring at x = 60 gets a constraint; the free ends at 0 and 120 get none.
        Assert.Single(sap.Constraints)
        Assert.Equal(24, sap.Constraints(0).Points.Count)
        Assert.All(sap.Constraints(0).Points, Sub(p) Assert.Equal(60, p.X, 6))
        m.AutoAddConstraints = False
        Assert.Empty(m.GetSAPModel().Constraints)
    End Sub

    <Fact>
    Public Sub AutoAreaSectionsGiveOnePropertyPerThicknessElseOneAsec()
        Dim m As New cTemplateModel
        m.Components.Add(New cPlateRectangle)
        m.Components.Add(New cPlateCircle With {.Thickness = 1})
        m.Components.Add(New cPipeStraight)
        m.UpdateComponentMesh()
        m.AutoAddAreaSections = True
        Dim sap = m.GetSAPModel()
        ' The rectangle and the pipe, both 0.5 thick, share one property, and the circle at 1 gets
        ' its own.
        Assert.Equal({0.5, 1.0}, sap.AreaProps.Select(Function(p) p.Thickness).OrderBy(Function(t) t).ToArray())
        Assert.All(sap.Areas, Sub(a) Assert.Equal(a.Thickness, a.AreaProp.Thickness))
        m.AutoAddAreaSections = False
        sap = m.GetSAPModel()
        ' With the switch off, a single property named Asec serves every area.
        Assert.Equal("Asec", sap.AreaProps.Single().Name)
        Assert.All(sap.Areas, Sub(a) Assert.Same(sap.AreaProps(0), a.AreaProp))
        ' A component marked not alive is not exported.
        m.Components(1).Alive = False
        m.AutoAddAreaSections = True
        ' With the circle not alive, only the 0.5 property is left.
        Assert.Equal({0.5}, m.GetSAPModel().AreaProps.Select(Function(p) p.Thickness).ToArray())
    End Sub

End Class
