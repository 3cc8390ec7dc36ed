' A small dialog that asks for one value: the prompt, a text box holding the default, OK and
' Cancel. OK accepts only a number of the given type within min..max; otherwise it says so and
' the dialog stays open.
Public Class InputForm
    Inherits Form

    Public Enum ValueType
        tSingle
    End Enum

    Dim txtValue As New TextBox
    Dim sMax, sMin As Single

    Public Sub New(ByVal Prompt As String, ByVal DefaultText As String, ByVal Title As String, _
    ByVal Max As Single, ByVal Min As Single, ByVal Kind As ValueType)
        Dim lblPrompt As New Label
        Dim btnOK As New Button
        Dim btnCancel As New Button
        sMax = Max
        sMin = Min
        Text = Title
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(340, 110)
        lblPrompt.SetBounds(10, 10, 320, 30)
        lblPrompt.Text = Prompt
        txtValue.SetBounds(10, 45, 320, 20)
        txtValue.Text = DefaultText
        btnOK.SetBounds(170, 75, 75, 25)
        btnOK.Text = "OK"
        btnCancel.SetBounds(255, 75, 75, 25)
        btnCancel.Text = "Cancel"
        btnCancel.DialogResult = DialogResult.Cancel
        AddHandler btnOK.Click, AddressOf btnOK_Click
        Controls.AddRange(New Control() {lblPrompt, txtValue, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim value As Single
        If Single.TryParse(txtValue.Text, value) AndAlso value >= sMin AndAlso value <= sMax Then
            DialogResult = DialogResult.OK
        Else
            MsgBox("Please enter a number from " & sMin & " to " & sMax, MsgBoxStyle.Exclamation, Text)
        End If
    End Sub

    Public ReadOnly Property ToSingle() As Single
        Get
            Return CSng(txtValue.Text)
        End Get
    End Property
End Class
