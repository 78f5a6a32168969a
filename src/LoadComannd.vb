' Builds the WinForms main menu, toolbars and context menus from an XML file and routes their
' clicks to ArcGIS commands held in one shared command system. The host sets the map control, TOC
' control, tool strip container and status bar through the properties, then calls readMenuXML.
' That call prepares the command system, loads every menu part and the startup and close command
' lists, and then binds the TOC and map context menus. Click handlers find the command through the
' clicked item's Tag, then either make a tool current on the map control or run the command. Most
' of them then refresh the enabled and checked state of every item in the top tool strip panel.
Imports MelreRia.LMS.Survey.CommBase
Partial Public Class LoadComannd
    Dim mVarShar As cvshareLib.IVarShare
    Private mUtilHelper As CommonUtilityLib.MapTrack

    Dim m_component As New Hashtable '存放MAPCONTROL,TOC等对象
    Dim m_mapCtl As ESRI.ArcGIS.MapControl.IMapControl2
    Dim m_tocCtl As ESRI.ArcGIS.TOCControl.ITOCControl2
    Dim m_stripContainer As System.Windows.Forms.ToolStripContainer
    Dim m_StatusBar As CStatusBar '状态条
    Dim m_topMenu As System.Windows.Forms.MenuStrip '隐藏菜单
    Dim m_sSysType As String '系统名称
    ''' <summary>
    ''' This is built while the object is constructed, so it is passed the status bar field as it
    ''' stands before any property setter runs; assigning StatusBar later does not change what was
    ''' passed here.
    ''' </summary>
    Dim m_commands As New CommandSystem(m_StatusBar) '所有命令
    ''' <summary>
    ''' Filled by the context menu loader and then read by name, "mapmenu" for the map control and
    ''' "tocmenu" for the TOC.
    ''' </summary>
    Dim m_ctxmenus As New ContextMenuSet
    ''' <summary>
    ''' Filled from every StartupCommands node in the XML; the host reads it through
    ''' getinit_commands.
    ''' </summary>
    Dim init_commands As IList(Of ESRI.ArcGIS.SystemUI.ICommand) = New List(Of ESRI.ArcGIS.SystemUI.ICommand)
    ''' <summary>
    ''' Filled from every CloseConnectionCommands node, and run in list order by
    ''' InvokeCloseCommands.
    ''' </summary>
    Dim close_commands As IList(Of ESRI.ArcGIS.SystemUI.ICommand) = New List(Of ESRI.ArcGIS.SystemUI.ICommand)

    ''' <summary>
    ''' Caches the item list of the toolbar submenu after the first successful lookup and is never
    ''' cleared, so it keeps pointing at the collection that was found first.
    ''' </summary>
    Dim m_coll_toolbars As ToolStripItemCollection = Nothing
    Dim mapcontrol_contextmenu As ContextMenu

    Dim tocSystem As New TocCommandSystem


    Public Sub New(ByVal sysType As String)
        m_sSysType = sysType
    End Sub

    Public Property AxMapControl() As ESRI.ArcGIS.MapControl.IMapControl2
        Get
            Return m_mapCtl
        End Get
        Set(ByVal Value As ESRI.ArcGIS.MapControl.IMapControl2)
            m_mapCtl = Value
        End Set
    End Property

    Public Property AxTOCControl() As ESRI.ArcGIS.TOCControl.ITOCControl2
        Get
            Return m_tocCtl
        End Get
        Set(ByVal Value As ESRI.ArcGIS.TOCControl.ITOCControl2)
            m_tocCtl = Value
        End Set
    End Property

    Public Property toolContainer() As System.Windows.Forms.ToolStripContainer
        Get
            Return m_stripContainer
        End Get
        Set(ByVal Value As System.Windows.Forms.ToolStripContainer)
            m_stripContainer = Value
        End Set
    End Property

    Public Property StatusBar() As CStatusBar
        Get
            Return m_StatusBar
        End Get
        Set(ByVal Value As CStatusBar)
            m_StatusBar = Value
        End Set
    End Property

    ''' <summary>
    ''' The order matters: the loaders resolve command ids against m_commands, so it is set up
    ''' first, and the two context menu steps read from m_ctxmenus, which only the XML load fills.
    ''' The container and both controls must already be assigned, because the loaders and the
    ''' binding steps use them.
    ''' </summary>
    Public Sub readMenuXML(ByVal xmlFile As String)
        Me.initCommandSystem()
        Me.loadMenuBarAndToolBarFromXML(xmlFile)
        toc_contextmenu_create() '创建TOC CONTROL默认菜单
        mapctrl_contextmenu_create()

    End Sub

    ''' <summary>
    ''' Returns the strip whose Name matches, first creating and adding a visible one if
    ''' m_stripContainer.Controls has no such key. If the container is unset or the lookup fails, it
    ''' shows the message and returns Nothing.
    ''' </summary>
    Private Function getToolBarByName(ByVal name As String, ByVal caption As String) As ToolStrip
        Dim toolstrip As ToolStrip
        Try
            If m_stripContainer.Controls.ContainsKey(name) = False Then
                toolstrip = New ToolStrip '不存在，创建一个
                toolstrip.Name = name '可以根据它查找控件
                toolstrip.Text = caption
                toolstrip.Visible = True
                m_stripContainer.Controls.Add(toolstrip)
            End If
            toolstrip = m_stripContainer.Controls(name)
            getToolBarByName = toolstrip
        Catch ex As Exception
            MsgBox(ex.Message, vbInformation + vbOKOnly, "提示")
            getToolBarByName = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Has no As clause, so it returns Object; callers get the list and must cast it themselves.
    ''' </summary>
    Public Function getinit_commands()
        Return Me.init_commands
    End Function

    Public Function getclose_commands()
        Return Me.close_commands
    End Function

    Public Function getm_commands()
        Return Me.m_commands
    End Function

    Private Sub loadMenuBarAndToolBarFromXML(ByVal xmlFile As String)
        Dim xmlDoc As Xml.XmlDocument
        Dim MenuBarNodes As Xml.XmlNodeList
        Dim diagnostic_msg As String = String.Empty
        '先清空顶级菜单和工具栏
        Me.m_topMenu = New MenuStrip
        Try
            Me.m_topMenu.Items.Clear()
            xmlDoc = New Xml.XmlDocument
            xmlDoc.Load(xmlFile)
            ' Only the first MainMenu node is loaded; loadMenuBar returns text naming the items
            ' that failed, and empty text means every item loaded.
            MenuBarNodes = xmlDoc.GetElementsByTagName("MainMenu")
            Dim mainMenuLoader As New LoadWinformsMenuStrip(Me.m_commands, Me.m_topMenu)
            If MenuBarNodes.Count > 0 Then
                diagnostic_msg &= mainMenuLoader.loadMenuBar(MenuBarNodes(0))
                If 0 < diagnostic_msg.Length Then
                    diagnostic_msg = "下列菜单项没能成功加载\{" + diagnostic_msg + "\}"
                End If
                If 0 < diagnostic_msg.Length Then MsgBox(diagnostic_msg, MsgBoxStyle.Exclamation, xmlFile)
                ' Shown once: the closing message below reports only the context menus.
                diagnostic_msg = String.Empty
            End If
            ' Puts the freshly built menu strip into row 0 of the top panel, which is where
            ' updateCommandItemEnableStatus later looks for it.
            m_stripContainer.TopToolStripPanel.Join(Me.m_topMenu, 0)
            MenuBarNodes = xmlDoc.GetElementsByTagName("ToolBars")
            ' GetElementsByTagName returns an empty list rather than Nothing, so this test always
            ' passes, and the loop simply does nothing when the tag is absent.
            If MenuBarNodes Is Nothing = False Then
                Dim toolstripLoader As New LoadWinformsToolStrip(Me.m_commands, Me.m_stripContainer)
                Dim node As Xml.XmlNode
                For Each node In MenuBarNodes
                    toolstripLoader.loadToolStrips(node)
                Next
            End If

            MenuBarNodes = xmlDoc.GetElementsByTagName("ContextMenu")
            If MenuBarNodes Is Nothing = False Then
                Dim contextmenuLoader As New LoadContextMenuWinForms(Me.m_commands, Me.m_ctxmenus)
                Dim node As Xml.XmlNode
                For Each node In MenuBarNodes
                    ' Failures from all context menus are gathered into diagnostic_msg and shown
                    ' together once, after the command lists are loaded.
                    diagnostic_msg &= contextmenuLoader.loadMenu(node)
                Next
            End If

            MenuBarNodes = xmlDoc.GetElementsByTagName("StartupCommands")
            Dim definition_loader As New LoadStartupCommands(Me.m_commands)
            Dim xn As Xml.XmlNode
            For Each xn In MenuBarNodes
                ' Each matching node adds its commands to the same list, so two StartupCommands
                ' nodes give one combined list.
                definition_loader.loadCommands(init_commands, xn)
            Next
            MenuBarNodes = xmlDoc.GetElementsByTagName("CloseConnectionCommands")
            For Each xn In MenuBarNodes
                definition_loader.loadCommands(close_commands, xn)
            Next
            '读取工具条目前自带的默认菜单，以添加图标
            MenuBarNodes = xmlDoc.GetElementsByTagName("AppMetadata")
            If 0 < diagnostic_msg.Length Then
                MsgBox(diagnostic_msg, MsgBoxStyle.Exclamation, "提示！")
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "提示")

        End Try
    End Sub
    ''' <summary>
    ''' The item's Tag is the command id. Only a ToolStripButton or a ToolStripMenuItem is resolved;
    ''' any other sender gives Nothing.
    ''' </summary>
    Private Function buttonToCommand(ByVal sender As Object) As ESRI.ArcGIS.SystemUI.ICommand
        If TypeOf sender Is System.Windows.Forms.ToolStripButton Then
            Dim b As System.Windows.Forms.ToolStripButton = sender
            Return Me.m_commands.findCommand(b.Tag)

        ElseIf TypeOf sender Is System.Windows.Forms.ToolStripMenuItem Then
            Dim b As System.Windows.Forms.ToolStripMenuItem = sender
            Return Me.m_commands.findCommand(b.Tag)
        End If
        Return Nothing
    End Function

#Region "动态创建菜单"
    ''' <summary>
    ''' Selecting a tool that is not current makes it the map's current tool; selecting the current
    ''' tool again calls its OnClick instead. A plain command is clicked. Afterwards every menu and
    ''' toolbar item is re-synchronised.
    ''' </summary>
    Private Sub handler_mainmenu_0_0(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim cmd As ESRI.ArcGIS.SystemUI.ICommand = buttonToCommand(sender) '获取命令
            If Me.m_StatusBar Is Nothing = False Then m_StatusBar.SetCurrentOperate(cmd.Caption)
            If TypeOf cmd Is ESRI.ArcGIS.SystemUI.ITool Then
                If Me.m_mapCtl.CurrentTool Is cmd = False Then
                    Me.m_mapCtl.CurrentTool = cmd
                Else
                    cmd.OnClick()
                End If
            ElseIf TypeOf cmd Is ESRI.ArcGIS.SystemUI.ICommand Then
                cmd.OnClick()
            End If
            updateCommandItemEnableStatus()
        Catch ex As Exception
            CommMod.lms_log("<ERROR ctx='{0}'>{1}</>", "handler_mainmenu_0_0", ex.Message + ex.StackTrace)
            MsgBox(String.Format("<ERROR ctx='{0}'>{1}</>", "handler_mainmenu_0_0", ex.Message + ex.StackTrace))
        End Try
    End Sub 'click事件
    ''' <summary>
    ''' Does the same as handler_mainmenu_0_0, then flips the menu item's check mark. The flip comes
    ''' after the refresh, so it overrides the value copied from cmd.Checked: if the refresh set
    ''' Checked to True, the item ends up unchecked.
    ''' </summary>
    Private Sub handler_mainmenu_0_1(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim cmd As ESRI.ArcGIS.SystemUI.ICommand = buttonToCommand(sender) '获取命令
            If Me.m_StatusBar Is Nothing = False Then m_StatusBar.SetCurrentOperate(cmd.Caption)
            If TypeOf cmd Is ESRI.ArcGIS.SystemUI.ITool Then
                If Me.m_mapCtl.CurrentTool Is cmd = False Then
                    Me.m_mapCtl.CurrentTool = cmd
                Else
                    cmd.OnClick()
                End If
            ElseIf TypeOf cmd Is ESRI.ArcGIS.SystemUI.ICommand Then
                cmd.OnClick()
            End If
            updateCommandItemEnableStatus()
            Dim obj As System.Windows.Forms.ToolStripMenuItem = sender
            obj.Checked = Not obj.Checked
        Catch ex As Exception
            CommMod.lms_log("<ERROR ctx='{0}'>{1}</>", "handler_mainmenu_0_1", ex.Message + ex.StackTrace)
            MsgBox(String.Format("<ERROR ctx='{0}'>{1}</>", "handler_mainmenu_0_1", ex.Message + ex.StackTrace))
        End Try
    End Sub 'click事件
    ''' <summary>
    ''' Ignores tools entirely and only clicks plain commands; it does not refresh item states
    ''' afterwards.
    ''' </summary>
    Private Sub handler_mainmenu_1_x(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim cmd As ESRI.ArcGIS.SystemUI.ICommand = buttonToCommand(sender) '获取命令
            If Me.m_StatusBar Is Nothing = False Then m_StatusBar.SetCurrentOperate(cmd.Caption)
            If TypeOf cmd Is ESRI.ArcGIS.SystemUI.ITool Then
                Exit Sub
            ElseIf TypeOf cmd Is ESRI.ArcGIS.SystemUI.ICommand Then
                cmd.OnClick()
            End If
        Catch ex As Exception
            CommMod.lms_log("<ERROR ctx='{0}'>{1}</>", "handler_mainmenu_1_x", ex.Message + ex.StackTrace)
            MsgBox(String.Format("<ERROR ctx='{0}'>{1}</>", "handler_mainmenu_1_x", ex.Message + ex.StackTrace))
        End Try
    End Sub 'click事件
#End Region

#Region "动态创建工具条"
    ''' <summary>
    ''' The toolbar counterpart of handler_mainmenu_0_0: it sets or re-clicks tools, clicks
    ''' commands, then refreshes all items.
    ''' </summary>
    Private Sub handler_tool_0_0(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim cmd As ESRI.ArcGIS.SystemUI.ICommand = buttonToCommand(sender) '获取命令
            If Me.m_StatusBar Is Nothing = False Then m_StatusBar.SetCurrentOperate(cmd.Caption)
            If TypeOf cmd Is ESRI.ArcGIS.SystemUI.ITool Then
                If Me.m_mapCtl.CurrentTool Is cmd = False Then
                    Me.m_mapCtl.CurrentTool = cmd
                Else
                    cmd.OnClick()
                End If
            ElseIf TypeOf cmd Is ESRI.ArcGIS.SystemUI.ICommand Then
                cmd.OnClick()
            End If
            updateCommandItemEnableStatus()
        Catch ex As Exception
            CommMod.lms_log("<ERROR ctx='{0}'>{1}</>", "handler_tool_0_0", ex.Message + ex.StackTrace)
            MsgBox(String.Format("<ERROR ctx='{0}'>{1}</>", "handler_tool_0_0", ex.Message + ex.StackTrace))
        End Try
    End Sub
    ''' <summary>
    ''' Same as handler_tool_0_0, then flips the button's Checked after the refresh. The cast here
    ''' expects the sender to be a ToolStripButton.
    ''' </summary>
    Private Sub handler_tool_0_1(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim cmd As ESRI.ArcGIS.SystemUI.ICommand = buttonToCommand(sender) '获取命令
            If Me.m_StatusBar Is Nothing = False Then m_StatusBar.SetCurrentOperate(cmd.Caption)
            If TypeOf cmd Is ESRI.ArcGIS.SystemUI.ITool Then
                If Me.m_mapCtl.CurrentTool Is cmd = False Then
                    Me.m_mapCtl.CurrentTool = cmd
                Else
                    cmd.OnClick()
                End If
            ElseIf TypeOf cmd Is ESRI.ArcGIS.SystemUI.ICommand Then
                cmd.OnClick()
            End If
            updateCommandItemEnableStatus()
            Dim obj As System.Windows.Forms.ToolStripButton = sender
            obj.Checked = Not obj.Checked
        Catch ex As Exception
            CommMod.lms_log("<ERROR ctx='{0}'>{1}</>", "handler_tool_0_1", ex.Message + ex.StackTrace)
            MsgBox(String.Format("<ERROR ctx='{0}'>{1}</>", "handler_tool_0_1", ex.Message + ex.StackTrace))
        End Try
    End Sub
    ''' <summary>
    ''' Leaves early for tools, clicks plain commands only, and skips the state refresh.
    ''' </summary>
    Private Sub handler_tool_1_x(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim cmd As ESRI.ArcGIS.SystemUI.ICommand = buttonToCommand(sender) '获取命令
            If Me.m_StatusBar Is Nothing = False Then m_StatusBar.SetCurrentOperate(cmd.Caption)
            If TypeOf cmd Is ESRI.ArcGIS.SystemUI.ITool Then
                Return
            ElseIf TypeOf cmd Is ESRI.ArcGIS.SystemUI.ICommand Then
                cmd.OnClick()
            End If
        Catch ex As Exception
            CommMod.lms_log("<ERROR ctx='{0}'>{1}</>", "handler_tool_1_x", ex.Message + ex.StackTrace)
            MsgBox(String.Format("<ERROR ctx='{0}'>{1}</>", "handler_tool_1_x", ex.Message + ex.StackTrace))
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Finds the top menu item whose first two characters match the first literal, then the child
    ''' of that item whose first three characters match the second literal. It caches the child's
    ''' DropDownItems. If either item is missing it returns Nothing and leaves the cache empty, so
    ''' the search runs again on the next call.
    ''' </summary>
    Private Function getThe_TOOLBARS_Menu() As ToolStripItemCollection
        If Me.m_coll_toolbars Is Nothing = False Then Return Me.m_coll_toolbars
        Dim mainMenu As ToolStripMenuItem = Nothing
        For Each m As ToolStripItem In Me.m_topMenu.Items
            If String.Compare(m.Text, 0, "视图(&V)", 0, 2) = 0 Then ' vs2008及早期版本，如果添加了快速方式则菜单会变
                mainMenu = m
                Exit For
            End If
        Next
        If mainMenu Is Nothing Then Return Nothing
        For Each m As ToolStripItem In mainMenu.DropDownItems
            If String.Compare(m.Text, 0, "工具条(&T)", 0, 3) = 0 Then
                Me.m_coll_toolbars = CType(m, ToolStripMenuItem).DropDownItems
                Exit For
            End If
        Next
        Return Me.m_coll_toolbars
    End Function

    ''' <summary>
    ''' Matches the toolbar to a submenu entry by equal Text, then selects and repaints that entry;
    ''' with no submenu or no match, nothing happens.
    ''' </summary>
    Private Sub handler_toolbar_visible_changed(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim bar As ToolStrip = sender
        Dim toolbar_index_container As ToolStripItemCollection = getThe_TOOLBARS_Menu()
        If toolbar_index_container Is Nothing Then Return

        For Each m As ToolStripItem In toolbar_index_container
            If m.Text = bar.Text Then
                m.Select()
                m.Invalidate()
                Return
            End If
        Next
    End Sub


    Private Sub mapctrl_contextmenu_create()
        Try
            ' The named entry must be a classic WinForms ContextMenu; if it is missing or of
            ' another type, the message asks for mapmenu to be defined in the menu file.
            Me.mapcontrol_contextmenu = CType(Me.m_ctxmenus.getMenu("mapmenu"), ContextMenu)
            MapEdit.CommonMapEdit.NewMainContextMenu(Me.m_mapCtl, Me.mapcontrol_contextmenu)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "请在菜单文件中正确定义mapmenu")
        End Try
    End Sub

    ''' <summary>
    ''' Handles clicks from classic MenuItem entries, whose Tag holds the command id. Unknown ids
    ''' are ignored, and no state refresh follows.
    ''' </summary>
    Private Sub map_contextmenu_click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim id As String = CType(sender, System.Windows.Forms.MenuItem).Tag
            Dim cmd As ESRI.ArcGIS.SystemUI.ICommand
            cmd = Me.m_commands.findCommand(id)
            If cmd Is Nothing Then Return
            If Me.m_StatusBar Is Nothing = False Then m_StatusBar.SetCurrentOperate(cmd.Caption)
            If TypeOf cmd Is ESRI.ArcGIS.SystemUI.ITool Then
                If Me.m_mapCtl.CurrentTool Is cmd = False Then
                    Me.m_mapCtl.CurrentTool = cmd
                Else
                    cmd.OnClick()
                End If
            ElseIf TypeOf cmd Is ESRI.ArcGIS.SystemUI.ICommand Then
                cmd.OnClick()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub toc_contextmenu_create()
        Try
            Me.tocSystem.setMenu(Me.m_tocCtl, Me.m_ctxmenus.getMenu("tocmenu"), Me.m_commands)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "请在菜单文件中正确定义tocmenu")
        End Try
    End Sub

    ''' <summary>
    ''' Hooks the command to the map control's late-bound Object before clicking it, because
    ''' OnCreate must run before OnClick. The ByRef argument is not reassigned.
    ''' </summary>
    Private Sub executeMenuItem(ByRef pCommand As Object)
        Try
            Dim cmd As ESRI.ArcGIS.SystemUI.ICommand = pCommand

            cmd.OnCreate(CObj(Me.m_mapCtl).Object)
            cmd.OnClick()
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the first top menu item whose text contains parentMenuName (InStr is 1-based, so any
    ''' positive result is a match). It appends a new item with the given text and returns it, or
    ''' returns Nothing if there is no parent or an error is logged.
    ''' </summary>
    Private Function toolbarmenu_add(ByVal parentMenuName As String, ByVal menuName As String, ByRef bBeginGroup As Boolean) As ToolStripMenuItem
        Dim Count As Integer
        Dim i As Integer
        Dim add_index As Integer
        Dim NewMenu As ToolStripMenuItem
        Dim ParentMenuItem As ToolStripMenuItem
        Try
            ParentMenuItem = Nothing
            Count = Me.m_topMenu.Items.Count
            For i = 0 To Count - 1
                If InStr(Me.m_topMenu.Items(i).Text, parentMenuName) > 0 Then
                    ParentMenuItem = Me.m_topMenu.Items(i)
                    Exit For
                End If
            Next
            If ParentMenuItem Is Nothing Then Return Nothing
            NewMenu = New ToolStripMenuItem()
            NewMenu.Text = menuName
            add_index = ParentMenuItem.DropDownItems.Add(NewMenu)
            Return ParentMenuItem.DropDownItems(add_index)
        Catch ex As Exception
            CommMod.lms_log("<ERROR ctx='addMenuButtonItem'>" + ex.Message + "</>")
            Return Nothing
        End Try
    End Function
#Region "更新激活状态"
    ''' <summary>
    ''' Cleared at the start of each refresh, appended to for each item whose command threw, and
    ''' written to the log once at the end.
    ''' </summary>
    Dim m_diagnostic_msg As String = String.Empty '记录更新项目不能存在的诊断

    ''' <summary>
    ''' Recurses through submenus. Only leaf items with a Tag are updated: an id that cannot be
    ''' resolved disables the item, and exceptions are recorded under the item's Tag. Branch items
    ''' keep their own state, and children that are not ToolStripMenuItem, such as separators, are
    ''' skipped.
    ''' </summary>
    Private Sub updateMenuBarItems(ByVal item As ToolStripMenuItem)
        If item.HasDropDownItems = False Then
            If item.Tag Is Nothing Then Exit Sub
            Dim cmd As ESRI.ArcGIS.SystemUI.ICommand = Me.m_commands.findCommand(item.Tag)
            If cmd Is Nothing Then
                item.Enabled = False
            Else
                Try
                    item.Enabled = cmd.Enabled
                    item.Checked = cmd.Checked
                Catch ex As Exception
                    m_diagnostic_msg = m_diagnostic_msg + item.Tag + "{" + ex.Message + "}" + vbCrLf
                End Try
            End If
        Else
            Dim mi As ToolStripMenuItem
            Dim i As Integer = 0
            For i = 0 To item.DropDownItems.Count - 1
                If TypeOf (item.DropDownItems(i)) Is ToolStripMenuItem Then
                    mi = item.DropDownItems(i)
                    updateMenuBarItems(mi)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies Enabled from the command, and Checked only when the item is a ToolStripButton. An
    ''' item whose Tag does not resolve throws inside the inner Try, so its Tag is recorded in
    ''' m_diagnostic_msg.
    ''' </summary>
    Private Sub updateToolbarItem(ByVal o As ToolStripItem)
        Try
            If o.Tag Is Nothing = False Then
                Dim cmd As ESRI.ArcGIS.SystemUI.ICommand
                cmd = Me.m_commands.findCommand(o.Tag)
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
            CommMod.lms_log(o.Text + "[" + o.Tag + "]{" + ex.Message + "}") '不更新
        End Try
    End Sub

    ''' <summary>
    ''' Walks only the controls of the top panel. A MenuStrip is walked recursively, and every other
    ''' control is cast to ToolStrip and updated item by item. For example, a panel holding the main
    ''' menu and two toolbars gives three passes, then at most one log entry.
    ''' </summary>
    Sub updateCommandItemEnableStatus()
        Me.m_diagnostic_msg = String.Empty
        Dim n As Integer = Me.m_stripContainer.TopToolStripPanel.Controls.Count
        For i As Integer = 0 To n - 1
            Dim ctrl As Control = Me.m_stripContainer.TopToolStripPanel.Controls(i)
            If TypeOf ctrl Is MenuStrip Then
                For Each m As ToolStripMenuItem In CType(ctrl, MenuStrip).Items
                    updateMenuBarItems(m)
                Next
            Else
                For Each o As ToolStripItem In CType(ctrl, ToolStrip).Items
                    updateToolbarItem(o)

                Next
            End If

        Next i
        If 0 < Me.m_diagnostic_msg.Length Then
            CommMod.lms_log("<updateCommandItemEnableStatus>" + vbCrLf + m_diagnostic_msg + vbCrLf + "</updateCommandItemEnableStatus>")
        End If
    End Sub

    ''' <summary>
    ''' Runs the close commands in list order with no Try, so the first exception stops the loop and
    ''' reaches the caller.
    ''' </summary>
    Public Sub InvokeCloseCommands()
        Dim cmd As ESRI.ArcGIS.SystemUI.ICommand
        For Each cmd In Me.close_commands
            cmd.OnClick()
        Next
    End Sub

#End Region
End Class
