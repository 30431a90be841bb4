' Extends ComboBox to snapshot its text each time it gains focus and, on every text change, set
' Edited to whether the text differs from that snapshot, so typing the original value back clears
' the flag.
Imports System.Windows
Imports System.Windows.Forms

Public Class ELLAZOComboBox
    Inherits ComboBox

    Private m_PreviousValue As String

    Private _Edited As Boolean
    Public Property Edited() As Boolean
        Get
            Return _Edited
        End Get
        Set(value As Boolean)
            _Edited = value
        End Set
    End Property


    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        MyBase.OnEnter(e)

        m_PreviousValue = Me.Text

    End Sub


    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        MyBase.OnTextChanged(e)

        If m_PreviousValue <> Me.Text Then
            Edited = True
        Else
            Edited = False
        End If


    End Sub



End Class
