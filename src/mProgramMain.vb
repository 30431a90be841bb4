Friend Module mProgramMain

    ''' <summary>
    ''' Starts the templates dialog. With three arguments (process name, process id and database
    ''' units) the export attaches to that running analysis program.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Application.EnableVisualStyles()
        Dim f As New fPipingMain
        If args.Length = 3 Then
            f.ProcessProgramName = args(0)
            f.ProcessID = args(1)
            f.SAP2000DataBaseUnits = CInt(args(2))
        End If
        Application.Run(f)
    End Sub

End Module
