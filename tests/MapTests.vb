Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.MapControl
Imports ESRI.ArcGIS.TOCControl
Imports cvshareLib
Imports MelreRia.LMS.Survey.CommBase
Imports MelreRia.LMS.Survey.LmsMainForm
Imports MelreRia.LMS.Survey.MapView

''' <summary>
''' This is the same xUnit collection as the data tests, so tests from the two classes never run at
''' the same time.
''' </summary>
<Collection("window")>
Public Class MapTests
    ''' <summary>
    ''' This matches the TOC control's row height, and row 0 is the map. For example, y = 3 * 18 + 9
    ''' = 63 is the middle of row 3.
    ''' </summary>
    Private Const RowHeight As Integer = 18

    ''' <summary>The handler object behind a control's event whose type has a field of type T, and that field.</summary>
    Private Function HandlerField(Of T)(ByVal ctl As Object, ByVal eventName As String) As T
        ' A VB event keeps its handlers in a hidden field named after the event plus Event, so
        ' OnMouseDown is read through OnMouseDownEvent. With no subscriber that field is Nothing,
        ' and GetInvocationList throws.
        Dim handlers As [Delegate] = CType(GetField(ctl, eventName & "Event"), [Delegate])
        ' Each subscriber's target object is searched for the first field whose type is exactly T;
        ' a subclass does not match. Nothing comes back when no target has one.
        For Each d As [Delegate] In handlers.GetInvocationList()
            For Each fi As Reflection.FieldInfo In d.Target.GetType().GetFields(Flags)
                If fi.FieldType Is GetType(T) Then Return CType(fi.GetValue(d.Target), T)
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>Mono shows a context menu in a loop of its own (no timers); a posted call closes it.</summary>
    Private Sub HideSoon(ByVal menu As ContextMenu, ByVal ctl As Control)
        ' BeginInvoke posts the call to the control's message queue. It therefore runs once the
        ' menu's own loop pumps messages, and it calls ContextMenu's Hide by name.
        ctl.BeginInvoke(New MethodInvoker(Sub() Invoke(menu, GetType(ContextMenu), "Hide")))
    End Sub

    Private Function Snap() As Boolean
        ' The stub keeps its stores in a shared dictionary keyed by name, so opening LMS here
        ' reads what the application put. CBool(Nothing) is False, so a variable never put reads
        ' as off.
        Dim share As IVarShare = New VarShareClass
        share.Open("LMS", 0)
        Return CBool(share.GetVar("m_bSnap"))
    End Function

    Private Sub SelectFirstControlPoint(ByVal frm As FrmLMS)
        Dim map As AxMapControl = MapOf(frm)
        Dim p As IPoint = FirstPoint("KZD")
        ' OnCreate hands the select tool the map's hook before any mouse event reaches it. The
        ' view is then centred on the first KZD point, and a click at the returned screen position
        ' selects that point.
        map.CurrentTool = New ESRI.ArcGIS.Controls.ControlsSelectFeaturesToolClass
        CType(map.CurrentTool, ESRI.ArcGIS.SystemUI.ICommand).OnCreate(map.Object)
        Dim at As Point = CentreOn(map, p.X, p.Y)
        Mouse(map, "OnMouseDown", MouseButtons.Left, at.X, at.Y)
        Mouse(map, "OnMouseUp", MouseButtons.Left, at.X, at.Y)
    End Sub

    <Fact>
    Public Sub Keys_PanAndZoom_MiddleButtonDrags()
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim map As AxMapControl = MapOf(frm)
            ' W moves the view up and A moves it left. E halves the width and Q doubles it back,
            ' both checked to three decimals. A middle-button drag 50 pixels to the right then
            ' moves the view left.
            Dim before As IEnvelope = map.ActiveView.Extent
            Key(map, Keys.W)
            Assert.True(map.ActiveView.Extent.YMin > before.YMin)
            Key(map, Keys.A)
            Assert.True(map.ActiveView.Extent.XMin < before.XMin)
            Dim width As Double = map.ActiveView.Extent.Width
            Key(map, Keys.E)
            Assert.Equal(width / 2, map.ActiveView.Extent.Width, 3)
            Key(map, Keys.Q)
            Assert.Equal(width, map.ActiveView.Extent.Width, 3)
            Dim xMin As Double = map.ActiveView.Extent.XMin
            Mouse(map, "OnMouseDown", MouseButtons.Middle, 100, 100)
            Mouse(map, "OnMouseMove", MouseButtons.Middle, 150, 100)
            Mouse(map, "OnMouseUp", MouseButtons.Middle, 150, 100)
            Assert.True(map.ActiveView.Extent.XMin < xMin)
        Finally
            CloseMain(frm)
        End Try
    End Sub

    <Fact>
    Public Sub Snapping_F8FlipsIt_F7SetsItInADialog()
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim map As AxMapControl = MapOf(frm)
            ' F8 flips the shared snap flag. F7 opens a dialog whose single check box is flipped
            ' and confirmed with the button of that text, so the flag returns to its first value.
            Dim was As Boolean = Snap()
            Key(map, Keys.F8)
            Assert.Equal(Not was, Snap())
            AnswerNext("", Sub(f)
                               Dim box As CheckBox = f.Controls.OfType(Of CheckBox)().Single()
                               box.Checked = Not box.Checked
                               ClickButton(f, "确定")
                           End Sub)
            Key(map, Keys.F7)
            Assert.Equal(was, Snap())
        Finally
            CloseMain(frm)
        End Try
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheSelectedFeatureWhileEditing()
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim count As Integer = FeatureCount("KZD")
            SelectFirstControlPoint(frm)
            Assert.Equal(1, MapOf(frm).Map.SelectionCount)
            Dim wse As IWorkspaceEdit = CType(CommMod.m_pWorkSpace, IWorkspaceEdit)
            ' Outside an edit session Delete leaves the count alone. Inside one it removes the
            ' selected point, and StopEditing(True) saves the removal.
            Key(MapOf(frm), Keys.Delete)
            Assert.Equal(count, FeatureCount("KZD"))
            wse.StartEditing(False)
            Key(MapOf(frm), Keys.Delete)
            wse.StopEditing(True)
            Assert.Equal(count - 1, FeatureCount("KZD"))
        Finally
            CloseMain(frm)
        End Try
    End Sub

    <Fact>
    Public Sub Delete_DoesNothingOutsideTheSurveySystem()
        ' When opened with the system name Plan, Delete removes nothing, even with a point
        ' selected and an edit session started.
        Dim frm As FrmLMS = OpenMain("Plan")
        Try
            Dim count As Integer = FeatureCount("KZD")
            SelectFirstControlPoint(frm)
            CType(CommMod.m_pWorkSpace, IWorkspaceEdit).StartEditing(False)
            Key(MapOf(frm), Keys.Delete)
            Assert.Equal(count, FeatureCount("KZD"))
        Finally
            CloseMain(frm)
        End Try
    End Sub

    <Fact>
    Public Sub TocClick_OnTheBoxFlipsVisibility_OnTheNameMakesTheLayerCurrent()
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim toc As TOCControl = FindControl(Of TOCControl)(frm)
            ' The first map layer is a group, so the rows run map (0), group (1), its first child
            ' (2) and this second child (3), provided the first child has no children of its own.
            ' x 5 falls in the visibility box (x 0..15); x 60 falls on the name.
            Dim layer As ILayer = CType(MapOf(frm).Map.Layer(0), ICompositeLayer).Layer(1)
            Mouse(toc, "OnMouseDown", MouseButtons.Left, 5, 3 * RowHeight + 9)
            Assert.False(layer.Visible)
            ' A click on the name makes the layer current and leaves its visibility alone, still
            ' off from the first click.
            Mouse(toc, "OnMouseDown", MouseButtons.Left, 60, 3 * RowHeight + 9)
            Assert.Same(layer, CommonMapView.m_pCurrentLayer)
            Assert.False(layer.Visible)
        Finally
            CloseMain(frm)
        End Try
    End Sub

    <Fact>
    Public Sub TocMenu_StartsEditing_IsCheckedWhileEditing_AndStopsWithAQuestion()
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim toc As TOCControl = FindControl(Of TOCControl)(frm)
            ' The context menu is found as a field of the object that handles the TOC's
            ' OnMouseDown. Its Popup handler records the showing and posts the hide, because the
            ' menu's own loop keeps Mouse from returning until the menu closes.
            Dim menu As ContextMenu = HandlerField(Of ContextMenu)(toc, "OnMouseDown")
            Dim shown As Boolean = False
            AddHandler menu.Popup, Sub()
                                       shown = True
                                       HideSoon(menu, toc)
                                   End Sub
            Mouse(toc, "OnMouseDown", MouseButtons.Right, 60, 2 * RowHeight + 9)
            Assert.True(shown)
            Dim wse As IWorkspaceEdit = CType(CommMod.m_pWorkSpace, IWorkspaceEdit)
            ' The first item starts editing. Shown again during the session, it is checked, and
            ' clicking it then asks a question; Yes stops editing.
            menu.MenuItems(0).PerformClick()
            Assert.True(wse.IsBeingEdited)
            Mouse(toc, "OnMouseDown", MouseButtons.Right, 60, 2 * RowHeight + 9)
            Assert.True(menu.MenuItems(0).Checked)
            AnswerNext("MessageBox", Sub(f) ClickButton(f, "Yes"))
            menu.MenuItems(0).PerformClick()
            Assert.False(wse.IsBeingEdited)
        Finally
            CloseMain(frm)
        End Try
    End Sub

    ''' <summary>
    ''' Each case gives the answer, whether the session is still open afterwards, and the KZD count.
    ''' The delete is pending when StopEditNew asks: Yes keeps it (4), No undoes it (5), and Cancel
    ''' stays in the session with it still applied (4).
    ''' </summary>
    <Theory>
    <InlineData("Yes", False, 4)>
    <InlineData("No", False, 5)>
    <InlineData("Cancel", True, 4)>
    Public Sub StopEdit_YesSavesNoDiscardsCancelKeepsEditing(ByVal answer As String, ByVal editing As Boolean, ByVal left As Integer)
        Dim frm As FrmLMS = OpenMain()
        Try
            SelectFirstControlPoint(frm)
            Dim wse As IWorkspaceEdit = CType(CommMod.m_pWorkSpace, IWorkspaceEdit)
            wse.StartEditing(False)
            Key(MapOf(frm), Keys.Delete)
            AnswerNext("MessageBox", Sub(f) ClickButton(f, answer))
            Dim result As MsgBoxResult = New ExitAppCheck(MapOf(frm).Object).StopEditNew()
            ' The MsgBoxResult names Yes, No and Cancel match the button texts, so the result must
            ' name the button clicked.
            Assert.Equal(answer, result.ToString())
            Assert.Equal(editing, wse.IsBeingEdited)
            Assert.Equal(left, FeatureCount("KZD"))
        Finally
            CloseMain(frm)
        End Try
    End Sub

    <Fact>
    Public Sub MapMenu_ARightClickShowsIt_AndItsItemsRun()
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim map As AxMapControl = MapOf(frm)
            Dim menu As ContextMenu = HandlerField(Of ContextMenu)(map, "OnMouseDown")
            Dim shown As Boolean = False
            AddHandler menu.Popup, Sub()
                                       shown = True
                                       HideSoon(menu, map)
                                   End Sub
            ' A right click on the map shows its menu. Clicking the item with that text makes the
            ' select features tool current.
            Mouse(map, "OnMouseDown", MouseButtons.Right, 100, 100)
            Assert.True(shown)
            menu.MenuItems.Cast(Of MenuItem)().Single(Function(i) i.Text = "选择要素").PerformClick()
            Assert.IsType(Of ESRI.ArcGIS.Controls.ControlsSelectFeaturesToolClass)(map.CurrentTool)
        Finally
            CloseMain(frm)
        End Try
    End Sub

    ''' <summary>
    ''' Closing during an edit session asks first. Cancel must keep the form, its layers and the
    ''' session; Yes disposes the form, empties the map and ends editing.
    ''' </summary>
    <Theory>
    <InlineData("Cancel", False)>
    <InlineData("Yes", True)>
    Public Sub Close_WhileEditingAsks_CancelKeepsTheWindowAndItsMap(ByVal answer As String, ByVal closed As Boolean)
        Dim frm As FrmLMS = OpenMain()
        Try
            CType(CommMod.m_pWorkSpace, IWorkspaceEdit).StartEditing(False)
            AnswerNext("MessageBox", Sub(f) ClickButton(f, answer))
            frm.Close()
            Assert.Equal(closed, frm.IsDisposed)
            Assert.Equal(closed, MapOf(frm).Map.LayerCount = 0)
            Assert.Equal(Not closed, CType(CommMod.m_pWorkSpace, IWorkspaceEdit).IsBeingEdited)
        Finally
            ' Only a form that is still open is closed here, since the Yes case has already
            ' disposed it.
            If Not frm.IsDisposed Then CloseMain(frm)
        End Try
    End Sub
End Class
