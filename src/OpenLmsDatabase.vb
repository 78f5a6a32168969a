' Lets the user pick an Access .mdb or an .lms connection file and switches the application to
' that database. The database type comes from the extension, or is read out of the .lms file. The
' type and path are stored in the configuration. The main form then closes its commands, reloads
' its data and rebuilds its application info. The workspace held before the dialog is released
' through COM only when the open replaced it.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase

Module OpenLmsDatabase
    ''' <summary>
    ''' 显示打开数据库文件的对话框
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub open(ByVal hwnd As IntPtr,ByVal checkLMSDB As Boolean)
        Dim openFileDialog1 As New OpenFileDialog
        openFileDialog1.Title = "打开数据库文件" '对话框标题
        openFileDialog1.Filter = "Access文件(*.mdb)|*.mdb|LMS连接文件(*.lms)|*.lms|所有文件(*.*)|*.*"

        ' Captured before the dialog so it can be compared with the workspace that exists after
        ' the reload.
        Dim workspace As IWorkspace = CommBase.CommMod.m_pWorkSpace
        ' A cancelled dialog changes nothing and releases nothing.
        If openFileDialog1.ShowDialog <> System.Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If
        openLmsFile(openFileDialog1.FileName, hwnd,  checkLMSDB)
        ' Only a workspace that the open replaced is released; a refused file keeps the current one in use.
        If workspace IsNot Nothing AndAlso workspace IsNot CommBase.CommMod.m_pWorkSpace AndAlso Marshal.IsComObject(workspace) Then
            Marshal.FinalReleaseComObject(workspace)
        End If

    End Sub

    ''' <summary>
    ''' 打开lms连接文件,初始化数据库信息
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <param name="hMainForm"></param>
    ''' <remarks></remarks>
    Private Sub openLmsFile(ByVal filename As String, ByVal hMainForm As IntPtr, ByVal checkLMSDB As  Boolean)
        Dim extName As String = Path.GetExtension(filename)
        Dim DBType As String = ""
        ' The comparison ignores case, so ".MDB" is also treated as Access.
        If String.Compare(".mdb", extName, True) = 0 Then
            '说明是单独文件
            DBType = "Access"

        ElseIf String.Compare(".lms", extName, True) = 0 Then
            ' The Using block disposes the reader as soon as the type has been read.
            Using reader As CommBase.IReadLmsContent = CommBase.LmsConnectFile.createReader(filename)
                DBType = reader.getDBType
            End Using
        Else
            ' An unrecognised extension, for example ".txt", returns before the configuration is
            ' touched. The workspace then stays the same, so open releases nothing.
            MsgBox(String.Format("不能识别后缀为""{0}""的文件", extName), MsgBoxStyle.Information, "错误")
            Exit Sub
        End If
        CommBase.CommMod.setDatabase2Config(DBType, filename)
        '将mdb文件链接到数据库
        Dim frm As FrmLMS = Control.FromChildHandle(hMainForm).FindForm
        ' Commands are closed before the data reload, and application info is rebuilt last.
        frm.InvokeCloseCommands()
        frm.LoadData(True, checkLMSDB)
        frm.InitAppInfo()
    End Sub

End Module
