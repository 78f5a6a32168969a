' Main window for one system type. On load it reads a command XML file and creates the map/TOC
' control from the assembly that file names. A loader then builds the menus and toolbars from the
' same file. After that the window connects to the workspace, checks the user in and runs the
' startup commands. Map events and key presses re-sync every menu and toolbar item's enabled and
' checked state with its command object, found by the item's Tag. Closing may be cancelled while
' an edit session is active; otherwise the close commands run and ArcObjects shuts down.
Imports ESRI.ArcGIS.Carto
Imports MelreRia.LMS.Survey.CommBase
Imports MelreRia.LMS.Survey.MapEdit
Imports System.Xml
Imports ESRI.ArcGIS.SystemUI
Imports System.Reflection
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports System.IO
Imports cvshareLib
Imports CommonUtilityLib
Imports MelreRia.LMS.LMS_Control
Imports System.ComponentModel
Imports ESRI.ArcGIS.MapControl
Imports ESRI.ArcGIS.esriSystem

Partial Public Class FrmLMS

	''' <summary>
	''' Chooses the command XML file, the name of the loaded control in the content panel and the
	''' AppSettings key for the title; the Delete key works only when it is "Survey".
	''' </summary>
	Private m_sysType As String

	''' <summary>
	''' Replaced in Load by the loader's list; LoadData calls OnClick on each one after check-in
	''' unless the user right is 2.
	''' </summary>
	Private init_commands As IList(Of ICommand) = New List(Of ICommand)
	''' <summary>
	''' Each one gets OnClick, in list order, when the form actually closes.
	''' </summary>
	Private close_commands As IList(Of ICommand) = New List(Of ICommand)
	''' <summary>
	''' Looks up commands by the string stored in a menu or toolbar item's Tag.
	''' </summary>
	Private m_commands As CommandSystem
	''' <summary>
	''' Collects per-item failures during one refresh pass; each pass resets it and logs it only
	''' when it is not empty.
	''' </summary>
	Private m_diagnostic_msg As String = String.Empty

	Public addcontrol As LMS_Control.IAddControl
	Private mVarShar As IVarShare
	Private mUtilHelper As MapTrack

	Sub New(ByVal sysType As String)

		' 此调用是设计器所必需的。
		InitializeComponent()

		' 在 InitializeComponent() 调用之后添加任何初始化。
		m_sysType = sysType
	End Sub

	Private Sub FrmLMS_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
		' LMS_Closing has already run; a Cancel there keeps the window, its map and its extent as they are.
		If e.Cancel Then Exit Sub
		InvokeCloseCommands()
		ESRI.ArcGIS.ADF.COMSupport.AOUninitialize.Shutdown()
	End Sub

	Private Sub FrmLMS_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' For example, sysType "Survey" gives StartupPath\MainFrameCommands_Survey.xml; if that
		' file is missing, the generic file is used. One path serves both the control and the
		' menus.
		Dim comfilepath As String = Application.StartupPath & "\MainFrameCommands_" & m_sysType & ".xml"
		If Not File.Exists(comfilepath) Then
			comfilepath = Application.StartupPath & "\MainFrameCommands.xml"
		End If

		loadControl(comfilepath)
		' Without the map/TOC control the window has nothing to build; loadControl has already asked the application to exit.
		If addcontrol Is Nothing Then Exit Sub

		Dim frmSplash As New FrmSplashScreen(m_sysType)
		frmSplash.Show()

		If mVarShar Is Nothing Then
			mVarShar = New VarShareClass
		End If

		' The shared variable area has to be opened before m_bSnap is written, so every launch
		' starts with m_bSnap False.
		mVarShar.Open("LMS", 0)
		mVarShar.PutVar("m_bSnap", emVarShareValueType.vtypeBool, False)
		' Finds the control that loadControl named after m_sysType, then searches its descendants
		' for "AxMapControl"; indexing (0) throws if none is found. Assigning mapcontrol attaches
		' the Handles mapcontrol.* handlers below.
		mapcontrol = CType(theToolContainer.ContentPanel.Controls(m_sysType).Controls.Find("AxMapControl", True)(0), ESRI.ArcGIS.MapControl.AxMapControl)
		m_StatusBar = New CStatusBar(mapcontrol.Object, theStatusBar)

		mUtilHelper = New CommonUtilityLib.MapTrackClass
		mUtilHelper.Map = mapcontrol
		CommMod.m_pMapCtl = mapcontrol
		mapcontrol.Map.Name = "图层"

		'加载下拉菜单和工具条后才能初始化comman
		Dim cmdLoader As New LoadComannd(m_sysType)
		' The loader needs the map, TOC, status bar and container before readMenuXML builds the
		' menus and toolbars.
		cmdLoader.AxMapControl = addcontrol.getMapControl
		cmdLoader.AxTOCControl = addcontrol.getTocControl
		cmdLoader.StatusBar = m_StatusBar
		cmdLoader.toolContainer = theToolContainer

		cmdLoader.readMenuXML(comfilepath)
		' Mono sizes an auto-sized tool panel for a single row; unsized, the panel's own layout fits all its rows.
		theToolContainer.TopToolStripPanel.AutoSize = False

		' Returns the existing "MainTool" bar or creates it, so the scale bar always has a toolbar
		' to sit on.
		Dim toolbar As ToolStrip = Me.getToolBarByName("MainTool", "主工具条")
		Dim scaleBarCtl As ScaleBar = New ScaleBar(mapcontrol, toolbar)

		' These lists exist only after readMenuXML, so they are taken here and not earlier.
		init_commands = cmdLoader.getinit_commands()
		close_commands = cmdLoader.getclose_commands()
		m_commands = cmdLoader.getm_commands
		Dim colorCtl As ColorController.comColorContoller = New ColorController.comColorContoller
		colorCtl.OnCreate(addcontrol.getTocControl)
		' Connects only if no workspace is open yet, then asks the user to check in.
		Me.LoadData(False, True)
		' Both menus are built after every toolbar exists, so each toolbar gets an entry.
		Me.createViewMenu()
		Me.addToolMenuItem()

		Me.WindowState = FormWindowState.Maximized
		Me.InitAppInfo()
		frmSplash.Close()
	End Sub

	''' <summary>
	''' Toolbars are keyed by control Name and the caption becomes the bar's Text. Any exception
	''' shows a message and returns Nothing.
	''' </summary>
	Private Function getToolBarByName(ByVal name As String, ByVal caption As String) As ToolStrip
		Try
			Dim bar As ToolStrip
			If Not theToolContainer.TopToolStripPanel.Controls.ContainsKey(name) Then
				bar = New ToolStrip
				bar.Name = name
				bar.Text = caption
				bar.Visible = True
				bar.CanOverflow = True
				theToolContainer.TopToolStripPanel.Controls.Add(bar)

			End If
			bar = CType(theToolContainer.TopToolStripPanel.Controls(name), ToolStrip)
			Return bar
		Catch ex As Exception
			MsgBox(ex.Message, vbInformation, "提示")
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Sets the title from AppSettings under the system type; with no entry, "Survey" gives
	''' "LMS-Survey". When a workspace is open, its path is added in parentheses.
	''' </summary>
	Public Sub InitAppInfo()
		CommMod.InitManageModule(Me, m_sysType)

		Dim sysName As String
		sysName = System.Configuration.ConfigurationManager.AppSettings(m_sysType)
		If String.IsNullOrEmpty(sysName) Then sysName = "LMS-" & m_sysType
		Me.Text = sysName
		If CommMod.m_pWorkSpace Is Nothing = False Then
			Me.Text = Me.Text & "(" & CommMod.m_pWorkSpace.PathName & ")"
		End If

		Me.Visible = True
		Me.Activate()
	End Sub

	''' <summary>
	''' reload_workspace forces a reconnect, and a failed connect leaves at once. The right is reset
	''' to 0 and stays 0 without check-in, so the startup commands still run. A right of 2 clears
	''' the workspace and skips commands, spatial reference and control initialization.
	''' </summary>
	Public Sub LoadData(ByVal reload_workspace As Boolean, ByVal loginLMSDB As Boolean)
		If CommMod.m_pWorkSpace Is Nothing OrElse reload_workspace Then
			If Not CommMod.Connect_SDE_MDB() Then
				Exit Sub
			End If
		End If

		CommMod.G_intUserRight = 0
		If loginLMSDB Then
			CommMod.G_intUserRight = FrmUserCheckIn.userCheckIn(Me, m_sysType)
		End If

		If CommMod.G_intUserRight <> 2 Then
			For Each c As ICommand In init_commands
				c.OnClick()
			Next
		Else
			CommMod.m_pWorkSpace = Nothing
			Exit Sub
		End If

		Try
			Dim sr As ESRI.ArcGIS.Geometry.ISpatialReference = CommMod.readSR(CommMod.m_pWorkSpace)
			If Not sr Is Nothing Then
				' Cloning through IClone gives the map its own copy of the workspace's spatial
				' reference.
				mapcontrol.SpatialReference = CType(CType(sr, IClone).Clone, ESRI.ArcGIS.Geometry.ISpatialReference)
			End If
		Catch ex As Exception
			' A failure here is only logged; the button refresh and control initialization still
			' run.
			CommMod.lms_log("修改map空间参考错误:{0};;{1}", ex.Message, ex.StackTrace)
		End Try

		updateCommandItemEnableStatus()
		addcontrol.initialize()
	End Sub

	''' <summary>
	''' Walks every strip in the top panel, recursing into menu strips and casting every other
	''' control to ToolStrip. Item failures are gathered and logged as one block.
	''' </summary>
	Public Sub updateCommandItemEnableStatus()
		m_diagnostic_msg = String.Empty
		Dim c As Integer = theToolContainer.TopToolStripPanel.Controls.Count
		Dim i As Integer
		For i = 0 To c - 1
			Dim tp As Control = theToolContainer.TopToolStripPanel.Controls(i)
			If TypeOf tp Is MenuStrip Then
				For Each subitem As ToolStripMenuItem In CType(tp, MenuStrip).Items
					updateMenuBarItems(subitem)
				Next
			Else
				For Each subitem As ToolStripItem In CType(tp, ToolStrip).Items
					updateToolbarItem(subitem)
				Next
			End If
		Next
		If 0 < m_diagnostic_msg.Length Then
			CommMod.lms_log("<updateCommandItemEnableStatus>" & vbCrLf & m_diagnostic_msg & vbCrLf & "</updateCommandItemEnableStatus>")
		End If
	End Sub

	Public Sub InvokeCloseCommands()
		For Each c As ICommand In close_commands
			c.OnClick()
		Next
	End Sub

	''' <summary>
	''' The Tag holds the command key, and untagged items are skipped. An unknown key makes cmd
	''' Nothing, so the inner Catch records the tag. The outer Catch logs directly, for example when
	''' the Tag is not a String.
	''' </summary>
	Private Sub updateToolbarItem(ByVal o As ToolStripItem)
		Try
			If Not o.Tag Is Nothing Then
				Dim cmd As ICommand
				cmd = m_commands.findCommand(CType(o.Tag, String))
				Try
					o.Enabled = cmd.Enabled
					If TypeOf o Is ToolStripButton Then
						Dim btn As ToolStripButton = CType(o, ToolStripButton)
						btn.Checked = cmd.Checked
					End If
				Catch ex As Exception
					m_diagnostic_msg = m_diagnostic_msg + o.Tag + "{" + ex.Message + "}" + vbCrLf
				End Try
			End If
		Catch ex As Exception
			CommMod.lms_log(o.Text + "[" + o.Tag + "]{" + ex.Message + "}")
		End Try
	End Sub

	''' <summary>
	''' Recurses only into ToolStripMenuItem children, so separators are skipped. A tagged leaf with
	''' no matching command stays enabled.
	''' </summary>
	Private Sub updateMenuBarItems(ByVal item As ToolStripMenuItem)
		If item.HasDropDownItems Then
			For i As Integer = 0 To item.DropDownItems.Count - 1
				If TypeOf item.DropDownItems(i) Is ToolStripMenuItem Then
					updateMenuBarItems(CType(item.DropDownItems(i), ToolStripMenuItem))
				End If
			Next
		Else
			If item.Tag Is Nothing Then Exit Sub
			Dim cmd As ICommand
			cmd = m_commands.findCommand(CType(item.Tag, String))
			If cmd Is Nothing Then
				item.Enabled = True
			Else
				Try
					item.Enabled = cmd.Enabled
					item.Checked = cmd.Checked
				Catch ex As Exception
					m_diagnostic_msg = m_diagnostic_msg + item.Tag + "{" + ex.Message + "}" + vbCrLf
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Does the same pass as updateCommandItemEnableStatus, but with an event-handler signature. It
	''' skips controls that are neither MenuStrip nor ToolStrip, and its log block has its own tag.
	''' </summary>
	Public Sub updateToolBar(ByVal sender As Object, ByVal e As EventArgs)
		m_diagnostic_msg = String.Empty
		Dim c As Integer = theToolContainer.TopToolStripPanel.Controls.Count
		Dim i As Integer
		For i = 0 To c - 1
			Dim tp As Control = theToolContainer.TopToolStripPanel.Controls(i)
			If TypeOf tp Is MenuStrip Then
				For Each item As ToolStripMenuItem In CType(tp, MenuStrip).Items
					updateMenuBarItems(item)
				Next
			ElseIf TypeOf tp Is ToolStrip Then
				For Each item As ToolStripItem In CType(tp, ToolStrip).Items
					updateToolbarItem(item)
				Next
			End If
		Next
		If 0 < m_diagnostic_msg.Length Then
			CommMod.lms_log("<updateToolBar>" & vbCrLf & m_diagnostic_msg & vbCrLf & "</updateToolBar>")
		End If
	End Sub

	''' <summary>
	''' Uses only the first child of the first &lt;control&gt; element, with its classname and path
	''' attributes. The path is relative to the startup folder, and the class name is matched
	''' case-insensitively. An exception or a Nothing instance exits the application.
	''' </summary>
	Private Sub loadControl(ByVal xmlFile As String)

		Try
			Dim doc As XmlDocument = New XmlDocument()
			doc.Load(xmlFile)
			Dim nds As XmlNodeList = doc.GetElementsByTagName("control")
			If 0 < nds.Count Then
				Dim nd As XmlNode = nds(0).ChildNodes.Item(0)
				Dim controlClassName As String = nd.Attributes("classname").Value
				Dim controlDllPath As String = nd.Attributes("path").Value
				controlDllPath = Application.StartupPath & "\" & controlDllPath
				Dim dll As Assembly = Assembly.LoadFrom(controlDllPath)
				addcontrol = CType(dll.CreateInstance(controlClassName, True), LMS_Control.IAddControl)

			End If
			If addcontrol Is Nothing Then
				Application.Exit()
				Exit Sub
			End If
			theToolContainer.ContentPanel.Controls.Add(CType(addcontrol, Control))
			addcontrol.setPostion(1, 1)
			'将addcontrol属性设置到子窗体
			addcontrol.setName(m_sysType)


		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Information, "提示")
			Application.Exit()
		End Try

	End Sub

	''' <summary>
	''' Adds one context-menu entry for each toolbar. Its Tag is the bar's Name, which
	''' setToolbarVisible uses to find the bar again.
	''' </summary>
	Private Sub createViewMenu()
		For Each c As Control In theToolContainer.TopToolStripPanel.Controls
			If TypeOf c Is MenuStrip Then
				Continue For
			End If
			Dim toolItem As ToolStripMenuItem = New ToolStripMenuItem
			Dim tool As ToolStrip = CType(c, ToolStrip)
			toolItem.Text = tool.Text
			toolItem.Tag = tool.Name
			toolItem.CheckOnClick = True
			toolItem.Checked = tool.Visible
			AddHandler toolItem.Click, AddressOf setToolbarVisible
			ContextMenutool.Items.Add(toolItem)
		Next
	End Sub

	''' <summary>
	''' Toggles the bar found through the Tag, while CheckOnClick keeps the check mark in step.
	''' Items with sub-items are ignored.
	''' </summary>
	Private Sub setToolbarVisible(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim item As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
		If item.HasDropDownItems Then
			Return
		End If
		Dim key As String = CType(item.Tag, String)
		Dim bar As ToolStrip = CType(theToolContainer.TopToolStripPanel.Controls(key), ToolStrip)
		If bar.Visible Then
			bar.Visible = False
		Else
			bar.Visible = True
		End If
	End Sub

	''' <summary>
	''' Builds a "工具条" submenu with one entry per toolbar and adds it under the second top-level
	''' item of the menu strip.
	''' </summary>
	Private Sub addToolMenuItem()
		Dim menuItem As ToolStripMenuItem = New ToolStripMenuItem("工具条")
		Dim menuitems As ToolStripMenuItem = Nothing
		For Each tool As Control In theToolContainer.TopToolStripPanel.Controls
			If TypeOf tool Is MenuStrip Then
				Dim mainMenu As MenuStrip = CType(tool, MenuStrip)
				menuitems = CType(mainMenu.Items(1), ToolStripMenuItem)
			Else
				Dim bar As ToolStrip = CType(tool, ToolStrip)
				Dim toolItem As ToolStripMenuItem = New ToolStripMenuItem
				toolItem.Text = bar.Text
				toolItem.Tag = bar.Name
				toolItem.CheckOnClick = True
				toolItem.Checked = bar.Visible
				AddHandler toolItem.Click, AddressOf setToolbarVisible
				menuItem.DropDownItems.Add(toolItem)
			End If
		Next
		menuitems.DropDownItems.Add(menuItem)
	End Sub

	''' <summary>
	''' Does nothing while no workspace is open. Delete works only in an edit session, with a
	''' selection and the "Survey" type. Q/E zoom around the last mouse position that OnMouseMove
	''' recorded. Keys that are not handled leave before the refresh.
	''' </summary>
	Private Sub AxMapControl_OnKeyDown(ByVal sender As Object, ByVal e As ESRI.ArcGIS.MapControl.IMapControlEvents2_OnKeyDownEvent) Handles mapcontrol.OnKeyDown
		Dim pMap As IMap = Me.mapcontrol.Map
		Dim pWSE As IWorkspaceEdit = CType(CommMod.m_pWorkSpace, IWorkspaceEdit)
		If pWSE Is Nothing Then Return
		mUtilHelper.Map = mapcontrol.Object
		' W/S/A/D pan, Q/E zoom, F8 toggles snapping, F7 opens snapping settings.
		If e.keyCode = Keys.Delete Then
			If pWSE.IsBeingEdited AndAlso pMap.SelectionCount > 0 AndAlso m_sysType = "Survey" Then
				'正在编辑状态
				delSelectedFeatures(pMap)
			End If
		ElseIf e.keyCode = Keys.W Then 'MapMove
			mUtilHelper.MapMove(emMapMoveDirection.MapMove_Up, -1, -1)
		ElseIf e.keyCode = Keys.S Then
			mUtilHelper.MapMove(emMapMoveDirection.MapMove_Down, -1, -1)
		ElseIf e.keyCode = Keys.A Then
			mUtilHelper.MapMove(emMapMoveDirection.MapMove_Left, -1, -1)
		ElseIf e.keyCode = Keys.D Then
			mUtilHelper.MapMove(emMapMoveDirection.MapMove_Right, -1, -1)
		ElseIf e.keyCode = Keys.Q Then 'MapZoom
			mUtilHelper.MapMove(emMapMoveDirection.MapZoom_Out, intZoomX, intZoomY)
		ElseIf e.keyCode = Keys.E Then
			mUtilHelper.MapMove(emMapMoveDirection.MapZoom_In, intZoomX, intZoomY)
		ElseIf e.keyCode = Keys.F8 Then
			CommMod.TurnSnap()
		ElseIf e.keyCode = Keys.F7 Then
			Me.executeMenuItem(m_commands.findCommand("MelreRia.LMS.Survey.SystemSetting.SouthEditingSnappingCommand"))
		Else
			Exit Sub
		End If
		Me.updateCommandItemEnableStatus()
	End Sub

	Private Sub AxMapControl_OnMouseDown(ByVal sender As Object, ByVal e As ESRI.ArcGIS.MapControl.IMapControlEvents2_OnMouseDownEvent) Handles mapcontrol.OnMouseDown
		' In MapControl's button mask, 1 is left, 2 is right and 4 is middle, so the middle button
		' pans.
		If e.button = 4 Then
			mUtilHelper.MapMove(emMapMoveDirection.MapMove_Pan, -1, -1)
		End If
	End Sub

	''' <summary>
	''' Last mouse position over the map in control pixels, used as the centre for Q/E zoom.
	''' </summary>
	Private intZoomX As Integer
	Private intZoomY As Integer

	Private Sub AxMapControl1_OnMouseMove(ByVal sender As System.Object, ByVal e As ESRI.ArcGIS.MapControl.IMapControlEvents2_OnMouseMoveEvent) Handles mapcontrol.OnMouseMove
		intZoomX = e.x
		intZoomY = e.y
	End Sub


	Private Sub AxMapControl1_OnMouseUp1(ByVal sender As System.Object, ByVal e As ESRI.ArcGIS.MapControl.IMapControlEvents2_OnMouseUpEvent) Handles mapcontrol.OnMouseUp
		' A left click can change the selection or edit state, so command states are refreshed.
		If e.button = 1 Then
			Me.updateCommandItemEnableStatus()
		End If
	End Sub


	Private Sub AxMapControl1_OnSelectionChanged1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mapcontrol.OnSelectionChanged
		Me.updateCommandItemEnableStatus()
	End Sub


	''' <summary>
	''' The command gets OnCreate with the map control before OnClick. Any exception is shown in
	''' full.
	''' </summary>
	Private Sub executeMenuItem(ByRef pCommand As Object)
		Try
			Dim pTempCmd As ICommand
			pTempCmd = CType(pCommand, ICommand)
			pTempCmd.OnCreate(mapcontrol.Object)
			pTempCmd.OnClick()

		Catch ex As System.Exception
			MessageBox.Show(ex.ToString)
		End Try
	End Sub


	'删除地图控件下的所有选择集中的要素
	Private Sub delSelectedFeatures(ByVal pMap As IMap)
		' Deletes every selected feature inside one edit operation, so they are committed together
		' by StopEditOperation. Only then is the view refreshed.
		Try
			Dim pWSE As IWorkspaceEdit = CType(CommMod.m_pWorkSpace, IWorkspaceEdit)
			If Not pWSE.IsBeingEdited Then
				Exit Sub
			End If
			pWSE.StartEditOperation()
			Dim selEnumFea As IEnumFeature = CType(pMap.FeatureSelection, IEnumFeature)
			Dim tmpFea As IFeature = selEnumFea.Next
			While Not tmpFea Is Nothing
				tmpFea.Delete()
				tmpFea = selEnumFea.Next
			End While
			pWSE.StopEditOperation()
			mapcontrol.ActiveView.Refresh()
		Catch ex As Exception
			' A delete that fails midway takes back the deletions already made in this operation.
			Dim pWSE2 As IWorkspaceEdit2 = TryCast(CommMod.m_pWorkSpace, IWorkspaceEdit2)
			If pWSE2 IsNot Nothing AndAlso pWSE2.IsInEditOperation Then pWSE2.AbortEditOperation()
			MsgBox(ex.Message, vbInformation, "提示")
		End Try
	End Sub

	''' <summary>
	''' Closing is raised before FormClosing. Only an active edit session triggers the stop-edit
	''' prompt.
	''' </summary>
	Private Sub LMS_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
		Dim pWSE As IWorkspaceEdit = CType(CommMod.m_pWorkSpace, IWorkspaceEdit)
		If Not pWSE Is Nothing Then
			If pWSE.IsBeingEdited Then
				Dim exitCheck As New ExitAppCheck(mapcontrol.Object) 'Exit Application
				' Cancel keeps the form open, and FormClosing then skips the close commands and the shutdown.
				If exitCheck.StopEditNew = MsgBoxResult.Cancel Then
					e.Cancel = True
					Exit Sub
				End If
			End If
		End If
	End Sub


	''' <summary>
	''' Created in Load from the map control and theStatusBar, then handed to the command loader.
	''' </summary>
	Private m_StatusBar As CStatusBar

End Class
