Imports ZENLELIX.ZENLELIXCommon
Imports ZENLELIX.NAUtil.Gr3D

''' <summary>
''' Application state shared by the forms, models and drawing helpers. The units and their
''' length factor are held by NAUtil.Common.xApp.
''' </summary>
Friend Module xApp

    ''' <summary>Model coordinates are divided by this for display.</summary>
    Public CordFactor As Double = 1
    Public MeshTriangleCount As Integer
    Public CurrentMouseTool As eMouseToolTypes
    Public ApplicationIsInitializing As Boolean
    Public UpdateModel As Boolean
    Public DisplaySettings As cDisplaySettings
    Public UseCHMHelpOnly As Boolean
    Public Const vbRed As Integer = 255

    Public ReadOnly Property ApproxLFactor As Double
        Get
            Return Global.ZENLELIX.NAUtil.Common.xApp.ApproxLFactor
        End Get
    End Property

    Public Sub InitializeApplication(ByVal u As cUnits)
        Global.ZENLELIX.NAUtil.Common.xApp.InitializeApplication(u)
    End Sub

    ''' <summary>The Description texts of an enum's values, in value order.</summary>
    Public Function GetEnumDescriptionArray(ByVal t As Type) As String()
        Return [Enum].GetValues(t).Cast(Of Object).OrderBy(Function(v) Convert.ToInt64(v)).Select(
            Function(v)
                Dim a = CType(Attribute.GetCustomAttribute(t.GetField([Enum].GetName(t, v)), GetType(System.ComponentModel.DescriptionAttribute)), System.ComponentModel.DescriptionAttribute)
                Return If(a Is Nothing, v.ToString(), a.Description)
            End Function).ToArray()
    End Function

End Module
