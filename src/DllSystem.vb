' Creates command objects by reflection. findAssembly resolves a DLL name against the application
' startup folder and caches each loaded Assembly in a shared Hashtable keyed by that full path, so
' every DLL is loaded once per process. loadCommand then creates the named class and casts it to
' ICommand. Each failure is rethrown as a new exception that names the DLL and the class.
Imports System.Reflection
Imports ESRI.ArcGIS.SystemUI
Imports System.Windows.Forms
<CLSCompliant(False)> _
Public Class DllSystem
    Protected Shared m_component As Hashtable = New Hashtable()
    Public Shared Function loadCommand(ByVal strDllName As String, ByVal strClassName As String) As ICommand
        Dim ass As Assembly
        Try
            ass = findAssembly(strDllName)
            If ass Is Nothing Then Throw New Exception("找不到程序集[" + strDllName + "]")
        Catch ex As Exception
            Throw New Exception(String.Format("加载程序集[{0}]异常:{1}{2}", strDllName, vbCr, ex.Message))
        End Try
        Dim cmd As ICommand = Nothing
        Try
            ' CreateInstance ignores case and returns Nothing when no such type exists. DirectCast
            ' throws if the type does not implement ICommand, and both cases end in the wrapped
            ' exception below.
            cmd = DirectCast(ass.CreateInstance(strClassName, True), ICommand)
            If cmd Is Nothing Then Throw New Exception(String.Format("建立对象[{1}@{0}]失败！", strDllName, strClassName))
        Catch e As System.Exception
            Throw New Exception(String.Format("建立对象[{1}@{0}]时异常:{2}{3}", strDllName, strClassName, vbCr, e.Message))
        End Try
        Return cmd
    End Function
    Private Shared Function findAssembly(ByVal name As String) As System.Reflection.Assembly
        Try
            ' The name is joined to the startup path with a plain backslash, so a relative name
            ' such as sub\x.dll resolves beneath the startup folder.
            name = Application.StartupPath + "\" + name
            ' Hashtable.Item returns Nothing for a missing key, so the first request for a path
            ' loads the assembly and later requests reuse the cached one.
            Dim ass As Assembly = DirectCast(m_component.Item(name), Assembly)
            If ass Is Nothing Then
                ass = Assembly.LoadFrom(name)
                m_component.Item(name) = ass
            End If
            Return ass
        Catch ex As Exception
            Throw New Exception(String.Format("<DllSystem.findAssembly({0})>{1}</>", name, ex.Message))
        End Try
    End Function
End Class
