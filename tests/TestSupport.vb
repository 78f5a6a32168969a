Imports System.IO
Imports System.Reflection
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.MapControl
Imports MelreRia.LMS.Survey.CommBase
Imports MelreRia.LMS.Survey.LmsMainForm

''' <summary>
''' Opens the main window on a fresh copy of the sample database (made into sample/ beside the
''' tests by the README's test command) and answers its modal dialogs from a timer.
''' </summary>
Public Module TestSupport
    Public Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    Public Function SamplePath(ByVal name As String) As String
        Return Path.Combine(Application.StartupPath, "sample", name)
    End Function

    ''' <summary>Copies the sample database and names the copy in the config.</summary>
    Public Function UseFreshDatabase() As String
        Dim copy As String = SamplePath("test-" & Guid.NewGuid().ToString("N") & ".mdb")
        File.Copy(SamplePath("survey.mdb"), copy)
        CommMod.setDatabase2Config("Access", copy)
        Return copy
    End Function

    Private s_answers As New List(Of Timer)

    ''' <summary>
    ''' Runs answer on the next visible form (other than a main window) whose type name contains
    ''' typeName; after ten seconds closes whatever dialog is open, so that a test fails instead of hanging.
    ''' </summary>
    Public Sub AnswerNext(ByVal typeName As String, ByVal answer As Action(Of Form))
        Dim timer As New Timer With {.Interval = 50}
        s_answers.Add(timer)
        Dim ticks As Integer = 0
        AddHandler timer.Tick, Sub()
                                   ticks += 1
                                   For Each f As Form In Application.OpenForms
                                       If f.Visible AndAlso Not TypeOf f Is FrmLMS AndAlso f.GetType().Name.Contains(typeName) Then
                                           timer.Stop()
                                           answer(f)
                                           Return
                                       ElseIf f.Visible AndAlso f.Modal AndAlso ticks > 200 Then
                                           timer.Stop()
                                           f.Close()
                                           Return
                                       End If
                                   Next
                               End Sub
        timer.Start()
    End Sub

    Public Sub ClickButton(ByVal f As Control, ByVal text As String)
        For Each c As Control In f.Controls
            If TypeOf c Is Button AndAlso c.Text.Replace("&", "") = text Then
                CType(c, Button).PerformClick()
                Return
            End If
            ClickButton(c, text)
        Next
    End Sub

    Public Sub SignIn(ByVal f As Form, ByVal name As String)
        f.Controls.OfType(Of TextBox)().First().Text = name
        CType(f.AcceptButton, Button).PerformClick()
    End Sub

    ''' <summary>The main window of the given system, signed in as "tester" on a fresh database.</summary>
    Public Function OpenMain(Optional ByVal sysType As String = "Survey") As FrmLMS
        UseFreshDatabase()
        CommMod.m_pWorkSpace = Nothing
        AnswerNext("FrmUserCheckIn", Sub(f) SignIn(f, "tester"))
        Dim frm As New FrmLMS(sysType)
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>Closes the window, dropping edits so that it doesn't ask.</summary>
    Public Sub CloseMain(ByVal frm As FrmLMS)
        s_answers.ForEach(Sub(t) t.Stop())
        s_answers.Clear()
        Dim wse As IWorkspaceEdit = CType(CommMod.m_pWorkSpace, IWorkspaceEdit)
        If wse IsNot Nothing AndAlso wse.IsBeingEdited Then wse.StopEditing(False)
        frm.Close()
        frm.Dispose()
    End Sub

    ''' <summary>A private field (WithEvents fields keep theirs under "_" and the name).</summary>
    Public Function GetField(ByVal obj As Object, ByVal name As String) As Object
        Dim fi As FieldInfo = If(obj.GetType().GetField(name, Flags), obj.GetType().GetField("_" & name, Flags))
        Return fi.GetValue(obj)
    End Function

    Public Function Invoke(ByVal obj As Object, ByVal type As Type, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return type.GetMethod(name, Flags).Invoke(obj, args)
    End Function

    Public Function FindControl(Of T As Control)(ByVal root As Control) As T
        For Each c As Control In root.Controls
            If TypeOf c Is T Then Return CType(c, T)
            Dim found As T = FindControl(Of T)(c)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Public Function ToolPanelOf(ByVal frm As FrmLMS) As ToolStripPanel
        Return CType(GetField(frm, "theToolContainer"), ToolStripContainer).TopToolStripPanel
    End Function

    Public Function StatusBarOf(ByVal frm As FrmLMS) As StatusBar
        Return CType(GetField(frm, "theStatusBar"), StatusBar)
    End Function

    Public Function MapOf(ByVal frm As FrmLMS) As AxMapControl
        Return CType(GetField(frm, "mapcontrol"), AxMapControl)
    End Function

    ''' <summary>Raises a control's own mouse or key event, as the window system would.</summary>
    Public Sub Raise(ByVal ctl As Control, ByVal name As String, ByVal e As EventArgs)
        Invoke(ctl, GetType(Control), name, e)
    End Sub

    Public Sub Mouse(ByVal ctl As Control, ByVal name As String, ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        Raise(ctl, name, New MouseEventArgs(button, 1, x, y, 0))
    End Sub

    Public Sub Key(ByVal ctl As Control, ByVal keyData As Keys)
        Raise(ctl, "OnKeyDown", New KeyEventArgs(keyData))
    End Sub

    ''' <summary>Shows the map at one metre a pixel centred on x, y; returns that point's screen point.</summary>
    Public Function CentreOn(ByVal map As AxMapControl, ByVal x As Double, ByVal y As Double) As Point
        Dim env As ESRI.ArcGIS.Geometry.IEnvelope = New ESRI.ArcGIS.Geometry.EnvelopeClass
        Dim w As Integer = map.ClientSize.Width \ 2
        Dim h As Integer = map.ClientSize.Height \ 2
        env.PutCoords(x - w, y - h, x + w, y + h)
        map.Extent = env
        Return ToScreen(map, x, y)
    End Function

    ''' <summary>The screen point of a map point in the map control's visible extent.</summary>
    Public Function ToScreen(ByVal map As AxMapControl, ByVal x As Double, ByVal y As Double) As Point
        Dim env As ESRI.ArcGIS.Geometry.IEnvelope = map.ActiveView.Extent
        Return New Point(CInt((x - env.XMin) / env.Width * map.ClientSize.Width), CInt((env.YMax - y) / env.Height * map.ClientSize.Height))
    End Function

    Public Function FeatureCount(ByVal name As String) As Integer
        Dim cur As IFeatureCursor = CType(CommMod.m_pWorkSpace, IFeatureWorkspace).OpenFeatureClass(name).Search(Nothing, False)
        Dim n As Integer = 0
        While cur.NextFeature() IsNot Nothing
            n += 1
        End While
        Return n
    End Function

    Public Function FirstPoint(ByVal name As String) As ESRI.ArcGIS.Geometry.IPoint
        Return CType(CType(CommMod.m_pWorkSpace, IFeatureWorkspace).OpenFeatureClass(name).Search(Nothing, False).NextFeature().Shape, ESRI.ArcGIS.Geometry.IPoint)
    End Function
End Module
