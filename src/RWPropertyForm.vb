''' <summary>
''' Dialog that RWPropertyUIEditor opens for XPropValue: a PropertyGrid on a copy of the value,
''' with OK and Cancel. OK hands back the edited copy; Cancel leaves the value passed in as it was.
''' </summary>
Friend Class RWPropertyForm
    Inherits Form
    Private m_Grid As New PropertyGrid
    Private m_OKButton As New Button
    Private m_CancelButton As New Button

    Public Sub New()
        Me.Text = "XPropValue"
        Me.ClientSize = New Size(360, 440)
        m_Grid.SetBounds(0, 0, 360, 400)
        m_Grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        m_OKButton.Text = "OK"
        m_OKButton.DialogResult = DialogResult.OK
        m_OKButton.SetBounds(190, 408, 75, 25)
        m_CancelButton.Text = "キャンセル"
        m_CancelButton.DialogResult = DialogResult.Cancel
        m_CancelButton.SetBounds(275, 408, 75, 25)
        m_OKButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        m_CancelButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.AcceptButton = m_OKButton
        Me.CancelButton = m_CancelButton
        Me.Controls.AddRange(New Control() {m_Grid, m_OKButton, m_CancelButton})
    End Sub

    Public Property Value() As RWProperty
        Get
            Return CType(m_Grid.SelectedObject, RWProperty)
        End Get
        Set(ByVal value As RWProperty)
            ' The grid edits a copy, so that Cancel leaves the object passed in unchanged.
            Dim oCopy As New RWProperty(value.CntlType)
            For Each oProp As PropertyDescriptor In TypeDescriptor.GetProperties(value)
                If Not oProp.IsReadOnly Then oProp.SetValue(oCopy, oProp.GetValue(value))
            Next
            m_Grid.SelectedObject = oCopy
        End Set
    End Property
End Class
