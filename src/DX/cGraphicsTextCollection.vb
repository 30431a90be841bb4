' Keeps DXText values in a sorted dictionary under keys from a counter that only grows, and
' returns each new key to the caller. AddOneText fills one value, and when no third point is given
' it derives one from the first two. AddTexts copies every field from 1-based arrays without that
' derivation. Removal is by key, but the default property reads by position in key order.
Imports ZENLELIX.ZENLELIXCommon


Namespace DX
    <cClassID("42827be4-b36b-4da6-b629-d94a9344a4fa")> _
    Public Class cGraphicsTextCollection

        Private m_TextIndex As SortedDictionary(Of Integer, DXText)
        Private m_CurrentIndex As Integer

        Public Sub New()
            Me.m_TextIndex = New SortedDictionary(Of Integer, DXText)
            Me.m_CurrentIndex = 0
        End Sub

        ''' <summary>
        ''' index is a zero-based position in key order, not a key, so it shifts after removals.
        ''' </summary>
        Default Public ReadOnly Property CurrentDXText(ByVal index As Integer) As DXText
            Get
                Return Me.m_TextIndex.ElementAt(index).Value
            End Get
        End Property

        Public ReadOnly Property Size() As Integer
            Get
                Return Me.m_TextIndex.Count()
            End Get
        End Property

        Public Function AddOneText( _
                    ByVal Intext As String, _
                    ByVal x1 As Double, _
                    ByVal y1 As Double, _
                    ByVal z1 As Double, _
                    ByVal x2 As Double, _
                    ByVal y2 As Double, _
                    ByVal z2 As Double, _
                    ByVal Size As Double, _
                    ByVal Color As Integer, _
                    ByVal angle As Single, _
                    Optional ByVal x3 As Double = 0, _
                    Optional ByVal y3 As Double = 0, _
                    Optional ByVal z3 As Double = 0, _
                    Optional ByVal Align As Integer = 0) As Integer

            Dim currText As DXText

            currText.text = Intext
            currText.x1 = x1
            currText.y1 = y1
            currText.z1 = z1
            currText.x2 = x2
            currText.y2 = y2
            currText.z2 = z2
            currText.Size = Size
            currText.color = Color
            currText.angle = angle

            ' Zero for all three optional coordinates counts as none given, so the origin can't be
            ' passed as an explicit third point. The derived point is the midpoint raised in z by
            ' the segment length; for (0,0,0) to (6,8,0) it is (3,4,10).
            If x3 = 0 AndAlso y3 = 0 AndAlso z3 = 0 Then
                Dim dx As Double = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2 + (z2 - z1) ^ 2)
                currText.x3 = (x1 + x2) / 2
                currText.y3 = (y1 + y2) / 2
                currText.z3 = (z1 + z2) / 2 + dx
            Else
                currText.x3 = x3
                currText.y3 = y3
                currText.z3 = z3
            End If
            currText.Align = Align

            ' Stores under the counter value before the increment and returns that key.
            Me.m_CurrentIndex += 1
            Me.m_TextIndex.Add(Me.m_CurrentIndex - 1, currText)

            Return Me.m_CurrentIndex - 1
        End Function

        Public Function AddTexts( _
                            ByVal TotalTexts As Integer, _
                            ByVal Intext As String(), _
                            ByVal x1 As Single(), _
                            ByVal y1 As Single(), _
                            ByVal z1 As Single(), _
                            ByVal x2 As Single(), _
                            ByVal y2 As Single(), _
                            ByVal z2 As Single(), _
                            ByVal Size As Single(), _
                            ByVal Color As Integer(), _
                            ByVal angle As Single(), _
                            ByVal x3 As Single(), _
                            ByVal y3 As Single(), _
                            ByVal z3 As Single(), _
                            ByVal Align As Integer()) As Integer()

            ' Arrays are read 1-based, and indxFrom(i) receives the key for input i, with slot 0
            ' unused. A third point of 0,0,0 is stored as given here, unlike in AddOneText.
            Dim indxFrom(TotalTexts) As Integer
            Dim i As Integer
            Dim index As Integer = 0

            For i = 1 To TotalTexts
                index = index + 1
                Dim currText As DXText
                currText.text = Intext(index)
                currText.x1 = x1(index)
                currText.y1 = y1(index)
                currText.z1 = z1(index)
                currText.x2 = x2(index)
                currText.y2 = y2(index)
                currText.z2 = z2(index)
                currText.Size = Size(index)
                currText.color = Color(index)
                currText.angle = angle(index)
                currText.x3 = x3(index)
                currText.y3 = y3(index)
                currText.z3 = z3(index)
                currText.Align = Align(index)

                Me.m_CurrentIndex += 1
                Me.m_TextIndex.Add(Me.m_CurrentIndex - 1, currText)
                indxFrom(i) = Me.m_CurrentIndex - 1
            Next i

            Return indxFrom
        End Function

        Public Function RemoveText(ByVal Index As Integer) As Boolean
            ' An absent key leaves the dictionary unchanged; the result is True either way.
            Me.m_TextIndex.Remove(Index)
            Return True
        End Function

        Public Function RemoveTexts(ByVal TotalLines As Integer, ByVal Index As Integer()) As Boolean
            Dim k As Integer

            ' Index is read from 1 to TotalLines, matching the array AddTexts returns.
            For k = 1 To TotalLines
                Me.m_TextIndex.Remove(Index(k))
            Next

            Return True
        End Function

        Public Sub Dispose()
            Me.Finalize()
        End Sub

    End Class
End Namespace
