Partial Class RWText

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean) '異なるオーバーロードが提供されるためOverridable
        If Not mbDisposed Then
            'リソースの解放処理を行う
            If m_ContextMenu IsNot Nothing Then
                m_ContextMenu.Dispose()
                m_ContextMenu = Nothing
            End If
            If m_PropValue IsNot Nothing Then
                m_PropValue.Dispose()
                m_PropValue = Nothing
            End If

            Me.mbDisposed = True
        End If
    End Sub

    Private Sub InitializeComponent()
        '
        'RWTextBox
        '
        Me.SuspendLayout()

        Me.Name = "XCOM025C02"
        Me.ResumeLayout(False)
    End Sub

End Class
