Friend Module mProgramMain

    ''' <summary>
    ''' Starts the templates dialog. With three arguments (process name, process id and database
    ''' units) the export attaches to that running analysis program; with "bridge" it shows the
    ''' default cable-stayed bridge and, beside it, the sketch of its parameters.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Application.EnableVisualStyles()
        If args.Length = 1 AndAlso args(0) = "bridge" Then
            Dim b As New cCableStayedBridgeTwoTowrs
            b.InitializeDefaultTemplate(BridgeTemplateTypes.CableStayedTwoTowers, StayCablePatternTypes.Fan, StayCablePlanes.Double, StayCablePlanes.Double)
            Dim v As New fModelView With {.Bridge = b}
            AddHandler v.Shown, Sub() Call New fParametricView With {.StartPosition = FormStartPosition.Manual, .Location = New Point(v.Right, v.Top)}.Show(v)
            Application.Run(v)
            Return
        End If
        Dim f As New fPipingMain
        If args.Length = 3 Then
            f.ProcessProgramName = args(0)
            f.ProcessID = args(1)
            f.SAP2000DataBaseUnits = CInt(args(2))
        End If
        Application.Run(f)
    End Sub

End Module
