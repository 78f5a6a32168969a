Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports MelreRia.LMS.Survey.CommBase
Imports MelreRia.LMS.Survey.LmsMainForm
Imports MelreRia.LMS.Survey.MapView

<Collection("window")>
Public Class WindowTests
    ''' <summary>Puts map point 500000, 3380000 (114°E, 30.54°N on CM 114E) under the mouse.</summary>
    Private Function MoveToKnownPoint(ByVal frm As FrmLMS) As StatusBar
        Dim map As ESRI.ArcGIS.MapControl.AxMapControl = MapOf(frm)
        ' CentreOn sets an extent of one metre a pixel around the point and returns its pixel, and
        ' raising OnMouseMove there makes the form fill the coordinate panels as a real move
        ' would.
        Dim p As Point = CentreOn(map, 500000, 3380000)
        Mouse(map, "OnMouseMove", MouseButtons.None, p.X, p.Y)
        Return StatusBarOf(frm)
    End Function

    <Fact>
    Public Sub StatusBar_ShowsMeridianScaleUserAndXYInTheDisplayUnit()
        Dim frm As FrmLMS = OpenMain()
        Dim unit As esriUnits = CommonMapView.m_MapUnit
        Try
            Dim bar As StatusBar = MoveToKnownPoint(frm)
            MapOf(frm).ActiveView.Refresh()
            ' Refreshing and pumping messages lets the scale panel update before it is read.
            Application.DoEvents()
            Assert.Equal("中央子午线：114,东伪偏移：500000.00", bar.Panels(1).Text)
            Assert.Matches("^1:[\d,]+$", bar.Panels(2).Text)
            ' The last digit may vary because CInt rounds the point to a whole pixel, which moves
            ' X by up to a metre.
            Assert.Matches("^X：500,00\d 米$", bar.Panels(3).Text)
            Assert.Equal("用户名:tester", bar.Panels(5).Text)
            ' m_MapUnit is shared static state, so its old value is saved in unit and restored in
            ' Finally.
            CommonMapView.m_MapUnit = esriUnits.esriKilometers
            bar = MoveToKnownPoint(frm)
            Assert.Equal("X：500 公里", bar.Panels(3).Text)
            CommonMapView.m_MapUnit = esriUnits.esriDecimalDegrees
            bar = MoveToKnownPoint(frm)
            ' In degrees the point reads 114°0'0" E, and its latitude of 30.54° gives 0.54 × 60 =
            ' 32.4 minutes, hence "30°32'".
            Assert.Equal("经度：114°0'0"" E", bar.Panels(3).Text)
            Assert.StartsWith("纬度：30°32'", bar.Panels(4).Text)
        Finally
            CommonMapView.m_MapUnit = unit
            CloseMain(frm)
        End Try
    End Sub

    <Fact>
    Public Sub ScaleBox_AppliesATypedScale_AndRefusesText()
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim panel As ToolStripPanel = ToolPanelOf(frm)
            Dim box As ToolStripComboBox = CType(panel.Controls("MainTool"), ToolStrip).Items.OfType(Of ToolStripComboBox)().Single()
            box.Text = "5000"
            ' Enter applies the typed number as the map scale, compared here to three decimal
            ' places.
            Key(box.ComboBox, Keys.Enter)
            Assert.Equal(5000, MapOf(frm).MapScale, 3)
            Dim refused As Boolean = False
            AnswerNext("MessageBox", Sub(f)
                                         refused = True
                                         ClickButton(f, "OK")
                                     End Sub)
            box.Text = "abc"
            ' Text that isn't a number raises a message box; the scale stays at 5000 and the box
            ' goes back to the last applied value.
            Key(box.ComboBox, Keys.Enter)
            Assert.True(refused)
            Assert.Equal(5000, MapOf(frm).MapScale, 3)
            Assert.Equal("5000", box.Text)
        Finally
            CloseMain(frm)
        End Try
    End Sub

    <Fact>
    Public Sub LayerColour_PickedInTheTocIsDrawnOnTheMap()
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim map As ESRI.ArcGIS.MapControl.AxMapControl = MapOf(frm)
            Dim toc As Control = FindControl(Of ESRI.ArcGIS.TOCControl.TOCControl)(frm)
            ' An empty type name matches any visible form other than the main window, so whatever
            ' dialog the double click opens is answered with OK.
            AnswerNext("", Sub(f) ClickButton(f, "OK"))
            Mouse(toc, "OnMouseDoubleClick", MouseButtons.Left, 60, 2 * 18 + 9)
            Dim layer As IGeoFeatureLayer = CType(CType(map.Map.Layer(0), ICompositeLayer).Layer(0), IGeoFeatureLayer)
            ' The chosen colour is read back from the marker symbol of the first sublayer's simple
            ' renderer.
            Dim picked As Integer = CType(CType(layer.Renderer, ISimpleRenderer).Symbol, ESRI.ArcGIS.Display.ISimpleMarkerSymbol).Color.RGB
            Dim p As IPoint = FirstPoint("KZD")
            ' Centring on the first KZD point puts it at pixel at, and that bitmap pixel must
            ' match the symbol colour when both are compared as Win32 colour values.
            Dim at As Point = CentreOn(map, p.X, p.Y)
            Using bmp As New Bitmap(map.Width, map.Height)
                map.DrawToBitmap(bmp, New Rectangle(0, 0, map.Width, map.Height))
                Assert.Equal(picked, ColorTranslator.ToWin32(bmp.GetPixel(at.X, at.Y)))
            End Using
        Finally
            CloseMain(frm)
        End Try
    End Sub
End Class
