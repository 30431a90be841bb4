''' <summary>
''' Edits the properties of one template component; the caller reads Component back on OK.
''' </summary>
Public Class fObjectEditor

    Private m_Component As cTemplateComponent

    Public Property Component() As cTemplateComponent
        Get
            Return m_Component
        End Get
        Set(ByVal value As cTemplateComponent)
            m_Component = value
            pgMain.SelectedObject = value
        End Set
    End Property

End Class
