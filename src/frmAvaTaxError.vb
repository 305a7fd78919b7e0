' Dialog that shows an error of the tax service: the caption names the step that failed, and a
' read-only text area holds the message and, when the service sent one, its error code and text.
Imports Avalara.AvaTax.RestClient

Public Class frmAvaTaxError
    Inherits Form

    Friend ReadOnly txtError As New TextBox
    Friend ReadOnly btnOK As New Button

    Public Sub New(ByVal Title As String, ByVal Err As AvaTaxError)
        Text = Title
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New System.Drawing.Size(420, 220)
        txtError.SetBounds(12, 12, 396, 160)
        txtError.Multiline = True
        txtError.ReadOnly = True
        txtError.ScrollBars = ScrollBars.Vertical
        txtError.Text = Err.Message
        If Err.error IsNot Nothing Then
            txtError.Text = txtError.Text & vbCrLf & vbCrLf & "Error code: " & Err.error.code & vbCrLf & Err.error.message
        End If
        btnOK.SetBounds(333, 184, 75, 25)
        btnOK.Text = "OK"
        btnOK.DialogResult = DialogResult.OK
        AcceptButton = btnOK
        Controls.AddRange({txtError, btnOK})
    End Sub

End Class
