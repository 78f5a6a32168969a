' Plain stand-in for the sign-in: no user store exists in this code, so any user name is taken
' (the password is not checked). See README.md.
Imports MelreRia.LMS.Survey.CommBase

Public Class FrmUserCheckIn
    Inherits Form

    Private txtUser As New TextBox
    Private txtPassword As New TextBox
    Private lblMessage As New Label
    Private WithEvents btnOK As New Button

    Public Sub New(ByVal sysType As String)
        Dim btnCancel As New Button
        Text = "LMS-" & sysType & " 用户登录"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(280, 150)
        Controls.Add(New Label With {.Text = "用户名", .Location = New Point(20, 20), .AutoSize = True})
        Controls.Add(New Label With {.Text = "密码", .Location = New Point(20, 52), .AutoSize = True})
        txtUser.SetBounds(90, 16, 160, 20)
        txtPassword.SetBounds(90, 48, 160, 20)
        txtPassword.UseSystemPasswordChar = True
        lblMessage.SetBounds(20, 78, 240, 18)
        lblMessage.ForeColor = Color.Red
        btnOK.Text = "确定"
        btnOK.Location = New Point(60, 105)
        btnCancel.Text = "取消"
        btnCancel.Location = New Point(150, 105)
        btnCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {txtUser, txtPassword, lblMessage, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ''' <summary>1 when a user signed in (G_strUserName is set), 2 when the sign-in was cancelled.</summary>
    Public Shared Function userCheckIn(ByVal owner As IWin32Window, ByVal sysType As String) As Integer
        Using frm As New FrmUserCheckIn(sysType)
            If frm.ShowDialog(owner) <> DialogResult.OK Then Return 2
            CommMod.G_strUserName = frm.txtUser.Text.Trim
            Return 1
        End Using
    End Function

    ''' <summary>An empty user name is refused and the dialog stays open.</summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        If txtUser.Text.Trim.Length = 0 Then
            lblMessage.Text = "请输入用户名"
            Return
        End If
        DialogResult = DialogResult.OK
    End Sub
End Class
