Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.Geodatabase
Imports MelreRia.LMS.Survey.CommBase

''' <summary>Asks whether to save the edits of the open workspace before editing stops.</summary>
Public Class ExitAppCheck
    Private m_map As IMapControl2

    Public Sub New(ByVal map As Object)
        m_map = CType(map, IMapControl2)
    End Sub

    ''' <summary>Yes saves and No discards the edits; Cancel leaves editing on.</summary>
    Public Function StopEditNew() As MsgBoxResult
        Dim wse As IWorkspaceEdit = CType(CommMod.m_pWorkSpace, IWorkspaceEdit)
        Dim answer As MsgBoxResult = MsgBox("是否保存编辑？", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "停止编辑")
        If answer = MsgBoxResult.Cancel Then Return answer
        wse.StopEditing(answer = MsgBoxResult.Yes)
        m_map.ActiveView.Refresh()
        Return answer
    End Function
End Class
