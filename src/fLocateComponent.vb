''' <summary>
''' Edits the mirror, scale, rotation and move applied to the whole model; the caller reads
''' LocateData back on OK.
''' </summary>
Public Class fLocateComponent

    Private m_LocateData As cObjectTransformation

    Public Property LocateData() As cObjectTransformation
        Get
            Return m_LocateData
        End Get
        Set(ByVal value As cObjectTransformation)
            m_LocateData = value
            pgMain.SelectedObject = value
        End Set
    End Property

End Class
