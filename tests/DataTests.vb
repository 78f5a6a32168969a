Imports System.IO
Imports System.Configuration
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports MelreRia.LMS.Survey.CommBase
Imports MelreRia.LMS.Survey.LmsMainForm

''' <summary>
''' Tests in one xUnit collection never run in parallel with each other. These tests share the main
''' window and shared fields such as CommMod.m_pWorkSpace and CommMod.G_strUserName, so they must
''' run one at a time.
''' </summary>
<Collection("window")>
Public Class DataTests
    ''' <summary>What CmdOpenLmsFile and CmdOpenLmsEditFile do after their open dialog.</summary>
    Private Sub OpenFile(ByVal frm As FrmLMS, ByVal file As String, ByVal checkLMSDB As Boolean)
        ' openLmsFile takes a window handle, so the map's screen display handle is wrapped in an
        ' IntPtr for it.
        Dim hWnd As New IntPtr(MapOf(frm).ActiveView.ScreenDisplay.hWnd)
        ' The type is looked up by its full name in the application's assembly, and openLmsFile is
        ' called on it with no instance. The test passes the path and the sign-in flag straight
        ' in, with no file dialog.
        Invoke(Nothing, GetType(FrmLMS).Assembly.GetType("MelreRia.LMS.Survey.LmsMainForm.OpenLmsDatabase"), "openLmsFile", file, hWnd, checkLMSDB)
    End Sub

    ''' <summary>The file name box of Mono's open dialog (its only editable combo box).</summary>
    Private Function FileNameBox(ByVal root As Control) As ComboBox
        ' The search is depth first. Each child is tested before its own children are searched,
        ' and the first combo box of DropDown style wins. Nothing comes back when the tree holds
        ' none.
        For Each c As Control In root.Controls
            If TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown Then Return CType(c, ComboBox)
            Dim found As ComboBox = FileNameBox(c)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Private Function ConfigValue(ByVal key As String) As String
        ' The file is read from disk on each call, not through ConfigurationManager.AppSettings,
        ' which keeps what it first read. This way the test sees values the program writes while
        ' it runs.
        Dim map As New ExeConfigurationFileMap With {.ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile}
        Return ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None).AppSettings.Settings(key).Value
    End Function

    <Fact>
    Public Sub OpenDatabase_LmsFileOpensItsDatabaseAfterSignIn()
        Dim frm As FrmLMS = OpenMain()
        Try
            ' The .lms file sits beside the fresh database and names it by file name only. The
            ' workspace path checked below is the full database path, so the name is taken
            ' relative to the .lms file's folder.
            Dim db As String = UseFreshDatabase()
            Dim lms As String = Path.ChangeExtension(db, ".lms")
            File.WriteAllText(lms, "DBTYPE=SDE" & vbLf & "DATABASE=" & Path.GetFileName(db) & vbLf)
            ' Both answers are queued before OnClick, in the order the windows appear. The first
            ' types the .lms path into the open dialog and presses Open; the second signs in as
            ' the user other.
            AnswerNext("", Sub(f)
                               FileNameBox(f).Text = lms
                               ClickButton(f, "Open")
                           End Sub)
            AnswerNext("FrmUserCheckIn", Sub(f) SignIn(f, "other"))
            Dim cmd As New CmdOpenLmsFile
            cmd.OnCreate(MapOf(frm).Object)
            cmd.OnClick()
            ' The DBTYPE line must reach the configuration. The title must show the database path
            ' in parentheses, and the map must hold one layer.
            Assert.Equal("SDE", ConfigValue("DBType"))
            Assert.Equal(db, CommMod.m_pWorkSpace.PathName)
            Assert.Equal("LMS-Survey(" & db & ")", frm.Text)
            Assert.Equal("other", CommMod.G_strUserName)
            Assert.Equal(1, MapOf(frm).Map.LayerCount)
        Finally
            CloseMain(frm)
        End Try
    End Sub

    <Fact>
    Public Sub OpenDatabase_OtherExtensionIsRefused_CancelOnSignInDropsTheWorkspace()
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim db As String = ConfigValue("DBPath")
            Dim told As Boolean = False
            ' A .txt file is refused with a message box, answered OK. The unchanged DBPath and the
            ' single layer show that nothing was loaded.
            AnswerNext("MessageBox", Sub(f)
                                         told = True
                                         ClickButton(f, "OK")
                                     End Sub)
            OpenFile(frm, SamplePath("survey.txt"), True)
            Assert.True(told)
            Assert.Equal(db, ConfigValue("DBPath"))
            Assert.Equal(1, MapOf(frm).Map.LayerCount)

            ' Cancelling sign-in after choosing a valid .mdb leaves no workspace at all and a bare
            ' title, not the database that was open before.
            AnswerNext("FrmUserCheckIn", Sub(f) ClickButton(f, "取消"))
            OpenFile(frm, SamplePath("survey.mdb"), True)
            Assert.Null(CommMod.m_pWorkSpace)
            Assert.Equal("LMS-Survey", frm.Text)
        Finally
            CloseMain(frm)
        End Try
    End Sub

    <Fact>
    Public Sub OpenEditFile_OpensWithoutSignIn()
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim db As String = UseFreshDatabase()
            ' With checkLMSDB False the sign-in form must not appear. The queued handler would set
            ' asked, and cancel, if it did.
            Dim asked As Boolean = False
            AnswerNext("FrmUserCheckIn", Sub(f)
                                             asked = True
                                             ClickButton(f, "取消")
                                         End Sub)
            OpenFile(frm, db, False)
            Assert.False(asked)
            ' An .mdb file is recorded with DBType Access.
            Assert.Equal("Access", ConfigValue("DBType"))
            Assert.Equal(db, CommMod.m_pWorkSpace.PathName)
            Assert.Equal(1, MapOf(frm).Map.LayerCount)
        Finally
            CloseMain(frm)
        End Try
    End Sub

    <Fact>
    Public Sub OpenFileGDB_CancelChangesNothing_AFolderOpens()
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim db As String = ConfigValue("DBPath")
            Dim cmd As New CmdOpenFileGDB
            cmd.OnCreate(MapOf(frm).Object)
            ' Cancel on the folder dialog must leave DBPath and the loaded layer as they were.
            AnswerNext("", Sub(f) ClickButton(f, "Cancel"))
            cmd.OnClick()
            Assert.Equal(db, ConfigValue("DBPath"))
            Assert.Equal(1, MapOf(frm).Map.LayerCount)

            Dim gdb As String = SamplePath("survey.gdb")
            ' The second half does not drive the dialog. It writes the FileGDB setting itself and
            ' reloads by hand: close commands first, then LoadData, then InitAppInfo, after which
            ' the title names the folder.
            CommMod.setDatabase2Config("FileGDB", gdb)
            frm.InvokeCloseCommands()
            frm.LoadData(True, False)
            frm.InitAppInfo()
            Assert.Equal("LMS-Survey(" & gdb & ")", frm.Text)
            Assert.Equal(1, MapOf(frm).Map.LayerCount)
        Finally
            CloseMain(frm)
        End Try
    End Sub

    <Fact>
    Public Sub LoadLayers_AMissingFeatureClassIsLoggedAndSkipped()
        Dim frm As FrmLMS = OpenMain()
        ' The file name ends with the schema Missing, which is passed in the parameters below, and
        ' the file is deleted in Finally. It lists one feature class code the database lacks
        ' (NOPE) and one it has (KZD).
        Dim file As String = Path.Combine(Application.StartupPath, "GroupLayersAndLayers_Missing.xml")
        Try
            IO.File.WriteAllText(file, "<Layers><Layer name='缺失' featureclass='NOPE'/><Layer name='控制点' featureclass='KZD'/></Layers>")
            Dim doc As New Xml.XmlDocument
            doc.LoadXml("<item name='load' schema='Missing'/>")
            Dim cmd As New CmdLoadLayers
            cmd.parseParameters(doc.DocumentElement)
            cmd.OnCreate(MapOf(frm).Object)
            ' The map is emptied first, so the one layer counted afterwards comes from this load
            ' alone. The missing class is skipped, the next layer still loads, and the missing
            ' code is written bracketed into lms.log.
            MapOf(frm).Map.ClearLayers()
            cmd.OnClick()
            Assert.Equal(1, MapOf(frm).Map.LayerCount)
            Assert.Equal("控制点", MapOf(frm).Map.Layer(0).Name)
            Assert.Contains("[NOPE]", IO.File.ReadAllText(Path.Combine(Application.StartupPath, "lms.log")))
        Finally
            IO.File.Delete(file)
            CloseMain(frm)
        End Try
    End Sub

    ''' <summary>
    ''' Each DM_DIC row with LX 2001 is returned as DM=MC. The saved window is expected to be
    ''' exactly one such row.
    ''' </summary>
    Private Function SavedExtents() As List(Of String)
        Dim filter As IQueryFilter = New QueryFilterClass
        filter.WhereClause = "LX = 2001"
        Dim cur As ICursor = CType(CommMod.m_pWorkSpace, IFeatureWorkspace).OpenTable("DM_DIC").Search(filter, False)
        Dim saved As New List(Of String)
        Dim row As IRow = cur.NextRow
        While row IsNot Nothing
            saved.Add(row.Value(cur.FindField("DM")) & "=" & row.Value(cur.FindField("MC")))
            row = cur.NextRow
        End While
        Return saved
    End Function

    <Fact>
    Public Sub Window_SavedOnCloseIntoOneRow_AndRestoredAtTheNextOpen()
        Dim frm As FrmLMS = OpenMain()
        Try
            Dim map As ESRI.ArcGIS.MapControl.AxMapControl = MapOf(frm)
            ' The view is moved and closed twice. A single row must remain, holding the second
            ' extent as BND= followed by its four bounds rounded to whole units.
            CentreOn(map, 520000, 3382000)
            frm.InvokeCloseCommands()
            Assert.Equal(0, map.Map.LayerCount)
            CentreOn(map, 525000, 3385000)
            Dim env As IEnvelope = map.ActiveView.Extent
            frm.InvokeCloseCommands()
            Dim saved As List(Of String) = SavedExtents()
            Assert.Equal(String.Format("BND={0:0},{1:0},{2:0},{3:0}", env.XMin, env.YMin, env.XMax, env.YMax), saved.Single())

            ' The view is moved away before LoadData, so the centre found afterwards can only come
            ' from the saved row. Precision 0 compares both centres rounded to whole units.
            CentreOn(map, 500000, 3300000)
            frm.LoadData(True, False)
            Assert.Equal(525000, (map.ActiveView.Extent.XMin + map.ActiveView.Extent.XMax) / 2, 0)
            Assert.Equal(3385000, (map.ActiveView.Extent.YMin + map.ActiveView.Extent.YMax) / 2, 0)
        Finally
            CloseMain(frm)
        End Try
    End Sub
End Class
