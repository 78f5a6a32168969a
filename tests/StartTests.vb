Imports ESRI.ArcGIS.Carto
Imports MelreRia.LMS.Survey.CommBase
Imports MelreRia.LMS.Survey.LmsMainForm

''' <summary>
''' Tests in the "window" collection run one at a time under xUnit, because they share CommMod's
''' static workspace and user name and the answer timers that TestSupport keeps in a module-level
''' list.
''' </summary>
<Collection("window")>
Public Class StartTests
    <Fact>
    Public Sub Start_BuildsTheWindowFromTheCommandFile()
        ' OpenMain copies a fresh sample database, clears CommMod.m_pWorkSpace and signs in as
        ' "tester" through a timer-answered check-in form before showing the window.
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim map As ESRI.ArcGIS.MapControl.AxMapControl = MapOf(frm)
            ' The title holds the path of the workspace that startup opened, so this passes only
            ' once startup has set CommMod.m_pWorkSpace again after OpenMain cleared it.
            Assert.Equal("LMS-Survey(" & CommMod.m_pWorkSpace.PathName & ")", frm.Text)
            Dim panel As ToolStripPanel = ToolPanelOf(frm)
            Dim menu As MenuStrip = panel.Controls.OfType(Of MenuStrip)().Single()
            ' Item 1 is the second top-level menu, and its caption comes from the command file,
            ' where & marks the access key.
            Assert.Equal("视图(&V)", menu.Items(1).Text)
            Assert.True(panel.Controls.ContainsKey("MainTool") AndAlso panel.Controls.ContainsKey("EditTool"))
            Assert.Equal(1, map.Map.LayerCount)
            ' The map holds one top-level layer, a composite with two sublayers.
            Assert.Equal(2, CType(map.Map.Layer(0), ICompositeLayer).Count)
            Assert.Equal(2383, map.SpatialReference.FactoryCode)
            Assert.Equal(6, StatusBarOf(frm).Panels.Count)
            ' SignIn typed this name into the check-in form, and it ends up in
            ' CommMod.G_strUserName.
            Assert.Equal("tester", CommMod.G_strUserName)
        Finally
            ' CloseMain runs in Finally so that it stops the answer timers and drops any open edit
            ' session even when an assertion fails.
            CloseMain(frm)
        End Try
    End Sub
End Class

<Collection("window")>
Public Class CommandFileTests
    <Fact>
    Public Sub Start_SystemCommandFileWinsOverTheSharedOne_AMenuKeepsTheItemsThatLoad()
        Dim common As String = IO.Path.Combine(Application.StartupPath, "MainFrameCommands.xml")
        Dim own As String = IO.Path.Combine(Application.StartupPath, "MainFrameCommands_Plan.xml")
        Dim bad As String = "<item name='Bad' caption='坏' path='MelreRiaLMSSurveyLmsMainForm.exe' classname='Nope.Missing' />"
        ' The system file is built from the shared one by renaming the "编辑(&amp;E)" menu and
        ' inserting, as its first child, an item whose class can't be found; the XML text writes &
        ' as &amp;.
        IO.File.WriteAllText(own, IO.File.ReadAllText(common).Replace("编辑(&amp;E)"">", "规划(&amp;P)"">" & bad))
        Dim told As Boolean = False
        ' Loading the broken item should show a message box, which the timer notes and dismisses
        ' with OK so that startup can go on.
        AnswerNext("MessageBox", Sub(f)
                                     told = True
                                     ClickButton(f, "OK")
                                 End Sub)
        Dim frm As FrmLMS = Nothing
        Try
            ' With "Plan" as the system type, the window reads MainFrameCommands_Plan.xml instead
            ' of the shared file and titles itself "LMS-Plan(".
            frm = OpenMain("Plan")
            Dim panel As ToolStripPanel = ToolPanelOf(frm)
            Dim plan As ToolStripMenuItem = CType(panel.Controls.OfType(Of MenuStrip)().Single().Items(2), ToolStripMenuItem)
            Assert.Equal("规划(&P)", plan.Text)
            ' The menu keeps just these two captions: the broken item is left out and the items
            ' that do load stay.
            Assert.Equal({"选择要素", "捕捉设置(F7)"}, plan.DropDownItems.Cast(Of ToolStripItem)().Select(Function(i) i.Text))
            Assert.True(told)
            Assert.StartsWith("LMS-Plan(", frm.Text)
        Finally
            ' The file is deleted in Finally so that later tests read only the shared command
            ' file.
            IO.File.Delete(own)
            ' frm stays Nothing if OpenMain threw, and then there is no window to close.
            If frm IsNot Nothing Then CloseMain(frm)
        End Try
    End Sub

    <Fact>
    Public Sub ToolClick_MakesTheToolCurrent_AndTheButtonFollowsIt()
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim panel As ToolStripPanel = ToolPanelOf(frm)
            ' The first button of EditTool is expected to set the select-features tool.
            Dim button As ToolStripButton = CType(CType(panel.Controls("EditTool"), ToolStrip).Items(0), ToolStripButton)
            button.PerformClick()
            Dim tool As Object = MapOf(frm).CurrentTool
            Assert.IsType(Of ESRI.ArcGIS.Controls.ControlsSelectFeaturesToolClass)(tool)
            Assert.True(button.Checked)
            ' Status panel 0 shows "操作：" followed by the caption of the command that ran.
            Assert.Equal("操作：选择要素", StatusBarOf(frm).Panels(0).Text)
            ' A second click must leave the same tool object current, so clicking a checked tool
            ' neither turns it off nor creates a new one.
            button.PerformClick()
            Assert.Same(tool, MapOf(frm).CurrentTool)
        Finally
            CloseMain(frm)
        End Try
    End Sub

    <Fact>
    Public Sub MenuClick_RunsTheCommand_AndCloseConnectionClearsTheMap()
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim panel As ToolStripPanel = ToolPanelOf(frm)
            Dim file As ToolStripMenuItem = CType(panel.Controls.OfType(Of MenuStrip)().Single().Items(0), ToolStripMenuItem)
            ' Single finds the item by its caption and fails the test if the file menu has no such
            ' item or more than one.
            file.DropDownItems.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "关闭连接").PerformClick()
            Assert.Equal(0, MapOf(frm).Map.LayerCount)
            Assert.Equal("操作：关闭连接", StatusBarOf(frm).Panels(0).Text)
        Finally
            CloseMain(frm)
        End Try
    End Sub

    <Fact>
    Public Sub ToolbarsMenu_HidesAndShowsAToolbar()
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim panel As ToolStripPanel = ToolPanelOf(frm)
            Dim view As ToolStripMenuItem = CType(panel.Controls.OfType(Of MenuStrip)().Single().Items(1), ToolStripMenuItem)
            Dim bars As ToolStripMenuItem = view.DropDownItems.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "工具条")
            Dim item As ToolStripItem = bars.DropDownItems.OfType(Of ToolStripItem)().Single(Function(i) i.Text = "编辑工具条")
            ' Each click on a toolbar's item in the "工具条" submenu flips that toolbar's Visible, so
            ' two clicks bring it back.
            item.PerformClick()
            Assert.False(panel.Controls("EditTool").Visible)
            item.PerformClick()
            Assert.True(panel.Controls("EditTool").Visible)
            Dim areaMenu As ContextMenuStrip = panel.ContextMenuStrip
            ' The panel's own context menu lists the toolbars as well, and a click there hides
            ' MainTool.
            areaMenu.Items.OfType(Of ToolStripItem)().Single(Function(i) i.Text = "主工具条").PerformClick()
            Assert.False(panel.Controls("MainTool").Visible)
        Finally
            CloseMain(frm)
        End Try
    End Sub
End Class
