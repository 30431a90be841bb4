' Stand-in for the structural-analysis program's API library (SAP2000v18): only the members
' xSap2000Handler calls. Every function returns 0 when it succeeds.
Namespace SAP2000v18

    Public Enum eUnits
        lb_in_F = 1
        lb_ft_F = 2
        kip_in_F = 3
        kip_ft_F = 4
        kN_mm_C = 5
        kN_m_C = 6
        kgf_mm_C = 7
        kgf_m_C = 8
        N_mm_C = 9
        N_m_C = 10
        Ton_mm_C = 11
        Ton_m_C = 12
        kN_cm_C = 13
        kgf_cm_C = 14
        N_cm_C = 15
        Ton_cm_C = 16
    End Enum

    ''' <summary>
    ''' Only Objects is declared, while the SAP2000 API's eItemType also has Group (1) and
    ''' SelectedObjects (2), so SetConstraint here cannot be aimed at a group or the selection.
    ''' </summary>
    Public Enum eItemType
        Objects = 0
    End Enum

    Public Interface cOAPI
        ReadOnly Property SapModel As cSapModel
        Function ApplicationStart(Units As eUnits, Visible As Boolean, FileName As String) As Integer
        Function ApplicationExit(FileSave As Boolean) As Integer
    End Interface

    Public Interface cSapModel
        ReadOnly Property File As cFile
        ReadOnly Property PropArea As cPropArea
        ReadOnly Property AreaObj As cAreaObj
        ReadOnly Property PointObj As cPointObj
        ReadOnly Property ConstraintDef As cConstraint
        ReadOnly Property View As cView
        Function InitializeNewModel(Units As eUnits) As Integer
        Function GetMergeTol(ByRef MergeTol As Double) As Integer
        Function SetMergeTol(MergeTol As Double) As Integer
    End Interface

    Public Interface cFile
        Function NewBlank() As Integer
    End Interface

    Public Interface cPropArea
        Function SetShell(Name As String, ShellType As Integer, MatProp As String, MatAng As Double, Thickness As Double, Bending As Double, Optional Color As Integer = -1, Optional Notes As String = "", Optional GUID As String = "") As Integer
    End Interface

    Public Interface cAreaObj
        Function Count() As Integer
        Function AddByCoord(NumberPoints As Integer, ByRef X() As Double, ByRef Y() As Double, ByRef Z() As Double, ByRef Name As String, Optional PropName As String = "Default", Optional UserName As String = "", Optional CSys As String = "Global") As Integer
        Function SetProperty(Name As String, PropName As String) As Integer
    End Interface

    Public Interface cPointObj
        Function Count() As Integer
        Function AddCartesian(X As Double, Y As Double, Z As Double, ByRef Name As String, Optional UserName As String = "", Optional CSys As String = "Global") As Integer
        Function SetConstraint(Name As String, ConstraintName As String, Optional ItemType As eItemType = eItemType.Objects) As Integer
    End Interface

    Public Interface cConstraint
        Function SetBody(Name As String, ByRef Value() As Boolean, Optional CSys As String = "Global") As Integer
    End Interface

    Public Interface cView
        Function RefreshView() As Integer
    End Interface

End Namespace
