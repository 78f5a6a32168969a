Imports ESRI.ArcGIS.MapControl

''' <summary>
''' A box on the toolbar with the map's current scale. Enter on a typed scale applies it; text
''' that is no positive number is refused.
''' </summary>
Public Class ScaleBar
    Private m_ax As AxMapControl
    Private WithEvents m_map As MapControl
    Private WithEvents m_box As New ToolStripComboBox

    Public Sub New(ByVal map As Object, ByVal toolbar As ToolStrip)
        m_ax = CType(map, AxMapControl)
        m_map = m_ax.Object
        toolbar.Items.Add(New ToolStripLabel("比例尺 1:"))
        toolbar.Items.Add(m_box)
    End Sub

    Private Sub m_map_OnAfterScreenDraw(ByVal hdc As Integer) Handles m_map.OnAfterScreenDraw
        m_box.Text = Format(m_ax.MapScale, "0")
    End Sub

    Private Sub m_box_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles m_box.KeyDown
        If e.KeyCode <> Keys.Enter Then Return
        Dim scale As Double
        If Double.TryParse(m_box.Text, scale) AndAlso scale > 0 Then
            m_ax.MapScale = scale
            m_ax.ActiveView.Refresh()
        Else
            MsgBox("请输入大于0的比例尺", MsgBoxStyle.Exclamation, "比例尺")
            m_box.Text = Format(m_ax.MapScale, "0")
        End If
    End Sub
End Class
