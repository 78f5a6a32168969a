Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.TOCControl

Namespace Global.MelreRia.LMS.Survey.ColorController
    ''' <summary>
    ''' A double click on a feature layer in the TOC opens a colour dialog; the map then draws
    ''' the layer in the picked colour.
    ''' </summary>
    Public Class comColorContoller
        ''' <summary>
        ''' The Handles clause acts only once OnCreate sets this field; before that, double clicks
        ''' are ignored.
        ''' </summary>
        Private WithEvents m_toc As TOCControl

        Public Sub OnCreate(ByVal toc As Object)
            m_toc = CType(toc, TOCControl)
        End Sub

        Private Sub m_toc_OnDoubleClick(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Handles m_toc.OnDoubleClick
            Dim item As esriTOCControlItem
            Dim map As IBasicMap = Nothing
            Dim layer As ILayer = Nothing
            Dim unk As Object = Nothing
            Dim data As Object = Nothing
            ' HitTest fills the ByRef arguments; when the click is not on a feature layer, layer
            ' is Nothing or another layer type, so the TypeOf test returns early.
            m_toc.HitTest(x, y, item, map, layer, unk, data)
            If Not TypeOf layer Is IGeoFeatureLayer Then Return
            Using dlg As New ColorDialog
                If dlg.ShowDialog() <> DialogResult.OK Then Return
                Dim color As IColor = New RgbColorClass
                ' ToWin32 puts red in the low byte, as IColor.RGB expects: pure red gives 255.
                color.RGB = ColorTranslator.ToWin32(dlg.Color)
                Dim symbol As ISimpleMarkerSymbol = New SimpleMarkerSymbolClass
                symbol.Color = color
                Dim renderer As ISimpleRenderer = New SimpleRendererClass
                renderer.Symbol = symbol
                ' This replaces the layer's renderer outright, so all its features draw with one
                ' marker of the picked colour.
                CType(layer, IGeoFeatureLayer).Renderer = renderer
            End Using
            m_toc.ActiveView.Refresh()
        End Sub
    End Class
End Namespace
