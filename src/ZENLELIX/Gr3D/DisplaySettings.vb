Namespace Global.ZENLELIX.NAUtil.Gr3D

    Public Enum eModelViewTypes
        Solid = 0
        Wire = 1
        Outline = 2
        HiddenAndSolid = 3
    End Enum

    ''' <summary>How one object is drawn: fill and line colours, or the colours of its points.</summary>
    Public Class cObjDisplayOpt
        Public FillColor As Color
        Public LineColor As Color
        Public UsePointColor As Boolean
    End Class

    ''' <summary>Drawing sizes, in model units.</summary>
    Public Class cDisplaySizes
        ''' <summary>
        ''' No initializers, so every size is 0 until set; InititializeDefaults installs such a
        ''' fresh zeroed object.
        ''' </summary>
        Public ShrinkOffset As Double, AxisLength As Double, PointSymbSize As Double, PointTextOffset As Double
        Public SegmentTextOffset As Double, SlectedPipeDiaFactor As Double, ReactionArrowLength As Double
    End Class

    Public Class cVisibleEntities
        Public Axis As Boolean
    End Class

    ''' <summary>What the views show and how; InititializeDefaults sets the defaults.</summary>
    Public Class cDisplaySettings
        Public ShowColorScale As Boolean, ShowMultiWidows As Boolean, ShowFrames As Boolean, ShowPipes As Boolean, ShowLinks As Boolean
        Public AutoAssignBend As Boolean, AutoAssignReducer As Boolean
        Public Sizes As cDisplaySizes
        Public MeshPrefs As cMeshPrefs
        Public VisibleEnities As cVisibleEntities
        Public UseDXMesh As Boolean
        Public UsePointColors As Boolean
        Public UseDevelopedCords As Boolean
        Public ModelViewType As eModelViewTypes

        ''' <summary>
        ''' The call is virtual: a derived override runs from here, before the derived class's own
        ''' field initializers and constructor body have run.
        ''' </summary>
        Public Sub New()
            InititializeDefaults()
        End Sub

        ''' <summary>Everything shown, solid view with the axis, DirectX meshes, one colour per object.</summary>
        Public Overridable Sub InititializeDefaults()
            ShowColorScale = True : ShowMultiWidows = True : ShowFrames = True : ShowPipes = True : ShowLinks = True
            AutoAssignBend = False : AutoAssignReducer = False
            ' New objects replace the old ones, so calling this again drops earlier changes to
            ' sizes, mesh preferences and visible entities, while a caller still holding the old
            ' objects keeps them unchanged.
            Sizes = New cDisplaySizes
            MeshPrefs = New cMeshPrefs
            VisibleEnities = New cVisibleEntities With {.Axis = True}
            UseDXMesh = True : UsePointColors = False : UseDevelopedCords = False
            ModelViewType = eModelViewTypes.Solid
        End Sub

        Public Function GetObjectDisplayProps(ByVal inLineClr As Color, ByVal inFillClr As Color) As cObjDisplayOpt
            ' A new object on each call; UsePointColor is copied from UsePointColors at call time,
            ' so a later change to the setting does not reach objects already handed out.
            Return New cObjDisplayOpt With {.LineColor = inLineClr, .FillColor = inFillClr, .UsePointColor = UsePointColors}
        End Function
    End Class

End Namespace
