Imports cvshareLib
Imports MelreRia.LMS.Survey.CommBase

Namespace Global.MelreRia.LMS.Survey.SystemSetting
    ''' <summary>A small dialog that turns snapping (m_bSnap in the "LMS" store) on or off; checked while it is on.</summary>
    Public Class SouthEditingSnappingCommand
        Inherits BaseComm

        Public Sub New()
            ' The name is also the starting caption; the False given for Checked is unused because
            ' Checked is overridden below.
            MyBase.New("SystemSetting.SouthEditingSnappingCommand", False)
        End Sub

        ''' <summary>
        ''' Each call opens the "LMS" store afresh, the same store CommMod.TurnSnap writes, so
        ''' Checked and the dialog read it through a new object every time.
        ''' </summary>
        Private Function openShare() As IVarShare
            Dim share As IVarShare = New VarShareClass
            share.Open("LMS", 0)
            Return share
        End Function

        Public Overrides ReadOnly Property Checked() As Boolean
            Get
                Return CBool(openShare().GetVar("m_bSnap"))
            End Get
        End Property

        Public Overrides Sub OnClick()
            Dim share As IVarShare = openShare()
            Using dlg As New Form, box As New CheckBox, btnOK As New Button, btnCancel As New Button
                dlg.Text = "捕捉设置"
                dlg.FormBorderStyle = FormBorderStyle.FixedDialog
                dlg.StartPosition = FormStartPosition.CenterParent
                dlg.ClientSize = New Size(240, 90)
                box.Text = "启用捕捉"
                box.Location = New Point(20, 15)
                ' The box starts from the stored value, read through the same share that the OK
                ' branch writes to.
                box.Checked = CBool(share.GetVar("m_bSnap"))
                btnOK.Text = "确定"
                btnOK.Location = New Point(40, 50)
                btnOK.DialogResult = DialogResult.OK
                btnCancel.Text = "取消"
                btnCancel.Location = New Point(130, 50)
                btnCancel.DialogResult = DialogResult.Cancel
                dlg.Controls.AddRange(New Control() {box, btnOK, btnCancel})
                dlg.AcceptButton = btnOK
                dlg.CancelButton = btnCancel
                ' Only OK stores the box; Cancel, Escape or closing the window keeps m_bSnap as it
                ' was.
                If dlg.ShowDialog() = DialogResult.OK Then
                    ' Stores the box's state outright rather than negating the old value as
                    ' TurnSnap does.
                    share.PutVar("m_bSnap", emVarShareValueType.vtypeBool, box.Checked)
                End If
            End Using
        End Sub
    End Class
End Namespace
