' Builds a MenuStrip from XML menu nodes. loadMenuBar takes the command category from the node,
' then loadToolStripMenu and parseItemNode recurse into each other. A node with children becomes a
' submenu, and a leaf node becomes an item bound to a command from CommandSystem. Its click
' handler is picked by the key calcKey builds from the category, the hooktype and checkedButton.
' Errors are collected as text instead of thrown, so one bad item does not stop its siblings, and
' the caller receives the combined message. Handlers for every key used must already be registered
' in the CommandSystem.
Imports MelreRia.LMS.Survey.CommBase
Imports MelreRia.LMS.Survey.CommBase.CommMod
Imports ESRI.ArcGIS.SystemUI


<CLSCompliant(False)> _
Public Class LoadWinformsMenuStrip
    Dim commands As CommandSystem
    ''' <summary>
    ''' One category value serves the whole recursion; it is replaced on each loadMenuBar call and
    ''' defaults to "menu".
    ''' </summary>
    Private m_cmdcat As String = "menu"
    Dim m_menuStrip As MenuStrip
#Region " 初始化 "
    Public Sub New(ByVal cmds As CommandSystem, ByVal strip As MenuStrip)
        commands = cmds
        m_menuStrip = strip
    End Sub
    Public Function loadMenuBar(ByVal node As Xml.XmlNode) As String
        m_cmdcat = XmlParser.readAttribute(node, "cmdcat", "menu")
        Dim errmsg As String = loadToolStripMenu(m_menuStrip.Items, node)
        Return errmsg
    End Function
    ''' <summary>
    ''' Handles both ToolStrip and older MenuItem collections; any other list gets no separator.
    ''' </summary>
    Protected Sub addSeparator(ByVal coll As IList)
        If TypeOf coll Is ToolStripItemCollection Then
            coll.Add(New ToolStripSeparator())
        ElseIf TypeOf coll Is Menu.MenuItemCollection Then
            coll.Add(New MenuItem("-"))
        End If
    End Sub
    Private Function loadToolStripMenu(ByVal coll As IList, ByVal menuNode As Xml.XmlNode) As String
        Dim errMsg As String = String.Empty

        Try
            ' Nodes with no attribute collection, such as comments and text nodes, are skipped.
            For Each subMenu As Xml.XmlNode In menuNode.ChildNodes

                If subMenu.Attributes Is Nothing Then Continue For
                Dim caption As String = XmlParser.readAttribute(subMenu, "caption", String.Empty)
                Dim shortcut As String = XmlParser.readAttribute(subMenu, "shortcut", String.Empty)
                Dim BeginGroup As String = XmlParser.readAttribute(subMenu, "BeginGroup", String.Empty)

                Dim parts() As String
                Dim mainKey As String

                ' Only the last "+"-separated part of the shortcut is kept; "Ctrl+O" becomes "O".
                If shortcut IsNot String.Empty Then
                    parts = shortcut.Split("+"c)
                    shortcut = parts(parts.Length - 1)
                End If

                ' Any BeginGroup value that contains "1" puts a separator before this item.
                If BeginGroup.Contains("1") Then addSeparator(coll)
                Dim item As New ToolStripMenuItem(caption)
                ' The caption only shows the key, so "Open" with shortcut "Ctrl+O" reads
                ' "Open(O)"; no real shortcut key is assigned to the item.
                If shortcut IsNot String.Empty Then
                    parts = shortcut.Split("+"c)
                    mainKey = parts(parts.Length - 1)
                    item.Text = caption + "(" + mainKey + ")"
                End If
                Dim msg As String = parseItemNode(item, subMenu)
                If 0 < msg.Length Then
                    errMsg += msg + vbCr
                End If
                ' A submenu stays with the children that loaded; only a failed plain item is left out.
                If 0 = msg.Length OrElse subMenu.HasChildNodes Then coll.Add(item)

            Next
        Catch ex As Exception
            ' An exception here ends the loop, so the remaining siblings at this level are not
            ' added, and the message names the parent menu's caption.
            Dim menu As String = XmlParser.readAttribute(menuNode, "caption", String.Empty)
            lms_log("{0}:{1}", menu, ex.StackTrace)
            errMsg += String.Format("子菜单[{0}]异常：{1}", menu, ex.Message)
        End Try
        Return errMsg
    End Function
    Private Function parseItemNode(ByVal item As ToolStripMenuItem, ByVal node As Xml.XmlNode) As String

        Try
            If node.Attributes Is Nothing Then Return String.Empty
            ' A node with children becomes a submenu, and its children go into this item's
            ' drop-down; no command is bound to the submenu itself.
            If node.HasChildNodes Then
                Return loadToolStripMenu(item.DropDownItems, node)
            End If


            Dim name As String = XmlParser.readAttribute(node, "name", String.Empty)
            item.Tag = name

            Dim cmd As ICommand = commands.parseCommand(node)
            ' With no command, the item keeps its text but has no handler, and the empty message
            ' means it is still added to the menu.
            If cmd Is Nothing Then Return ""

            Dim ischeked As String = XmlParser.readAttribute(node, "checked", "0").Trim()
            item.Checked = ischeked.Contains("1")

            Dim hooktype As String = XmlParser.readAttribute(node, "hooktype", "0").Trim()
            Dim checkedButton As String = XmlParser.readAttribute(node, "checkedButton", "0").Trim()
            ' With category "menu" and both attributes left at their defaults, the key is
            ' "menu-tdmenuclick-0-0".
            Dim key As String = calcKey(m_cmdcat, hooktype, checkedButton)

            ' getHandler throws for an unregistered key, and the catch below then returns a
            ' message, so a plain item is left out of the menu.
            AddHandler item.Click, commands.getHandler(key)

            Dim bmp As System.Drawing.Bitmap = Nothing
            Try
                ' cmd.Bitmap is a bitmap handle passed as a number. A zero or invalid handle makes
                ' FromHbitmap throw, and the item simply gets no image.
                Dim hbitmap As New IntPtr(cmd.Bitmap)
                bmp = System.Drawing.Bitmap.FromHbitmap(hbitmap)
                If bmp IsNot Nothing Then
                    bmp.MakeTransparent()
                End If
            Catch ex As Exception
                bmp = Nothing
            End Try
            item.Image = bmp
        Catch ex As Exception
            Dim menu As String = XmlParser.readAttribute(node, "caption", String.Empty)
            lms_log("{0}:{1}", menu, ex.StackTrace)
            Return String.Format("菜单项[{0}]异常：{1}", menu, ex.Message)
        End Try
        Return String.Empty
    End Function
#End Region

    ''' <summary>
    ''' Public and Shared, so the same key format can be built without a loader instance.
    ''' </summary>
    Public Shared Function calcKey(ByVal cmdcat As String, ByVal hook As String, ByVal buttonType As String) As String
        Return cmdcat + "-tdmenuclick-" + hook + "-" + buttonType
    End Function

End Class
