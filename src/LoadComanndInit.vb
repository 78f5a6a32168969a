Partial Public Class LoadComannd
    ''' <summary>
    ''' Registers the hooks ("0" the map control's Object, "1" the TOC) and the click handlers
    ''' under the keys that the menu, toolbar and context menu loaders compute.
    ''' </summary>
    Private Sub initCommandSystem()
        ' CObj makes the .Object access late bound, so the hook under "0" is the map control's
        ' inner Object rather than the wrapper itself.
        m_commands.regHook("0", CObj(m_mapCtl).Object)
        m_commands.regHook("1", m_tocCtl)
        ' Keys come from each loader's own calcKey, so they match what that loader computes for
        ' its items.
        m_commands.regHandler(LoadWinformsMenuStrip.calcKey("menu", "0", "0"), AddressOf handler_mainmenu_0_0)
        m_commands.regHandler(LoadWinformsMenuStrip.calcKey("menu", "0", "1"), AddressOf handler_mainmenu_0_1)
        ' Items "1","0" and "1","1" of the menu, and likewise of the toolbar below, share one
        ' handler.
        m_commands.regHandler(LoadWinformsMenuStrip.calcKey("menu", "1", "0"), AddressOf handler_mainmenu_1_x)
        m_commands.regHandler(LoadWinformsMenuStrip.calcKey("menu", "1", "1"), AddressOf handler_mainmenu_1_x)
        m_commands.regHandler(LoadWinformsToolStrip.calcKey("tool", "0", "0"), AddressOf handler_tool_0_0)
        m_commands.regHandler(LoadWinformsToolStrip.calcKey("tool", "0", "1"), AddressOf handler_tool_0_1)
        m_commands.regHandler(LoadWinformsToolStrip.calcKey("tool", "1", "0"), AddressOf handler_tool_1_x)
        m_commands.regHandler(LoadWinformsToolStrip.calcKey("tool", "1", "1"), AddressOf handler_tool_1_x)
        ' Registers all four hook and button pairs for both context menus: eight keys, the map
        ' ones going to map_contextmenu_click and the TOC ones to tocSystem's handler.
        For Each hook As String In New String() {"0", "1"}
            For Each button As String In New String() {"0", "1"}
                m_commands.regHandler(LoadContextMenuWinForms.calcKey("mapmenu", hook, button), AddressOf map_contextmenu_click)
                m_commands.regHandler(LoadContextMenuWinForms.calcKey("tocmenu", hook, button), AddressOf tocSystem.handler_toc_menu_click)
            Next
        Next
        ' A fixed key, not built by any calcKey.
        m_commands.regHandler("toolbar_visible_changed", AddressOf handler_toolbar_visible_changed)
    End Sub
End Class
