Imports Microsoft.DirectX

Namespace DX

    ''' <summary>One text of a cGraphicsTextCollection: anchor points, size, colour, angle and alignment.</summary>
    Public Structure DXText
        Public text As String
        Public x1, y1, z1, x2, y2, z2, x3, y3, z3 As Double
        Public Size As Double
        Public color As Integer
        Public angle As Double
        ''' <summary>-1 left, 0 centre, otherwise right.</summary>
        Public Align As Integer
    End Structure

    Public Structure snpPoint
        Public x, y, z As Double
        Public alive As Boolean
        Public Style As Integer
    End Structure

    Public Structure snpEdge
        Public NodeI, NodeJ As Integer
        Public alive As Boolean
        Public Style As Integer
    End Structure

    ''' <summary>A snap marker drawn as lines between pixel offsets.</summary>
    Public Structure snpStyle
        Public NumberPoints, NumberLines As Integer
        Public x(), y() As Integer
        Public NodeI(), NodeJ() As Integer
        Public clr As Integer
    End Structure

    Public Enum eSymbolTypes
        Normal
    End Enum

    ''' <summary>View codes compared with cGraphicsDX.m_OrthoView (3 is the isometric view).</summary>
    Public Enum viewEnum
        eViewTheta3DView = 3
        eViewThetaSoftTopView = 5
        eViewThetaSoftBottomView = 6
    End Enum

    Public Enum ViewType
        Tplane = 7
    End Enum

    Public Class cDXLight
        Public Enabled As Boolean
        Public LightType As Direct3D.LightType
        Public Ambient, Diffuse, Specular As Color
        Public Direction, Position As Vector3
        Public Range, InnerConeAngle, OuterConeAngle, Falloff, Attenuation0 As Single
    End Class

    ''' <summary>A loaded mesh model; nothing is loaded into it by this renderer.</summary>
    Public Class cGraphicsMesh
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Class cGraphicsDX

        Public Enum eOrtho
            ISO = 3
            ISO2 = 4
        End Enum

        ''' <summary>The camera state saved before the device is rebuilt.</summary>
        Public Structure sDXSettings
            Public m_DXPreviousEye, m_DXPreviousFocus As Vector3
            Public m_DXPreviousCurrentDX, m_DXPreviousCurrentDY, m_DXPreviousHeight, m_DXPreviousWidth, m_DXPreviousZoomFactor As Single
        End Structure
    End Class

End Namespace
