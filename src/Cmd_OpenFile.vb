' Two commands hand the map display's window handle to OpenLmsDatabase.open, one with True and one
' with False, and the third asks for a folder, stores it in the configuration under "FileGDB",
' then has the hosting FrmLMS form close its commands, reload its data and reset its app info.
' Each command is enabled whenever no workspace is open, and otherwise follows the base class
' rule.
Imports MelreRia.LMS.Survey.CommBase.CommMod
Imports MelreRia.LMS.Survey.MapView
Imports System.Windows.Forms
Public Class CmdOpenLmsFile
    Inherits CommBase.BaseComm

    Public Sub New()
        MyBase.New("LmsMainForm.CmdOpenLmsFile", False)
    End Sub
    Public Overrides Sub OnClick()
        Dim hWnd As New IntPtr(m_pHookHelper.ActiveView.ScreenDisplay.hWnd)
        OpenLmsDatabase.open(hWnd, True)
        ' maxBsm is reset only by this command, and only after open has returned.
        maxBsm = 0
    End Sub
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            If m_pWorkSpace Is Nothing Then
                Return True
            Else
                Return MyBase.Enabled
            End If
        End Get
    End Property
End Class
'打开LMS数据文件,但不打开LMS文件(即从file gdb中加载数据到mdb编辑文件中)
Public Class CmdOpenLmsEditFile
    Inherits CommBase.BaseComm
    Public Sub New()
        MyBase.New("LmsMainForm.CmdOpenLmsEditFile", False)
    End Sub
    Public Overrides Sub OnClick()
        Dim hWnd As New IntPtr(m_pHookHelper.ActiveView.ScreenDisplay.hWnd)
        OpenLmsDatabase.open(hWnd, False)
    End Sub
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            If m_pWorkSpace Is Nothing Then
                Return True
            Else
                Return MyBase.Enabled
            End If
        End Get
    End Property
End Class
'加载文件数据, 并创建MDB的编辑文件
Public Class CmdOpenFileGDB
    Inherits CommBase.BaseComm
    Public Sub New()
        MyBase.New("LmsMainForm.CmdOpenFileGDB", False)
    End Sub
    Public Overrides Sub OnClick()
        Dim folder As New FolderBrowserDialog
        folder.Description = "指定File GDB数据库文件位置"
        If (folder.ShowDialog = DialogResult.OK) Then
            setDatabase2Config("FileGDB", folder.SelectedPath)
            '加载图层
            Dim hWnd As New IntPtr(m_pHookHelper.ActiveView.ScreenDisplay.hWnd)
            ' The form is found by walking up from the map display's window handle, and DirectCast
            ' throws if that form is not an FrmLMS.
            With DirectCast(Control.FromChildHandle(hWnd).FindForm, FrmLMS)
                ' Commands are closed before LoadData runs, so the reload happens with no command
                ' still active.
                .InvokeCloseCommands()
                .LoadData(True, True)
                .InitAppInfo()
            End With
        End If
    End Sub
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            If m_pWorkSpace Is Nothing Then
                Return True
            Else
                Return MyBase.Enabled
            End If
        End Get
    End Property
End Class
