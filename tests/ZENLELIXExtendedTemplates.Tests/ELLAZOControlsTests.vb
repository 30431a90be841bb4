''' <summary>
''' The ELLAZO text and combo boxes are tested on a real shown form, with focus moved between the
''' control and a plain second text box. The number-box test checks that a typed negative decimal
''' survives leaving the box and that Edited is set after a change. It also checks that Edited is
''' clear when a visit ends with the text it began with, and that each visit raises Enter and
''' LostFocus. The combo test checks that Edited follows its text against the starting value.
''' </summary>
Public Class ELLAZOControlsTests

    ' Shows the control on a form with a second box, so focus moves in and out as a user's would.
    Private Shared Function ShowOnForm(ByVal ctl As Control, ByRef other As TextBox) As Form
        Dim f As New Form
        other = New TextBox With {.Top = 40}
        f.Controls.Add(ctl)
        f.Controls.Add(other)
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    <Fact>
    Public Sub NumberBoxKeepsTypedNumberFlagsOnlyARealChangeAndRaisesEnterAndLostFocus()
        ' Shown blank, as a new box is, and entered first.
        Dim box As New ELLAZOTextBox With {.IsNumber = True}
        Dim other As TextBox = Nothing
        Dim entered = 0, left = 0
        AddHandler box.Enter, Sub() entered += 1
        AddHandler box.LostFocus, Sub() left += 1
        Using f = ShowOnForm(box, other)
            box.Focus()
            ' A lone minus sign comes first, as typing would give, before the full number.
            box.Text = "-"
            box.Text = "-3.25"
            other.Focus()
            Assert.Equal("-3.25", box.Text)
            Assert.True(box.Edited)

            box.Focus()
            box.Text = "7"
            box.Text = "-3.25"
            other.Focus()
            Assert.False(box.Edited)
            ' Two visits were made, each with one Enter and one LostFocus.
            Assert.Equal({2, 2}, {entered, left})
        End Using
    End Sub

    <Fact>
    Public Sub ComboBoxSetsAndClearsEdited()
        Dim combo As New ELLAZOComboBox With {.Text = "Pipes"}
        Dim other As TextBox = Nothing
        Using f = ShowOnForm(combo, other)
            combo.Focus()
            combo.Text = "Tubes"
            Assert.True(combo.Edited)
            combo.Text = "Pipes"
            Assert.False(combo.Edited)
        End Using
    End Sub

End Class
