' Holds display settings for a piping view on top of cDisplaySettings. Construction applies
' defaults to the base flags and sizes, creates two view-setting objects and sets a white
' background. The class also hands out fixed display options, a specular-only DirectX material and
' per-tag colours. It nests a sorter and attribute classes, and each attribute reports
' cDisplaySettingsPiping as its type.
Imports ZENLELIX.NAUtil
Imports ZENLELIX.NAUtil.Gr3D
Imports ZENLELIX.ZENLELIXCommon


''' <summary>
''' The type converter is the nested sorter below, whose sort order is empty.
''' </summary>
<System.ComponentModel.TypeConverter(GetType(cDisplaySettingsPiping.PropertyNameSorter))>
<cClassIDAttribute("6c8c25db-144f-4535-9f1a-731884f84ee9")>
Public Class cDisplaySettingsPiping
    Inherits cDisplaySettings
    Private Const s_ClassVersion As Integer = 1

    Public North As Boolean
    Public ViewSetting As cModelViewSetting
    Public ViewSettingPrevious As cModelViewSetting

    ''' <summary>
    ''' Defaults are applied during construction, so a new instance already has them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.InititializeDefaults()
    End Sub
    ''' <summary>
    ''' The base defaults run first and the values below override them. Each call also replaces both
    ''' view settings with new objects, discarding their earlier state, and ends by setting the
    ''' white background.
    ''' </summary>
    Public Overrides Sub InititializeDefaults()
        MyBase.InititializeDefaults()
        Me.ShowColorScale = False
        Me.AutoAssignBend = True
        Me.AutoAssignReducer = True
        Me.ShowMultiWidows = True
        Me.ShowFrames = True
        Me.ShowPipes = True
        Me.ShowLinks = True
        ViewSetting = New cModelViewSetting
        ViewSettingPrevious = New cModelViewSetting
        With Sizes
            .ShrinkOffset = 75
            .AxisLength = 300
            .PointSymbSize = 25
            .PointTextOffset = 75
            .SegmentTextOffset = 75
            .SlectedPipeDiaFactor = 1
            .ReactionArrowLength = 300
        End With
        LoadDefault()
    End Sub
    ''' <summary>
    ''' Only the background colour is set here; LoadWhiteBackground calls this, so both leave every
    ''' other setting unchanged.
    ''' </summary>
    Public Sub LoadDefault()
        Me.BackColor = Color.White
    End Sub

    Public Sub LoadWhiteBackground()
        Me.LoadDefault()
    End Sub

    <System.ComponentModel.Browsable(False)> _
    Public Property BackColor() As Color
    ''' <summary>
    ''' Returns a new options object on each call, with a slate-grey fill, black lines and point
    ''' colours off; the overload below takes the line and fill colours instead.
    ''' </summary>
    Public Function GetObjectDisplayProps() As cObjDisplayOpt
        Dim ObjDispOpt As New cObjDisplayOpt
        ObjDispOpt.FillColor = Color.SlateGray
        ObjDispOpt.LineColor = Color.Black
        ObjDispOpt.UsePointColor = False
        Return ObjDispOpt
    End Function
    Public Function GetObjectDisplayProps(ByVal inLineClr As Color, inFillClr As Color) As cObjDisplayOpt
        Dim ObjDispOpt As New cObjDisplayOpt
        ObjDispOpt.FillColor = inFillClr
        ObjDispOpt.LineColor = inLineClr
        ObjDispOpt.UsePointColor = False
        Return ObjDispOpt
    End Function

    ''' <summary>
    ''' Both overloads build the same material with only its specular colour set and assign it to
    ''' the model's meshes; the object-type argument does not change the result.
    ''' </summary>
    Public Sub AssignMaterial(ByVal inMod As DX.cGraphicsModel, inType As BridgeObjectTypes)
        Dim mat As New Microsoft.DirectX.Direct3D.Material
        mat.Specular = Color.FromArgb(100, 228, 128, 228)
        inMod.Meshes.Material = mat
    End Sub

    Public Sub AssignMaterial(ByVal inMod As DX.cGraphicsModel)
        Dim mat As New Microsoft.DirectX.Direct3D.Material
        mat.Specular = Color.FromArgb(100, 228, 128, 228)
        inMod.Meshes.Material = mat
    End Sub
    ''' <summary>
    ''' Every tag maps to grey as an ARGB integer, except Deck, which maps to red.
    ''' </summary>
    Public Function GetColorForObjectTag(ByVal inObj As cBridgeComponent, inTag As BridgeObjectDisplayTags) As Integer
        Select Case inTag
            Case BridgeObjectDisplayTags.Beam
                Return Color.Gray.ToArgb
            Case BridgeObjectDisplayTags.Cable
                Return Color.Gray.ToArgb
            Case BridgeObjectDisplayTags.Deck
                Return Color.Red.ToArgb
            Case BridgeObjectDisplayTags.Footing
                Return Color.Gray.ToArgb
            Case BridgeObjectDisplayTags.None
                Return Color.Gray.ToArgb
            Case BridgeObjectDisplayTags.Pier
                Return Color.Gray.ToArgb
            Case BridgeObjectDisplayTags.Piles
                Return Color.Gray.ToArgb
            Case BridgeObjectDisplayTags.Pylon
                Return Color.Gray.ToArgb
            Case Else
                Return Color.Gray.ToArgb
        End Select
    End Function


    Public Class PropertyNameSorter
        Inherits cPropertyNameSorterBase
        Public Sub New()
            MyBase.New()
            Me.SortOrder = {}
        End Sub
    End Class

    ''' <summary>
    ''' Each nested attribute class returns this class from MyType to its base class.
    ''' </summary>
    Public Class cDescriptionAttribute
        Inherits cDescriptionAttributeBase
        Public Sub New(ByVal Description As String)
            MyBase.New(Description)
        End Sub
        Protected Overrides ReadOnly Property MyType() As Type
            Get
                Return GetType(cDisplaySettingsPiping)
            End Get
        End Property
    End Class

    Public Class cCategoryAttribute
        Inherits cCategoryAttributeBase
        Public Sub New(ByVal CategoryData As String)
            MyBase.New(CategoryData)
        End Sub
        Protected Overrides ReadOnly Property MyType() As Type
            Get
                Return GetType(cDisplaySettingsPiping)
            End Get
        End Property
        ''' <summary>
        ''' Looks up the category text through cI18N.GT, passing the category and this class's full
        ''' type name.
        ''' </summary>
        Public ReadOnly Property Description As String
            Get
                Return cI18N.GT(Me.Category, MyType.FullName)
            End Get
        End Property
    End Class

    Public Class cDisplayNameAttribute
        Inherits cDisplayNameAttributeBase
        Public Sub New(ByVal DisplayText As String)
            MyBase.New(DisplayText)
        End Sub
        Protected Overrides ReadOnly Property MyType() As Type
            Get
                Return GetType(cDisplaySettingsPiping)
            End Get
        End Property
    End Class


    Public Class cUserTableAttribute
        Inherits cUserTableAttributeBase
        ''' <summary>
        ''' Forwards the default field name, the visibility flag and the table-break repeat flag,
        ''' which defaults to False, to the base.
        ''' </summary>
        Public Sub New(ByVal DefaultUserFieldName As String, ByVal ShowField As Boolean, Optional ByVal RepeatFieldAtTableBreaks As Boolean = False)
            MyBase.New(DefaultUserFieldName, ShowField, RepeatFieldAtTableBreaks)
        End Sub
        Protected Overrides ReadOnly Property MyType() As Type
            Get
                Return GetType(cDisplaySettingsPiping)
            End Get
        End Property
    End Class

End Class
