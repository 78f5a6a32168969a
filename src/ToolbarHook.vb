' Builds WinForms menus and tool strips from XML configuration nodes, resolving each item node
' into an ICommand through a shared CommandSystem that also supplies the click handler for a
' computed key. The menu and toolbar loaders first read a cmdcat attribute into m_cmdcat and then
' walk the child nodes, so every handler key built during one load uses that category. Menu
' failures are collected into a report string, while toolbar failures are shown in message boxes.
' Startup commands are parsed into a caller's list, and a status bar class fills fixed panels with
' the operation, projection details, scale, cursor coordinates and user name taken from the map
' control.
Imports System
Imports System.Xml
Imports System.Windows.Forms
Imports ESRI.ArcGIS.SystemUI
Imports System.Drawing
Imports MelreRia.LMS.Survey.CommBase

''' <summary>
''' 通用的上下文菜单命令加载器，支持winform的上下文菜单。
''' </summary>
<CLSCompliant(False)> _
Public Class LoadContextMenuWinForms
    ''' <summary>
    ''' 外部的命令系统
    ''' </summary>
    Dim commands As CommandSystem
    ''' <summary>
    ''' Registry that receives each loaded context menu under its name, so other code can look the
    ''' menu up later.
    ''' </summary>
    Dim m_cmSet As ContextMenuSet
    ''' <summary>
    ''' Command category used in handler keys; loadMenu overwrites it from the root node's cmdcat
    ''' attribute, and nested submenus reuse that value.
    ''' </summary>
    Dim m_cmdcat As String = "contextmenu"

    ''' <param name="cmds">外部的Command管理器</param>
    Public Sub New(ByVal cmds As CommandSystem, ByVal cmSet As ContextMenuSet)
        commands = cmds
        m_cmSet = cmSet
    End Sub

    ''' <summary>
    ''' 使用winform的上下文菜单加载指定的菜单结点
    ''' </summary>
    ''' <param name="node">结点</param>
    ''' <returns>返回值表示解析过程，</returns>
    Function loadMenu(ByVal node As XmlNode) As String
        ' Must be set before any items are parsed, because parseItemNode builds every handler key
        ' from m_cmdcat.
        m_cmdcat = XmlParser.readAttribute(node, "cmdcat", "contextmenu")
        Dim cm As New System.Windows.Forms.ContextMenu
        cm.Tag = XmlParser.readAttribute(node, "name", String.Empty)
        cm.Name = XmlParser.readAttribute(node, "caption", "浮动菜单")
        ' The menu is registered under its name before its items load, so it stays registered even
        ' when some items fail.
        m_cmSet.regMenu(CStr(cm.Tag), cm)

        ' Delegates to the private overload, which recurses through parseItemNode for submenus and
        ' returns the combined failure report.
        Return loadMenu(cm.MenuItems, node) '加载菜单的菜单项到菜单中
    End Function

    ''' <summary>
    ''' 加载菜单项结点所定义的菜单到一个菜单项集合中
    ''' </summary>
    ''' <param name="menuNode">菜单项结点</param>
    ''' <returns>表示解析过程，通常返回值是空串，如果有不成功的解析则报告不成功的菜单项信息</returns>
    Private Function loadMenu(ByVal coll As IList, _
                              ByVal menuNode As XmlNode) As String

        ' Accumulates one line per failed item, each ended with vbCr; it stays empty when every
        ' item loads.
        Dim reportStr As String = String.Empty '记录加载信息
        Dim mi As MenuItem
        For Each child As XmlNode In menuNode.ChildNodes
            If child.Attributes Is Nothing Then Continue For '结点没有属性，是注释或文本

            Dim caption As String = XmlParser.readAttribute(child, "caption", String.Empty)
            Dim stMenuShortcut As String = XmlParser.readAttribute(child, "shortcut", String.Empty)
            Dim sDivide As String = XmlParser.readAttribute(child, "BeginGroup", String.Empty)

            '取出快捷方式名称
            If stMenuShortcut IsNot String.Empty Then
                ' Keeps only the text after the last '+', so "Ctrl+S" becomes "S".
                Dim parts() As String = stMenuShortcut.Split(New Char() {"+"c})
                stMenuShortcut = parts(parts.Length - 1)
            End If

            ' Any value containing "1" (for example "1" or "10") inserts a separator; it is added
            ' before the item is parsed, so the separator remains even if the item is then left
            ' out.
            If sDivide.Contains("1") Then
                coll.Add(New MenuItem("-"))
            End If
            mi = New MenuItem(caption)
            If stMenuShortcut IsNot String.Empty Then   '快捷方式
                ' With caption "保存" and shortcut "Ctrl+S", the text shown becomes "保存(S)"; only
                ' the displayed text changes and no shortcut key is bound.
                Dim parts() As String = stMenuShortcut.Split(New Char() {"+"c})
                Dim mainkey As String = parts(parts.Length - 1)
                mi.Text = caption & "(" & mainkey & ")"
            End If

            Try
                ' A plain item is added only when its parse reports nothing. A submenu stays
                ' with the children that loaded, and a failed child's message is reported.
                Dim errReport As String = parseItemNode(mi, child)
                If 0 < errReport.Length Then
                    reportStr &= errReport & vbCr
                End If
                If 0 = errReport.Length OrElse child.HasChildNodes Then coll.Add(mi)
            Catch ex As Exception
                ' Exceptions that escape parseItemNode leave the item out, but the loop continues
                ' with the next sibling.
                reportStr = reportStr & "处理[" & caption & "]时异常：" & ex.Message & vbCr
            End Try
        Next
        Return reportStr
    End Function

    ''' <summary>
    ''' 解析菜单项结点，并且将命令加载到菜单项中
    ''' </summary>
    ''' <param name="node">菜单项结点</param>
    ''' <returns>无异常则返回空串</returns>
    Private Function parseItemNode(ByVal item As MenuItem, ByVal node As System.Xml.XmlNode) As String
        ' Errors are turned into a returned message rather than thrown, so one bad item does not
        ' stop its siblings from loading.
        Try
            If node.Attributes Is Nothing Then Return String.Empty
            ' A node with children becomes a submenu, and its children's report is returned as
            ' this item's report; no command is parsed for the submenu node itself.
            If node.HasChildNodes Then '要建立子菜单
                Return loadMenu(item.MenuItems, node)
            Else
                Dim cmd As ICommand
                Dim name As String = XmlParser.readAttribute(node, "name", String.Empty)
                ' The leaf's name is kept in Tag, where click handlers or later lookups can
                ' identify which item was clicked.
                item.Tag = name
                cmd = commands.parseCommand(node)
                ' An unparseable command returns an empty report, so the caller still adds the
                ' item, but without a click handler.
                If cmd Is Nothing Then
                    Return ""
                End If

                Dim checked As String = XmlParser.readAttribute(node, "checked", "0").Trim()
                ' Any value containing "1" sets the item's check mark; the default "0" leaves it
                ' unchecked.
                item.Checked = checked.Contains("1")

                '事先建立键
                Dim htype As String = XmlParser.readAttribute(node, "hooktype", "0").Trim()
                Dim cbtn As String = XmlParser.readAttribute(node, "checkedButton", "0").Trim()
                ' With category "contextmenu", hooktype "0" and checkedButton "0", the key is
                ' "contextmenu-menuclick-0-0", so items that share these values share one handler.
                Dim key As String = calcKey(m_cmdcat, htype, cbtn)
                AddHandler item.Click, commands.getHandler(key)
            End If
        Catch ex As Exception
            Dim caption As String = XmlParser.readAttribute(node, "caption", String.Empty)
            ' The stack trace goes to the log, while only the message is returned to the caller's
            ' report.
            lms_log("{0}:{1}", caption, ex.StackTrace)
            Return String.Format("处理菜单项[{0}]-异常：{1}{2}", caption, vbCrLf, ex.Message)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' 计算命令的key
    ''' </summary>
    ''' <param name="cmdcat">命令系统</param>
    ''' <param name="hook">命令从属容器</param>
    ''' <param name="buttonType">单选按钮类型</param>
    ''' <returns>返回用于进行缓存的Key</returns>
    Public Shared Function calcKey(ByVal cmdcat As String, ByVal hook As String, ByVal buttonType As String) As String
        ' The "menuclick" segment keeps menu keys apart from toolbar keys, which use "tdtoolclick"
        ' with the same other parts.
        Return String.Format("{0}-menuclick-{1}-{2}", cmdcat, hook, buttonType)
    End Function
End Class

''' <summary>
''' 加载工具条
''' </summary>
<CLSCompliant(False)> _
Public Class LoadWinformsToolStrip
    ''' <summary>
    ''' 外部的命令系统
    ''' </summary>
    Private commands As CommandSystem
    ''' <summary>
    ''' Overwritten per toolbar by loadToolStrip, so each toolbar's buttons use that toolbar's
    ''' category.
    ''' </summary>
    Private m_cmdcat As String = "menu"
    ''' <summary>
    ''' Target container; finished strips are joined into its top panel.
    ''' </summary>
    Private m_container As ToolStripContainer

    ''' <param name="cmds">外部的Command管理器</param>
    Public Sub New(ByVal cmds As CommandSystem, _
                   ByVal container As ToolStripContainer)
        commands = cmds
        m_container = container
    End Sub

    ''' <summary>
    ''' 加载工具条集合结点所定义的工具条到容器中
    ''' </summary>
    ''' <param name="barsNode">工具条结点</param>
    Public Sub loadToolStrips( _
                     ByVal barsNode As XmlNode _
                            )
        For Each child As XmlNode In barsNode.ChildNodes
            If child.Attributes Is Nothing Then Continue For '结点没有属性，是注释或文本
            ' Only children named TOOLBAR, compared case-insensitively, are loaded; other elements
            ' are skipped silently.
            If Not String.Compare(child.Name.ToUpper(), "TOOLBAR") = 0 Then Continue For

            Dim caption As String = XmlParser.readAttribute(child, "caption", "toolbar")
            Try
                loadToolStrip(child)
            Catch ex As Exception
                ' A failure in one toolbar is shown with its caption as the title, and the loop
                ' moves on to the next toolbar.
                MsgBox(ex.Message, MsgBoxStyle.Information, caption)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' 解析一个toolbar结点，并且加载具有的菜单
    ''' </summary>
    ''' <param name="barNode">菜单栏结点</param>
    Private Sub loadToolStrip(ByVal barNode As System.Xml.XmlNode)
        If barNode.Attributes Is Nothing Then Return
        m_cmdcat = XmlParser.readAttribute(barNode, "cmdcat", "tool")
        Dim sbName As String
        Dim sbCaption As String
        Dim sbVisible As Boolean
        ' name, caption and visible are required: a missing attribute throws here, outside the
        ' inner Try, and is reported by loadToolStrips.
        sbName = barNode.Attributes("name").Value
        sbCaption = barNode.Attributes("caption").Value
        ' CBool accepts "True"/"False" or numeric text, where "0" gives False and any other number
        ' gives True; other text throws.
        sbVisible = CBool(barNode.Attributes("visible").Value)
        Dim rowText As String
        rowText = XmlParser.readAttribute(barNode, "row", "1")
        ' Non-numeric row text throws here, so the whole toolbar is skipped.
        Dim row As Integer = CInt(rowText)

        Try
            Dim strip As New ToolStrip
            strip.Name = sbName
            strip.Text = sbCaption
            strip.Visible = sbVisible
            ' Every strip shares the single handler registered under "toolbar_visible_changed".
            AddHandler strip.VisibleChanged, commands.getHandler("toolbar_visible_changed")
            For Each child As XmlNode In barNode.ChildNodes
                loadToolStripButton(strip, child)
            Next
            ' Joins the strip into the top panel at the given row, only after all its buttons have
            ' been added.
            m_container.TopToolStripPanel.Join(strip, row)
        Catch ex As Exception
            ' Any failure while building the strip discards the whole strip, and its cause is shown.
            MsgBox(sbCaption & vbCrLf & ex.Message, MsgBoxStyle.Information, sbName)
        End Try
    End Sub

    ''' <summary>
    ''' 计算命令的key
    ''' </summary>
    ''' <param name="cmdcat">命令系统</param>
    ''' <param name="hook">命令从属容器</param>
    ''' <param name="buttonType">单选按钮类型</param>
    ''' <returns>返回用于进行缓存的Key</returns>
    Public Shared Function calcKey(ByVal cmdcat As String, ByVal hook As String, ByVal buttonType As String) As String
        ' For category "tool", hooktype "1" and checkedButton "0", this gives
        ' "tool-tdtoolclick-1-0".
        Return String.Format("{0}-tdtoolclick-{1}-{2}", cmdcat, hook, buttonType)
    End Function

    ''' <summary>
    ''' 加载工具条的按钮
    ''' </summary>
    ''' <param name="node">按钮结点</param>
    Private Sub loadToolStripButton(ByVal strip As ToolStrip, ByVal node As System.Xml.XmlNode)
        ' Comments and text nodes inside a toolbar are ignored here.
        If node.NodeType <> XmlNodeType.Element Then Return
        If node.Name.ToUpper <> "BARITEM" Then Return '不是按钮则退出
        ' Declared outside Try so the error title at the end can include the caption once it has
        ' been read.
        Dim caption As String = String.Empty '改放在try外面
        Try
            Dim pic As Bitmap = Nothing '改在这里定义
            Dim cmd As ICommand

            ' The separator is added before the path and classname check, so a separator can
            ' appear even when the button itself is skipped.
            If XmlParser.readAttribute(node, "BeginGroup", "0").Contains("1") Then
                strip.Items.Add(New ToolStripSeparator)
            End If
            Dim name As String = XmlParser.readAttribute(node, "name", String.Empty)
            caption = XmlParser.readAttribute(node, "caption", String.Empty)

            Dim path As String = XmlParser.readAttribute(node, "path", String.Empty)
            Dim classname As String = XmlParser.readAttribute(node, "classname", String.Empty)
            ' Both path and classname must be non-blank; otherwise no button is created and
            ' nothing is reported.
            If path.Trim = "" OrElse _
               classname.Trim = "" Then Return

            Dim htype As String = XmlParser.readAttribute(node, "hooktype", "0")
            Dim checked As String = XmlParser.readAttribute(node, "checked", "0")
            Dim cbtn As String = XmlParser.readAttribute(node, "checkedButton", "0")
            cmd = commands.parseCommand(node)
            If cmd Is Nothing Then Return

            '将ESRI的QueryPicture返回的句柄转换为Bitmap
            pic = Nothing
            Try
                Dim ptr As IntPtr
                ' The command's Bitmap value is treated as a GDI bitmap handle; any failure to
                ' convert it leaves the button without an image, not without the button.
                ptr = New IntPtr(cmd.Bitmap)
                pic = Bitmap.FromHbitmap(ptr)
                If pic IsNot Nothing Then
                    pic.MakeTransparent()
                End If
            Catch ex As Exception
                pic = Nothing
            End Try

            ' The button shows only the image and tooltip; no Text is set, so a button whose image
            ' failed appears blank.
            Dim strBtn As New ToolStripButton
            strBtn.Tag = name
            strBtn.Image = pic
            strBtn.ToolTipText = cmd.Tooltip
            ' Unlike the menu loader, this value is not trimmed, but Contains("1") still matches
            ' it.
            strBtn.Checked = checked.Contains("1")
            Dim key As String = calcKey(m_cmdcat, htype, cbtn)
            AddHandler strBtn.Click, commands.getHandler(key)
            strip.Items.Add(strBtn)
        Catch ex As Exception
            ' The stack trace fills the message body, and the title shows "caption:message".
            MsgBox(ex.StackTrace, MsgBoxStyle.Information, String.Format("{0}:{1}", caption, ex.Message))
        End Try
    End Sub
