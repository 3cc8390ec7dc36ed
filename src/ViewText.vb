' A dialog that shows a text in a read-only box, with a Close button.
Public Class ViewText
    Inherits Form

    Dim txtView As New TextBox

    Public Sub New()
        Dim btnClose As New Button
        Text = "ROI"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(480, 360)
        txtView.Multiline = True
        txtView.ReadOnly = True
        txtView.SetBounds(10, 10, 460, 305)
        txtView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        btnClose.SetBounds(395, 325, 75, 25)
        btnClose.Text = "Close"
        btnClose.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnClose.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {txtView, btnClose})
        CancelButton = btnClose
    End Sub

    ''' <summary>
    ''' Shows Data; with Wrap the lines wrap to the box, otherwise they scroll sideways.
    ''' </summary>
    Public Sub TextData(ByVal Data As String, ByVal Wrap As Boolean)
        txtView.WordWrap = Wrap
        txtView.ScrollBars = If(Wrap, ScrollBars.Vertical, ScrollBars.Both)
        txtView.Text = Data
    End Sub
End Class
