' Describes one drawn symbol (text, two 3D points, size, color, angle and style) and hit-tests it
' in screen space against a stored rectangle. A caller arms the test with SetHitTestParameter,
' passing the screen rectangle the symbol occupies. Until then both PerformHitTest overloads
' return False. cSymbolStyle only holds a font name, a letter, a size and a color.
Imports System.Drawing
Imports System.Drawing.Color

Namespace DX
    Public Class cGraphicsSymbol
        Friend Property text As String
        Friend Property x1 As Double
        Friend Property y1 As Double
        Friend Property z1 As Double
        Friend Property x2 As Double
        Friend Property y2 As Double
        Friend Property z2 As Double
        Friend Property Size As Double
        Friend Property color As Integer
        Friend Property angle As Double
        Friend Property Style As eSymbolTypes
        ''' <summary>
        ''' Screen rectangle used by both hit tests; it matters only while check is True.
        ''' </summary>
        Friend rect As Rectangle
        Friend check As Boolean

        Sub New()
            Me.text = ""
            Me.x1 = 0
            Me.y1 = 0
            Me.z1 = 0
            Me.x2 = 0
            Me.y2 = 0
            Me.z2 = 0
            Me.Size = 0
            Me.color = 0
            Me.angle = 0
            Me.check = False
            Me.rect = New Rectangle(0, 0, 0, 0)
            Me.Style = eSymbolTypes.Normal
        End Sub

        ''' <summary>
        ''' Turning the test on stores inRect. Turning it off keeps the old rectangle but disables
        ''' both tests. Omitting inRect with inCheck True stores an empty rectangle, which contains
        ''' no point.
        ''' </summary>
        Public Function SetHitTestParameter(ByVal inCheck As Boolean, Optional ByVal inRect As Rectangle = Nothing) As Boolean
            If inCheck Then
                Me.check = inCheck
                Me.rect = inRect
            Else
                Me.check = inCheck
            End If
            Return True
        End Function

        Public Function PerformHitTest(ByVal x As Integer, ByVal y As Integer, ByRef minDistance As Double) As Boolean
            If Me.check Then
                If Me.rect.Contains(x, y) Then
                    ' Distance from the point to the rectangle centre. For rect (10,10,20,20) and
                    ' point (12,14), the centre is (20,20), so the distance is sqrt(8² + 6²) = 10.
                    minDistance = Math.Sqrt((Me.rect.X + Me.rect.Width / 2 - x) ^ 2 + (Me.rect.Y + Me.rect.Height / 2 - y) ^ 2)
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' The drag rectangle spans (x1,y1) and (x2,y2) whichever way it was dragged. Only the
        ''' symbol's top-left corner is tested. minDistance is the distance from the symbol centre
        ''' to the nearer drag corner.
        ''' </summary>
        Public Function PerformHitTest(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByRef minDistance As Double) As Boolean
            If Me.check Then
                ' Rectangle.Contains excludes the right and bottom edges, so a symbol corner lying
                ' exactly on them is not inside.
                Dim rect = New Rectangle(Math.Min(x1, x2), Math.Min(y1, y2), Math.Abs(x2 - x1), Math.Abs(y2 - y1))
                If rect.Contains(Me.rect.Location.X, Me.rect.Location.Y) Then
                    Dim minDistance1 As Double = Math.Sqrt((Me.rect.X + Me.rect.Width / 2 - x1) ^ 2 + (Me.rect.Y + Me.rect.Height / 2 - y1) ^ 2)
                    Dim minDistance2 As Double = Math.Sqrt((Me.rect.X + Me.rect.Width / 2 - x2) ^ 2 + (Me.rect.Y + Me.rect.Height / 2 - y2) ^ 2)
                    minDistance = Math.Min(minDistance1, minDistance2)
                    Return True
                End If
            End If
            Return False
        End Function
    End Class

    Public Class cSymbolStyle
        Public Size As Single
        Public FontName As String
        Public Color As Color
        Public Letter As String

        Public Sub New(ByVal inFontName As String, ByVal inLetter As String, ByVal insize As Single, ByVal inColor As Color)
            Me.FontName = inFontName
            Me.Size = insize
            Me.Color = inColor
            Me.Letter = inLetter
        End Sub
    End Class

End Namespace
