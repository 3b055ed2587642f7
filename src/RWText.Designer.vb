Partial Class RWText

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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
        MyBase.Dispose(disposing)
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