End Class

''' <summary>
''' 加载初始化命令，Newtoolbar专用方法
''' </summary>
Public Class LoadStartupCommands
    ''' <summary>
    ''' 外部的命令系统
    ''' </summary>
    Dim commands As CommandSystem
    Dim m_cmdcat As String = "contextmenu"

    ''' <param name="cmds">外部的Command管理器</param>
    Public Sub New(ByVal cmds As CommandSystem)
        commands = cmds
    End Sub

    ''' <summary>
    ''' 加载结点的子结点所定义的命令到命令列表中
    ''' </summary>
    ''' <param name="node">命令集合结点</param>
    ''' <returns>表示解析过程，通常返回值是空串，如果有不成功的解析则报告不成功的菜单项信息</returns>
    Public Function loadCommands(ByVal init_commands As IList, _
                                 ByVal node As XmlNode) As String
        Dim reportStr As String = ""

        '加载子结点定义的命令
        For Each child As XmlNode In node.ChildNodes
            ' Every child, including comments or text nodes, is handed to parseCommand; only
            ' non-Nothing results are kept, in document order.
            Dim cmd As ICommand = commands.parseCommand(child)
            If cmd IsNot Nothing Then
                init_commands.Add(cmd)
            End If
        Next
        ' reportStr is never changed, so this returns an empty string.
        Return reportStr
    End Function
