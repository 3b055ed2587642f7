''' <summary>
''' Checks that editing XPropValue in its dialog applies the edited settings to the RWText on OK,
''' and leaves both the box and its settings untouched on Cancel. EditInDialog follows the same path
''' a PropertyGrid takes and answers the modal dialog from a timer tick.
''' </summary>
Public Class RWPropertyUIEditorTests

    ''' <summary>
    ''' Edits the box's XPropValue as a PropertyGrid does: the editor it names, its EditValue, the
    ''' result assigned back. The dialog is answered once shown: its grid's object is edited and OK
    ''' or Cancel pressed.
    ''' </summary>
    Private Shared Sub EditInDialog(ByVal box As RWText, ByVal edit As Action(Of RWProperty), ByVal ok As Boolean)
        ' The editor is the one named by the Editor attribute on RWProperty, found through the
        ' value's type.
        Dim editor = CType(TypeDescriptor.GetEditor(box.XPropValue, GetType(UITypeEditor)), UITypeEditor)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ' EditValue shows the dialog modally, so this tick runs inside
                                   ' the dialog's loop. The newest open form is taken, and a tick
                                   ' that comes before the dialog is shown finds no grid and waits
                                   ' for the next one.
                                   Dim dialog As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                                   Dim grid As PropertyGrid = dialog.Controls.OfType(Of PropertyGrid)().FirstOrDefault()
                                   If grid Is Nothing Then Return
                                   ' The timer is stopped first so the edit and the button click
                                   ' happen only once.
                                   timer.Stop()
                                   edit(CType(grid.SelectedObject, RWProperty))
                                   CType(If(ok, dialog.AcceptButton, dialog.CancelButton), Button).PerformClick()
                               End Sub
        timer.Start()
        ' The result is assigned back as a grid does. After Cancel the test expects nothing to
        ' change.
        box.XPropValue = CType(editor.EditValue(Nothing, Nothing, box.XPropValue), RWProperty)
        timer.Dispose()
    End Sub

    <Fact>
    Public Sub DialogOkAppliesTheEditedSettingsAndCancelChangesNothing()
        Dim box As New RWText With {.Text = "xyz"}
        Using ShowForm(box)
            EditInDialog(box, Sub(settings) settings.C02_Format = "9", False)
            Assert.Equal({"", "xyz", ""}, {box.Format, box.Text, box.XPropValue.C02_Format})
            EditInDialog(box, Sub(settings)
                                  settings.C02_Format = "A"
                                  settings.C02_MaxLength = 3
                                  settings.C02_Text = "abcd"
                                  settings.C02_HighlightText = False
                                  settings.C02_AllowSpace = False
                                  settings.C02_ShowContextMenu = True
                                  settings.C02_ImeMode = ImeMode.Hiragana
                                  settings.C02_IMEStatus = RWText.geImeConvertStatus.gnConvertOff
                              End Sub, True)
            ' Format A uppercases "abcd" and the new limit of 3 cuts it, giving "ABC".
            Assert.Equal({"A", "ABC"}, {box.Format, box.Text})
            Assert.Equal(3, box.MaxLength)
            Assert.Equal({False, False, True}, {box.HighlightText, box.AllowSpace, box.ShowContextMenu})
            Assert.Equal(ImeMode.Hiragana, box.ImeMode)
            Assert.Equal(RWText.geImeConvertStatus.gnConvertOff, box.IMEStatus)
        End Using
    End Sub

End Class
