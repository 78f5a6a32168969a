''' <summary>
''' Stores WinForms menus by key: the first menu registered for a key is kept, later ones are
''' ignored, and asking for an unknown key throws with the key named in the message.
''' </summary>
Public Class ContextMenuSet
    Private menus As New Dictionary(Of String, System.Windows.Forms.Menu)
    Public Sub regMenu(ByVal key As String, ByVal menu As System.Windows.Forms.Menu)
        If menus.ContainsKey(key) Then Return
        menus.Add(key, menu)
    End Sub
    Public Function getMenu(ByVal key As String) As System.Windows.Forms.Menu
        Try
            Return menus.Item(key)
        Catch ex As Exception
            Throw New Exception(String.Format("<MenuSet.getMenu({0})>{1}</>", key, ex.Message))
        End Try
    End Function
End Class
