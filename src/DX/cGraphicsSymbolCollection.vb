' Keeps symbols in a sorted dictionary under keys from a counter that only grows, and runs hit
' tests over all of them. The add methods build cGraphicsSymbol objects and return their keys.
' Removal is by key, but the default property reads by position in key order, so after a removal
' keys and positions no longer match. The hit tests call each symbol's own test, which reports a
' hit only after that symbol's rectangle has been set. Dispose only marks the object as disposed.
Imports Microsoft.DirectX.Direct3D

Namespace DX
    Public Class cGraphicsSymbolCollection
        Implements IDisposable ' the class will allow our own cleanup


        Private m_D3DDev As Device
        Private m_SymbolIndex As SortedDictionary(Of Integer, cGraphicsSymbol)
        Private m_CurrentIndex As Integer

        Public Sub New(ByVal CurrentD3DDev As Device)
            Me.m_SymbolIndex = New SortedDictionary(Of Integer, cGraphicsSymbol)
            Me.m_CurrentIndex = 0
            m_D3DDev = CurrentD3DDev
        End Sub

        ''' <summary>
        ''' index is a zero-based position in key order, not a key. After key 0 is removed, item 0
        ''' is the symbol added second.
        ''' </summary>
        Default Public ReadOnly Property CurrentSymbol(ByVal index As Integer) As cGraphicsSymbol
            Get
                Return Me.m_SymbolIndex.ElementAt(index).Value
            End Get
        End Property

        Public ReadOnly Property Size() As Integer
            Get
                Return Me.m_SymbolIndex.Count()
            End Get
        End Property

        Public Function AddOneSymbol( _
                    ByVal Intext As String, _
                    ByVal x1 As Single, _
                    ByVal y1 As Single, _
                    ByVal z1 As Single, _
                    ByVal x2 As Single, _
                    ByVal y2 As Single, _
                    ByVal z2 As Single, _
                    ByVal Size As Single, _
                    ByVal Color As Integer, _
                    ByVal angle As Single) As Integer

            Dim currSym As cGraphicsSymbol
            currSym = New cGraphicsSymbol
            currSym.text = Intext
            currSym.x1 = x1
            currSym.y1 = y1
            currSym.z1 = z1
            currSym.x2 = x2
            currSym.y2 = y2
            currSym.z2 = z2
            currSym.Size = Size
            currSym.color = Color
            currSym.angle = angle

            Me.m_CurrentIndex += 1
            Me.m_SymbolIndex.Add(Me.m_CurrentIndex - 1, currSym)

            Return m_CurrentIndex - 1
        End Function

        ''' <summary>
        ''' This overload sets style and text but not color or angle, which keep the constructor's
        ''' 0.
        ''' </summary>
        Public Function AddOneSymbol(ByVal inStyle As eSymbolTypes, ByVal Intext As String, ByVal x1 As Single, ByVal y1 As Single, ByVal z1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal z2 As Single) As Integer
            Dim currSym As cGraphicsSymbol
            currSym = New cGraphicsSymbol
            currSym.x1 = x1
            currSym.y1 = y1
            currSym.z1 = z1
            currSym.x2 = x2
            currSym.y2 = y2
            currSym.z2 = z2
            currSym.Size = Size
            currSym.Style = inStyle
            currSym.text = Intext

            Me.m_CurrentIndex += 1
            Me.m_SymbolIndex.Add(Me.m_CurrentIndex - 1, currSym)

            Return Me.m_CurrentIndex - 1
        End Function

        Public Function AddSymbols( _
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
                            ByVal angle As Single()) As Integer()

            ' The input arrays are read 1-based, since index equals i on every pass. indxFrom(i)
            ' receives the key of input i, and slot 0 stays 0.
            Dim indxFrom(TotalTexts) As Integer
            Dim i As Integer
            Dim index As Integer = 0

            For i = 1 To TotalTexts
                index = index + 1
                Dim currSym As cGraphicsSymbol
                currSym = New cGraphicsSymbol
                currSym.text = Intext(index)
                currSym.x1 = x1(index)
                currSym.y1 = y1(index)
                currSym.z1 = z1(index)
                currSym.x2 = x2(index)
                currSym.y2 = y2(index)
                currSym.z2 = z2(index)
                currSym.Size = Size(index)
                currSym.color = Color(index)
                currSym.angle = angle(index)

                Me.m_CurrentIndex += 1
                Me.m_SymbolIndex.Add(Me.m_CurrentIndex - 1, currSym)
                indxFrom(i) = Me.m_CurrentIndex - 1
            Next i

            Return indxFrom
        End Function

        Public Function RemoveSymbol(ByVal Index As Integer) As Boolean
            ' An absent key leaves the dictionary unchanged; the result is True either way.
            Me.m_SymbolIndex.Remove(Index)
            Return True
        End Function

        Public Function RemoveSymbols(ByVal TotalLines As Integer, ByVal Index As Integer()) As Boolean
            Dim k As Integer

            ' Index is read from 1 to TotalLines, the layout AddSymbols returns.
            For k = 1 To TotalLines
                Me.m_SymbolIndex.Remove(Index(k))
            Next

            Return True
        End Function

        Public Function PerformHitTest(ByVal x As Integer, ByVal y As Integer, ByRef minDistance As Double) As Boolean
            ' Both arrays are 1-based: slot k holds the kth hit and slot 0 is unused. Count + 1
            ' slots therefore cover the case where every symbol is hit.
            Dim index(Me.m_SymbolIndex.Count) As Integer
            Dim diff(Me.m_SymbolIndex.Count) As Double
            Dim k As Integer = 0
            Dim index1 = 0
            For i = 0 To Me.m_SymbolIndex.Count - 1
                Dim cSym = Me.m_SymbolIndex.ElementAt(i).Value
                ' index1 is the symbol's 1-based position in key order, not its key.
                index1 = index1 + 1
                Dim diff1 As Double
                If cSym.PerformHitTest(x, y, diff1) Then
                    k = k + 1
                    index(k) = index1
                    diff(k) = diff1
                End If
            Next
            ' Trims both arrays to k + 1 slots so they hold only slot 0 and the hits.
            ReDim Preserve index(k)
            ReDim Preserve diff(k)

            If k > 0 Then
                ' Sorts diff(1..k) ascending and reorders index to match, so diff(1) is the
                ' smallest distance. For example, hits at distances 7 and 3 from positions 1 and 4
                ' become diff = 3, 7 and index = 4, 1.
                Array.Sort(Of Double, Integer)(diff, index, 1, k)
                minDistance = diff(1)
                Return True
            Else
                Return False
            End If

        End Function

        Public Function PerformHitTest(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Boolean
            Dim index(Me.m_SymbolIndex.Count) As Integer
            Dim diff(Me.m_SymbolIndex.Count) As Double
            Dim k As Integer = 0
            Dim idx = 0
            For i = 0 To Me.m_SymbolIndex.Count - 1
                Dim cSym = Me.m_SymbolIndex.ElementAt(i).Value
                ' Same scan as the point test, but each symbol is tested for its top-left corner
                ' lying inside the drag rectangle.
                idx = idx + 1
                Dim diff1 As Double
                If cSym.PerformHitTest(x1, y1, x2, y2, diff1) Then
                    k = k + 1
                    index(k) = idx
                    diff(k) = diff1
                End If
            Next
            ReDim Preserve index(k)
            ReDim Preserve diff(k)

            If k > 0 Then
                ' The sorted arrays stay local, so the result only tells whether any symbol lies
                ' inside the rectangle.
                Array.Sort(Of Double, Integer)(diff, index, 1, k)
                Return True
            Else
                Return False
            End If
        End Function

        Private disposedValue As Boolean        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Only the flag changes; the disposing branch holds no cleanup, and later calls change
            ' nothing.
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class
End Namespace
