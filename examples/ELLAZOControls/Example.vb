Imports System.Windows.Forms
Imports ZENLELIX.ExtendedTemplates

' A number box and a combo box; closing the form prints whether each was edited.
Module Example
    Sub Main()
        Dim number As New ELLAZOTextBox With {.IsNumber = True, .Text = "10", .Left = 10, .Top = 10}
        Dim combo As New ELLAZOComboBox With {.Left = 10, .Top = 40}
        combo.Items.AddRange({"Pipes", "Tubes", "Plates"})
        combo.Text = "Pipes"
        ' Setting the first text counts as an edit; the example starts untouched.
        combo.Edited = False
        Dim f As New Form With {.Text = "ELLAZO controls"}
        f.Controls.AddRange({number, combo})
        AddHandler f.FormClosed, Sub() Console.WriteLine("number Edited={0}, combo Edited={1}", number.Edited, combo.Edited)
        Application.Run(f)
    End Sub
End Module
