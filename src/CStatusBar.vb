Partial Public Class CStatusBar
    ''' <summary>Keeps the map control and the bar; the map's mouse moves and redraws fill the panels.</summary>
    Private Sub SetStatusBar(ByVal hook As Object, ByVal bar As System.Windows.Forms.StatusBar)
        m_pMapControl = CType(hook, ESRI.ArcGIS.MapControl.MapControl)
        m_StatusBar = bar
        AddHandler m_pMapControl.OnMouseMove, AddressOf OnMouseMove
        AddHandler m_pMapControl.OnAfterScreenDraw, AddressOf OnAfterScreenDraw
    End Sub
End Class
