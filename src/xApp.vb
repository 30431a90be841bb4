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
        Dim aValues As Array = [Enum].GetValues(t)
        Dim n As Integer = aValues.Length
        Dim keys(n - 1) As Long
        For i As Integer = 0 To n - 1
            keys(i) = Convert.ToInt64(aValues.GetValue(i))
        Next
        Array.Sort(keys, aValues)
        Dim r(n - 1) As String
        For i As Integer = 0 To n - 1
            Dim a As System.ComponentModel.DescriptionAttribute = CType(Attribute.GetCustomAttribute(t.GetField([Enum].GetName(t, aValues.GetValue(i))), GetType(System.ComponentModel.DescriptionAttribute)), System.ComponentModel.DescriptionAttribute)
            If a Is Nothing Then r(i) = aValues.GetValue(i).ToString() Else r(i) = a.Description
        Next
        Return r
    End Function

End Module
