''' <summary>
''' The library's one short example: RWText boxes set up differently, and a PropertyGrid on the
''' first box, whose XPropValue row opens the property dialog as a designer would.
''' </summary>
Public Class ExampleForm
    Inherits Form

    Public Shared Sub Main()
        Application.Run(New ExampleForm)
    End Sub

    Public Sub New()
        Dim txtDigits As New RWText With {.Format = "9", .MaxLength = 5}
        Dim txtKana As New RWText With {.Format = "K", .LengthAsByte = True, .MaxLength = 10, .ShowContextMenu = True}
        Dim txtFree As New RWText
        Dim grdProperty As New PropertyGrid With {.SelectedObject = txtDigits}
        Me.Text = "RWText"
        Me.ClientSize = New Size(560, 420)
        txtDigits.SetBounds(10, 10, 200, 20)
        txtKana.SetBounds(10, 40, 200, 20)
        txtFree.SetBounds(10, 70, 200, 20)
        grdProperty.SetBounds(220, 10, 330, 400)
        Me.Controls.AddRange(New Control() {txtDigits, txtKana, txtFree, grdProperty})
    End Sub
End Class
