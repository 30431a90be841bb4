Imports ZENLELIX.ZENLELIXCommon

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
            AddHandler v.Shown, AddressOf ShowSketchBeside
            Application.Run(v)
            Return
        End If
        Dim f As New fPipingMain
        ' Without a code the units are those the new instance starts in: kip_in_F.
        Dim units As Integer = SAP2000v18.eUnits.kip_in_F
        If args.Length = 3 Then
            f.ProcessProgramName = args(0)
            f.ProcessID = args(1)
            f.SAP2000DataBaseUnits = CInt(args(2))
            units = f.SAP2000DataBaseUnits
        End If
        ' The units of the database-units codes 1 to 16 (lb_in_F, lb_ft_F, kip_in_F, ... Ton_cm_C).
        Dim lengths() As cUnits.eLength = {cUnits.eLength.inch, cUnits.eLength.ft, cUnits.eLength.inch, cUnits.eLength.ft,
                                           cUnits.eLength.mm, cUnits.eLength.m, cUnits.eLength.mm, cUnits.eLength.m, cUnits.eLength.mm, cUnits.eLength.m,
                                           cUnits.eLength.mm, cUnits.eLength.m, cUnits.eLength.cm, cUnits.eLength.cm, cUnits.eLength.cm, cUnits.eLength.cm}
        Dim forces() As cUnits.eForce = {cUnits.eForce.lb, cUnits.eForce.lb, cUnits.eForce.kip, cUnits.eForce.kip,
                                         cUnits.eForce.kN, cUnits.eForce.kN, cUnits.eForce.kgf, cUnits.eForce.kgf, cUnits.eForce.N, cUnits.eForce.N,
                                         cUnits.eForce.tonf, cUnits.eForce.tonf, cUnits.eForce.kN, cUnits.eForce.kgf, cUnits.eForce.N, cUnits.eForce.tonf}
        f.LengthUnit = lengths(units - 1)
        f.ForceUnit = forces(units - 1)
        If units <= 4 Then f.TempratureUnit = cUnits.eTemperature.F Else f.TempratureUnit = cUnits.eTemperature.C
        Application.Run(f)
    End Sub

    ''' <summary>Shows the sketch of the parameters at the right of the bridge view (sender), owned by it.</summary>
    Private Sub ShowSketchBeside(ByVal sender As Object, ByVal e As EventArgs)
        Dim v As fModelView = CType(sender, fModelView)
        Dim f As New fParametricView
        f.StartPosition = FormStartPosition.Manual
        f.Location = New Point(v.Right, v.Top)
        f.Show(v)
    End Sub

End Module
