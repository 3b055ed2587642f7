' Provides a modal property-grid editor for RWProperty values. EditValue passes the current object
' to RWPropertyForm and shows it as a dialog. On OK it builds a new RWProperty of the form value's
' control type and copies only the setting group that matches that type: number, text or mask. On
' any other result the incoming object itself is returned, with its DialogResult set to Cancel.
' The form is disposed in every case.
Option Explicit On
Imports System.Drawing.Design
Imports System.ComponentModel

Friend Class RWPropertyUIEditor
    Inherits UITypeEditor
    '-------------------------------------------------------------------------------
    'モーダル形式を返す
    '-------------------------------------------------------------------------------
    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As UITypeEditorEditStyle
        ' Modal makes the grid offer a button that opens EditValue rather than an inline
        ' drop-down.
        Return UITypeEditorEditStyle.Modal
    End Function
    '-------------------------------------------------------------------------------
    'エディタフォームの表示
    '-------------------------------------------------------------------------------
    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, _
                                        ByVal provider As IServiceProvider, _
                                        ByVal value As Object) As Object
        Dim saveValue As Object
        Dim formSource As RWPropertyForm
        Dim oFromValue As RWProperty = Nothing
        Dim oToValue As RWProperty = Nothing
        formSource = Nothing
        ' Starting with the incoming value means a non-OK dialog hands the grid back the same
        ' object.
        saveValue = value
        Try
            formSource = New RWPropertyForm
            ' A value of another type makes CType throw, while Nothing passes the cast and is
            ' rejected just below.
            oFromValue = CType(value, RWProperty)
            If oFromValue Is Nothing Then
                Throw New Exception("プロパティの値が取得できません。")
            End If
            ' Set before showing the form, so the original carries Cancel unless replaced by the
            ' OK path.
            oFromValue.DialogResult = RWProperty.geDialogResult.Cancel
            formSource.Value = oFromValue
            If formSource.ShowDialog = DialogResult.OK Then
                oFromValue = formSource.Value
                ' The result is a fresh instance, not the form's object; fields outside the copied
                ' group keep whatever the constructor gives them.
                oToValue = New RWProperty(oFromValue.CntlType)
                oToValue.DialogResult = RWProperty.geDialogResult.OK
                ' For example, a glNumber value copies only the C01 settings; a CntlType matching
                ' none of the three branches returns a new object with only DialogResult set.
                If oToValue.CntlType = RWProperty.geCntlType.glNumber Then
                    oToValue.C01_HighlightText = oFromValue.C01_HighlightText
                    oToValue.C01_Value = oFromValue.C01_Value
                    oToValue.C01_MinValue = oFromValue.C01_MinValue
                    oToValue.C01_MaxValue = oFromValue.C01_MaxValue
                    oToValue.C01_Format = oFromValue.C01_Format
                    oToValue.C01_DisplayFormat = oFromValue.C01_DisplayFormat
                    oToValue.C01_ClipMode = oFromValue.C01_ClipMode
                    oToValue.C01_ShowContextMenu = oFromValue.C01_ShowContextMenu
                ElseIf oToValue.CntlType = RWProperty.geCntlType.glText Then
                    oToValue.C02_AllowSpace = oFromValue.C02_AllowSpace
                    oToValue.C02_MaxLength = oFromValue.C02_MaxLength
                    oToValue.C02_HighlightText = oFromValue.C02_HighlightText
                    oToValue.C02_LengthAsByte = oFromValue.C02_LengthAsByte
                    oToValue.C02_Format = oFromValue.C02_Format
                    oToValue.C02_Text = oFromValue.C02_Text
                    oToValue.C02_ShowContextMenu = oFromValue.C02_ShowContextMenu
                    oToValue.C02_ImeMode = oFromValue.C02_ImeMode
                    oToValue.C02_IMEStatus = oFromValue.C02_IMEStatus
                ElseIf oToValue.CntlType = RWProperty.geCntlType.glMask Then
                    oToValue.C03_Format = oFromValue.C03_Format
                    oToValue.C03_HighlightText = oFromValue.C03_HighlightText
                    oToValue.C03_AllowSpace = oFromValue.C03_AllowSpace
                    oToValue.C03_ClipMode = oFromValue.C03_ClipMode
                    oToValue.C03_ShowContextMenu = oFromValue.C03_ShowContextMenu
                    oToValue.C03_ImeMode = oFromValue.C03_ImeMode
                    oToValue.C03_PromptChar = oFromValue.C03_PromptChar
                End If
                saveValue = oToValue
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs after OK, cancel or an exception, so the form is always disposed.
            If formSource IsNot Nothing Then
                formSource.Dispose()
                formSource = Nothing
            End If
        End Try
        ' Either the original object or the newly built copy.
        Return saveValue
    End Function
End Class
