Friend Module mProgramMain

    ''' <summary>
    ''' Starts the templates dialog; "bridge" shows the bridge parameter sketch.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Application.EnableVisualStyles()
        Application.Run(New fParametricView)
    End Sub

End Module
