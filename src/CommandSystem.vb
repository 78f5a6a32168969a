' Keeps three string-keyed registries: hooks, click handlers, and the commands built from XML
' nodes. parseCommand reads name, path, classname and hooktype from a node. It reuses a command
' already stored under that name, or loads one through DllSystem, passes it the hook registered
' under hooktype and caches it, so hooks must be registered before any command that uses them is
' parsed. Registering an existing key is ignored, so the first entry wins. getHook and getHandler
' turn a missing key into an exception that names the key, while findCommand returns Nothing
' instead.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports ESRI.ArcGIS.SystemUI
Imports System.Xml.XmlNodeType
Imports System.Xml

Imports MelreRia.LMS.Survey.CommBase
Imports MelreRia.LMS.Survey.CommBase.CommMod


<CLSCompliant(False)> _
Public Class CommandSystem
    Private commands As Dictionary(Of String, ICommand) = New Dictionary(Of String, ICommand)
    Private hooks As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
    Private handlers As Dictionary(Of String, EventHandler) = New Dictionary(Of String, EventHandler)
    Private m_StatusBar As CStatusBar

    Public Sub New(ByVal statusBar As CStatusBar)
        m_StatusBar = statusBar
    End Sub

#Region " hooks "
    Public Sub regHook(ByVal key As String, ByVal hook As Object)
        If hooks.ContainsKey(key) Then Return
        hooks.Add(key, hook)
    End Sub
    Private Function getHook(ByVal key As String) As Object

        Try
            Return hooks.Item(key)
        Catch ex As Exception
            Throw New Exception(String.Format("<CommandHooks.getHook({0})>{1}</>", key, ex.Message))
        End Try
    End Function
#End Region

#Region " handlers "
    Public Sub regHandler(ByVal key As String, ByVal handler As EventHandler)
        If handlers.ContainsKey(key) Then Return
        handlers.Add(key, handler)
    End Sub
    Public Function getHandler(ByVal key As String) As EventHandler
        Try
            Return handlers.Item(key)
        Catch ex As Exception
            Throw New Exception(String.Format("<CommandHandlers.getHandler({0})>{1}</>", key, ex.Message))
        End Try
    End Function
#End Region

#Region " Command "

    Public Function findCommand(ByVal tag As String) As ICommand
        Try
            ' An unknown tag gives Nothing, and any exception from the lookup is logged rather
            ' than thrown, so callers only ever see Nothing on failure.
            If Not commands.ContainsKey(tag) Then Return Nothing
            Return commands.Item(tag)
        Catch ex As Exception
            lms_log(String.Format("<ERROR ctx='findCommand({0})'>{1}</>", tag, ex.Message))
        End Try
        Return Nothing
    End Function
    Public Function parseCommand(ByVal node As XmlNode) As ICommand
        If node.Attributes Is Nothing Then Return Nothing
        Dim name As String = XmlParser.readAttribute(node, "name", String.Empty)

        Dim dllName As String = XmlParser.readAttribute(node, "path", String.Empty).Trim
        Dim className As String = XmlParser.readAttribute(node, "classname", String.Empty).Trim
        Dim hooktype As String = XmlParser.readAttribute(node, "hooktype", "0").Trim
        ' A node without a path or a classname yields Nothing, and no command is created or cached
        ' for it.
        If dllName = "" OrElse className = "" Then Return Nothing

        Dim cmd As ICommand = findCommand(name)
        If cmd Is Nothing Then
            cmd = DllSystem.loadCommand(dllName, className)
            Try
                Dim hook As Object = getHook(hooktype)
                ' A hook registered as a String names an attribute: that attribute's value on this
                ' node becomes the hook, and the string itself is the fallback when the attribute
                ' is absent.
                If TypeOf (hook) Is String Then
                    hook = XmlParser.readAttribute(node, hook, hook)
                End If

                cmd.OnCreate(hook)
            Catch ex As Exception
                ' A missing hook or a failing OnCreate ends up here, so the new command is never
                ' added to the cache.
                Throw New Exception("cmd.OnCreate()异常：" + ex.Message + vbCr + ex.StackTrace)
            End Try

            commands.Add(name, cmd)
        End If
        ' Parameters are parsed on every call, including for a cached command, so each node that
        ' shares a name pushes its own parameters into the same instance.
        If TypeOf (cmd) Is BaseComm Then DirectCast(cmd, BaseComm).parseParameters(node)
        Return cmd
    End Function

#End Region
End Class
