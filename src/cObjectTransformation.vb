''' <summary>
''' Mirror, scale, rotation (degrees, about the global axes) and move, applied in that order.
''' </summary>
Public Class cObjectTransformation
    Public Property MirrorXY As Boolean
    Public Property MirrorXZ As Boolean
    Public Property MirrorYZ As Boolean
    Public Property Sx As Double = 1
    Public Property Sy As Double = 1
    Public Property Sz As Double = 1
    Public Property Rx As Double
    Public Property Ry As Double
    Public Property Rz As Double
    Public Property Dx As Double
    Public Property Dy As Double
    Public Property Dz As Double

    Public Function Clone() As cObjectTransformation
        Return CType(Me.MemberwiseClone(), cObjectTransformation)
    End Function
End Class
