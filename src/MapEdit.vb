Imports ESRI.ArcGIS.MapControl

Namespace Global.MelreRia.LMS.Survey.MapEdit
    Public Class CommonMapEdit
        ''' <summary>A right click on the map shows the menu at the mouse.</summary>
        Public Shared Sub NewMainContextMenu(ByVal mapCtl As IMapControl2, ByVal menu As ContextMenu)
            Dim ax As AxMapControl = CType(mapCtl, AxMapControl)
            AddHandler ax.OnMouseDown, Sub(sender As Object, e As IMapControlEvents2_OnMouseDownEvent)
                                           If e.button = 2 Then menu.Show(ax, New Point(e.x, e.y))
                                       End Sub
        End Sub
    End Class
End Namespace
