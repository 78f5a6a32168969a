' Connects an ArcGIS TOC control, a context menu and a CommandSystem; setMenu must run first,
' because every handler uses the fields it fills. A mouse-down hit-tests the TOC and stores the
' layer under the pointer in clyr. A left click toggles that layer's visibility and selection, and
' a right click shows the menu. When the menu pops up, each item is enabled and checked from the
' command named in its Tag. A menu click runs that command. Commands implementing ITocCommand
' receive the TOC and clyr first, so they act on the last layer clicked.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SystemUI
Imports MelreRia.LMS.Survey.CommonUtility
Imports MelreRia.LMS.Survey.MapEdit
Imports MelreRia.LMS.Survey.TocCommands
Imports MelreRia.LMS.Survey.MapView
Imports MelreRia.LMS.Survey.CommBase

<CLSCompliant(False)> _
Public Class TocCommandSystem

    Private WithEvents toc As ESRI.ArcGIS.TOCControl.TOCControl = Nothing
    Private WithEvents tocMenu As ContextMenu = Nothing
    ''' <summary>
    ''' Set by every mouse-down hit test and read by both menu handlers. It may be Nothing when the
    ''' click hit no layer.
    ''' </summary>
    Private clyr As ESRI.ArcGIS.Carto.ILayer = Nothing

    Private m_commands As CommandSystem = Nothing

    ''' <summary>Keeps the TOC, its menu and the commands; the TOC's clicks and the menu's popup go to the handlers below.</summary>
    Public Sub setMenu(ByVal tocCtl As ESRI.ArcGIS.TOCControl.ITOCControl2, ByVal menu As Menu, ByVal commands As CommandSystem)
        toc = CType(tocCtl, ESRI.ArcGIS.TOCControl.TOCControl)
        tocMenu = CType(menu, ContextMenu)
        m_commands = commands
        AddHandler toc.OnMouseDown, AddressOf handler_toc_mousedown
        AddHandler tocMenu.Popup, AddressOf handler_tocmenu_popup
    End Sub

    Public Sub handler_toc_menu_click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' The sender must be a MenuItem whose Tag holds the command name.
            Dim mnuitem As MenuItem = sender
            Dim commandName As String = CStr(mnuitem.Tag)
            Dim cmd As ESRI.ArcGIS.SystemUI.ICommand = m_commands.findCommand(commandName)
            ' A Tag that names no registered command makes the click do nothing.
            If cmd Is Nothing Then
                Exit Sub
            End If
            Dim tocCommand As TocCommands.ITocCommand = Nothing
            If TypeOf cmd Is ITocCommand Then
                tocCommand = cmd
                tocCommand.setTocControl(toc.Object, clyr)
            End If
            cmd.OnClick()
        Catch ex As Exception
            MsgBox(ex.StackTrace, MsgBoxStyle.OkOnly, ex.Message)
        End Try
    End Sub


    Private Sub handler_tocmenu_popup(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The Try sits inside the loop, so a failure on one item still lets the remaining items be
        ' updated.
        For Each item As MenuItem In tocMenu.MenuItems
            Try
                Dim cmd As ESRI.ArcGIS.SystemUI.ICommand = m_commands.findCommand(item.Tag)
                If cmd Is Nothing Then
                    ' Items whose Tag names no command stay disabled.
                    item.Enabled = False
                Else
                    Dim tocCommand As TocCommands.ITocCommand = Nothing
                    If TypeOf cmd Is ITocCommand Then
                        tocCommand = cmd
                        ' The layer is handed over before Enabled and Checked are read, so the
                        ' item state reflects the layer under the right-click.
                        tocCommand.setTocControl(toc.Object, clyr)
                    End If

                    item.Enabled = cmd.Enabled
                    item.Checked = cmd.Checked
                End If


            Catch ex As Exception
                MsgBox(ex.StackTrace, MsgBoxStyle.OkOnly, ex.Message)
            End Try
        Next
    End Sub

    '选择已经画好的设施图层
    '第一个参数 ， 1表示左边， 2表示右边, 3表示中间
    Private Sub handler_toc_mousedown(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Dim item As ESRI.ArcGIS.TOCControl.esriTOCControlItem

        Try
            Dim map As ESRI.ArcGIS.Carto.IBasicMap = Nothing
            Dim unknown As Object = Nothing
            Dim data As Object = Nothing

            ' HitTest fills item, map and clyr by reference. clyr therefore always holds the
            ' result of the latest click.
            toc.HitTest(x, y, item, map, clyr, unknown, data) '获取点击的图层

            If (button = 1) Then
                ' A left click on empty space or a non-layer item does nothing further.
                If clyr Is Nothing Then Exit Sub '如果是空的话，需要处理的

                '左键点击，只需要控制图层的显示，这里不需要处理
                CommonMapView.setLayerVisubleAndSelect(clyr, x, y)
            Else
                ' Button 3, the middle button, is ignored.
                If (button = 2) Then
                    '右键点击，需要显示TOC菜单，默认是选中该图层，只可以编辑当前图层
                    Dim windowhandle As IntPtr = New System.IntPtr(toc.hWnd)
                    ' The menu's owner is the TOC's own window, in whose coordinates x and y are given.
                    Dim tocWindow As Control = Control.FromChildHandle(windowhandle)
                    ' Showing the menu raises Popup, which refreshes every item against the clyr
                    ' just set.
                    tocMenu.Show(tocWindow, New System.Drawing.Point(x, y))
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.StackTrace, MsgBoxStyle.OkOnly, ex.Message)
        End Try
    End Sub

End Class
