<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Drives fPipingMain as a user does; modal dialogs are answered from a timer.</summary>
Friend Module DialogHelper

    ''' <summary>Answers the next shown dialog of type T: runs edit on it, then closes it with result.</summary>
    Friend Sub Answer(Of T As Form)(ByVal result As DialogResult, Optional ByVal edit As Action(Of T) = Nothing)
        Dim tm As New Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                Dim f = Application.OpenForms.OfType(Of T).FirstOrDefault()
                                If f Is Nothing OrElse Not f.Visible Then Return
                                tm.Stop()
                                edit?.Invoke(f)
                                f.DialogResult = result
                            End Sub
        tm.Start()
    End Sub

    Friend Function ShowDialogForm() As fPipingMain
        Dim f As New fPipingMain
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Friend Function ModelOf(ByVal f As fPipingMain) As cTemplateModel
        Return CType(GetType(fPipingMain).GetField("m_Model", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(f), cTemplateModel)
    End Function

    ''' <summary>Selects a category and type and adds the component with Define and Add, answered OK.</summary>
    Friend Sub DefineAndAdd(ByVal f As fPipingMain, ByVal category As Integer, ByVal type As Integer, Optional ByVal edit As Action(Of fObjectEditor) = Nothing)
        f.cboCompCat.SelectedIndex = category
        f.cboCompType.SelectedIndex = type
        Answer(DialogResult.OK, edit)
        f.btnDefineAdd.PerformClick()
    End Sub
End Module
