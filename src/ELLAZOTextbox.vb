' Extends TextBox to record, when focus leaves, whether the text changed since focus arrived. When
' IsNumber is set, it also rejects non-numeric input by showing an error and restoring the last
' accepted number from mValue. OnEnter takes the snapshot and seeds mValue, OnTextChanged checks
' each edit, and OnLostFocus checks once more.
Imports System.Windows
Imports System.Windows.Forms

Public Class ELLAZOTextBox
    Inherits TextBox

    Private mValue As Double = 0
    ''' <summary>
    ''' True only while the OnTextChanged error box is open, so OnLostFocus does not show a second
    ''' box.
    ''' </summary>
    Private mMessageVisible As Boolean

    Private m_PreviousValue As String

    Private _IsNumber As Boolean
    Public Property IsNumber() As Boolean
        Get
            Return _IsNumber
        End Get
        Set(value As Boolean)
            _IsNumber = value
        End Set
    End Property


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
        'VB6 equivalent to OnEnter was OnClick

        m_PreviousValue = Me.Text


        If Me.Text.Trim() <> "" Then
            If IsNumber Then
                mValue = CType(Me.Text, Double)
            End If

        End If
        MyBase.OnEnter(e)

    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        If IsNumber Then
            Dim s As String = Me.Text.Trim()
            ' Blank text, a lone "-" and a lone "." are let through so values like -3 or .5 can be
            ' typed a character at a time.
            If s <> "" AndAlso s <> "-" AndAlso s <> "." Then
                If Not IsNumeric(Me.Text) Then
                    mMessageVisible = True
                    MessageBox.Show("Please enter a numeric value.", "Invalid Value", _
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    mMessageVisible = False
                    ' Restores the last accepted number, e.g. "12" after typing "12x"; this
                    ' re-enters OnTextChanged with valid text, which raises no message.
                    Me.Text = mValue.ToString()
                End If
                mValue = CType(Me.Text, Double)
            End If

            MyBase.OnTextChanged(e)
        Else
            MyBase.OnTextChanged(e)
        End If
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        If m_PreviousValue <> Me.Text Then
            Edited = True
        Else
            Edited = False
        End If
        If IsNumber Then
            If Not IsNumeric(Me.Text) AndAlso Not mMessageVisible Then
                MessageBox.Show("Please enter a numeric value.", "Invalid Value", _
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.Text = mValue.ToString()
            End If

        End If
        MyBase.OnLostFocus(e)
    End Sub

End Class