End Class

''' <summary>
''' 状态栏类
''' </summary>
Partial Public Class CStatusBar
    ''' <summary>
    ''' Map control whose spatial reference and scale feed the coordinate, meridian and scale
    ''' panels.
    ''' </summary>
    Private WithEvents m_pMapControl As ESRI.ArcGIS.MapControl.MapControl

    Friend WithEvents m_StatusBar As System.Windows.Forms.StatusBar
    Friend WithEvents StatusBarPanel1 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBarPanel6 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBarPanel2 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBarPanel3 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBarPanel4 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents StatusBarPanel5 As System.Windows.Forms.StatusBarPanel
    Private m_Control As System.Windows.Forms.Control
    ''' <summary>
    ''' InitStatusBar dereferences m_StatusBar, so it must already be assigned when InitStatusBar
    ''' runs.
    ''' </summary>
    Public Sub New(ByVal hook As Object, ByVal StatusBar As System.Windows.Forms.StatusBar)
        SetStatusBar(hook, StatusBar)
        InitStatusBar()
    End Sub

    Private Sub InitStatusBar()
        StatusBarPanel1 = New System.Windows.Forms.StatusBarPanel
        StatusBarPanel1.Width = 200

        StatusBarPanel6 = New System.Windows.Forms.StatusBarPanel
        StatusBarPanel6.Width = 220

        StatusBarPanel2 = New System.Windows.Forms.StatusBarPanel
        StatusBarPanel2.Width = 80

        StatusBarPanel3 = New System.Windows.Forms.StatusBarPanel
        StatusBarPanel3.Width = 150

        StatusBarPanel4 = New System.Windows.Forms.StatusBarPanel
        StatusBarPanel4.Width = 150

        StatusBarPanel5 = New System.Windows.Forms.StatusBarPanel
        StatusBarPanel5.Width = 100


        Me.m_StatusBar.Name = "StatusBar1"
        ' The AddRange order sets the left-to-right display order: operation, meridian, scale, X,
        ' Y, user name.
        Me.m_StatusBar.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.StatusBarPanel1, Me.StatusBarPanel6, Me.StatusBarPanel2, Me.StatusBarPanel3, Me.StatusBarPanel4, Me.StatusBarPanel5})
        Me.m_StatusBar.ShowPanels = True
    End Sub

    Private Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, _
                ByVal Y As Integer, ByVal mapX As Double, ByVal mapY As Double)
        If Button = 4 Then Exit Sub
        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint

        ' The map's spatial reference is assigned to a projected coordinate system interface, so a
        ' map without one cannot supply a central meridian or false easting.
        Dim projCoord As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem = m_pMapControl.Map.SpatialReference
        Dim sUnits As String
        Dim meridian As String = projCoord.CentralMeridian(True)

        ' The meridian and false easting are rewritten on every mouse move, with the false easting
        ' shown to two decimals.
        StatusBarPanel6.Text = "中央子午线：" & meridian & ",东伪偏移：" & Format(projCoord.FalseEasting, "#.00")
        pPoint = New ESRI.ArcGIS.Geometry.PointClass  '定位

        pPoint.X = mapX
        pPoint.Y = mapY
        Select Case MelreRia.LMS.Survey.MapView.CommonMapView.m_MapUnit
            Case ESRI.ArcGIS.esriSystem.esriUnits.esriMeters
                sUnits = Format(pPoint.X, "###,###,###.##")
                Me.StatusBarPanel3.Text = "X：" & sUnits & " 米"
                sUnits = Format(pPoint.Y, "###,###,###.##")
                Me.StatusBarPanel4.Text = "Y：" & sUnits & " 米"
            Case ESRI.ArcGIS.esriSystem.esriUnits.esriKilometers
                ' Map units are metres, so multiplying by 0.001 shows kilometres: 12345.6 becomes
                ' "12.35 公里".
                sUnits = Format(pPoint.X * 0.001, "###,###,###.##")
                Me.StatusBarPanel3.Text = "X：" & sUnits & " 公里"
                sUnits = Format(pPoint.Y * 0.001, "###,###,###.##")
                Me.StatusBarPanel4.Text = "Y：" & sUnits & " 公里"
            Case ESRI.ArcGIS.esriSystem.esriUnits.esriDecimalDegrees
                Dim lCM As Integer = projCoord.CentralMeridian(True)
                Dim iCor As ESRI.ArcGIS.Geometry.esriSRProjCS4Type = ESRI.ArcGIS.Geometry.esriSRProjCS4Type.esriSRProjCS_Xian1980_3_Degree_GK_CM_75E
                ' Advances the enumeration value one step for each 3-degree meridian below the
                ' central meridian; for 117 it stops 14 steps past the 75E value, and for a
                ' meridian that is not matched the loop runs to its end.
                For iCmer As Integer = 75 To 135 Step 3
                    If lCM = iCmer Then
                        Exit For
                    End If
                    iCor = iCor + 1
                Next
                Dim pGeographicCS As ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem = projCoord.GeographicCoordinateSystem
                With pPoint
                    .SpatialReference = projCoord
                    ' Reprojects the point into the projection's geographic system, so X and Y
                    ' become longitude and latitude in degrees.
                    .Project(pGeographicCS)
                End With
                Dim d As Double
                Dim degX, degY As Integer
                Dim minY, secY As Integer
                Dim minX, secX As Integer
                ' Splits decimal degrees into degrees, minutes and whole seconds: for 116.5125,
                ' degX is 116, d is 30.75, minX is 30 and secX is 45, giving 116°30'45" E.
                degX = Math.Truncate(pPoint.X)
                d = (pPoint.X - degX) * 60
                minX = Math.Truncate(d)
                ' Floor drops fractional seconds, so the shown seconds are never rounded up.
                secX = Math.Floor((d - minX) * 60)
                degY = Math.Truncate(pPoint.Y)
                d = (pPoint.Y - degY) * 60
                minY = Math.Truncate(d)
                secY = Math.Floor((d - minY) * 60)
                sUnits = CStr(degX) & "°" & CStr(minX) & "'" & CStr(secX) & """" & " E"
                Me.StatusBarPanel3.Text = "经度：" & sUnits
                sUnits = CStr(degY) & "°" & CStr(minY) & "'" & CStr(secY) & """" & " N"
                Me.StatusBarPanel4.Text = "纬度：" & sUnits
        End Select
    End Sub

    Private Sub OnAfterScreenDraw(ByVal hdc As Integer)
        ' The "N0" format groups digits with no decimals, so a scale of 25000 shows as "1:25,000"
        ' under a culture that uses commas.
        Me.StatusBarPanel2.Text = "1:" + Format(GetScale(), "N0")
        ' The user-name panel is updated only when a name is set; otherwise it keeps its previous
        ' text.
        If Not CommMod.G_strUserName Is Nothing Then
            Me.StatusBarPanel5.Text = "用户名:" & CommMod.G_strUserName
        End If
    End Sub
    Public Sub SetCurrentOperate(ByVal strOperate As String)
        Me.StatusBarPanel1.Text = "操作：" + strOperate
    End Sub

    Private Function GetScale() As Double
        ' The control found from the display's window handle is cached on first use, so the lookup
        ' happens only once.
        If (m_Control Is Nothing) Then
            Dim ptr As IntPtr
            ptr = New IntPtr(m_pMapControl.ActiveView.ScreenDisplay.hWnd)
            m_Control = Control.FromHandle(ptr)
        End If

        ' The scale comes straight from the map control, independent of the cached control.
        GetScale = m_pMapControl.MapScale
    End Function
End Class
