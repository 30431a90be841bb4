''' <summary>
''' The components of a template model, 0-based.
''' </summary>
Public Class cTemplateComponents
    Inherits List(Of cTemplateComponent)

    ''' <summary>A copy of the list holding clones of the components.</summary>
    Public Function Clone() As cTemplateComponents
        Dim r As New cTemplateComponents
        For Each c As cTemplateComponent In Me
            r.Add(CType(c.Clone(), cTemplateComponent))
        Next
        Return r
    End Function

    ''' <summary>The number of components of the same type as inComponent.</summary>
    Public Function GetObjectCount(ByVal inComponent As cTemplateComponent) As Integer
        Dim n As Integer = 0
        For Each c As cTemplateComponent In Me
            If c.GetType() Is inComponent.GetType() Then n += 1
        Next
        Return n
    End Function
End Class
