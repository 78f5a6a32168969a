''' <summary>Shown while the main window loads.</summary>
Public Class FrmSplashScreen
    Inherits Form

    Public Sub New(ByVal sysType As String)
        Dim lbl As New Label
        lbl.Text = "LMS-" & sysType & " 正在启动……"
        lbl.Dock = DockStyle.Fill
        lbl.TextAlign = ContentAlignment.MiddleCenter
        ' Only the size changes: the label's default font family is kept at 14 points.
        lbl.Font = New Font(lbl.Font.FontFamily, 14)
        Controls.Add(lbl)
        ' With no border there is no title bar, so the centred label on white is all the splash
        ' shows.
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(360, 160)
        BackColor = Color.White
        ShowInTaskbar = False
    End Sub
End Class
