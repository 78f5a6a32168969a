' Four map commands work on the map. They load layers from a schema-specific XML file using the
' shared workspace, clear every layer from the focus map and redraw it, and save or restore the
' map extent through MapWindowRestore. Any exception from saving or restoring is swallowed, so
' those clicks never raise an error.
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Imports MelreRia.LMS.Survey.MapView

Public Class CmdLoadLayers
    Inherits CommBase.BaseComm
    Public Sub New()
        MyBase.New("LmsMainForm.CmdLoadLayers", False)
    End Sub
    Public Overrides Sub OnClick()
        Dim schema As String = "Survey"
        ' The schema defaults to "Survey" unless the command's parameters supply one. For example,
        ' schema "Parcel" reads GroupLayersAndLayers_Parcel.xml from the startup folder.
        If m_hash.ContainsKey("schema") Then
            schema = m_hash.Item("schema")
        End If

        Dim loadlayers As LoadDataFromXML = New LoadDataFromXML(m_pHookHelper.Hook, CommMod.m_pWorkSpace)
        Dim uri As String = IO.Path.Combine(Application.StartupPath, "GroupLayersAndLayers_" + schema + ".xml")
        loadlayers.loadLayers(uri)
    End Sub
End Class
Public Class CmdCloseConnection
    Inherits CommBase.BaseComm
    Public Sub New()
        MyBase.New("LmsMainForm.CmdCloseConnection", False)
    End Sub
    Public Overrides Sub OnClick()
        ' Only the focus map's layers are removed here; the workspace held in CommMod is left as
        ' it is.
        m_pHookHelper.FocusMap.ClearLayers()
        m_pHookHelper.ActiveView.Refresh()
    End Sub

End Class
Public Class CmdSaveWindow
    Inherits CommBase.BaseComm
    Public Sub New()
        MyBase.New("LmsMainForm.CmdSaveWindow", False)
    End Sub
    Public Overrides Sub OnClick()
        Try
            Dim win As MapWindowRestore = New MapWindowRestore(m_pHookHelper.Hook)
            win.saveWindow()
        Catch ex As Exception

        End Try

    End Sub
End Class
Public Class CmdRestoreWindow
    Inherits CommBase.BaseComm
    Public Sub New()
        MyBase.New("LmsMainForm.CmdRestoreWindow", False)
    End Sub
    Public Overrides Sub OnClick()
        Try
            Dim win As MapWindowRestore = New MapWindowRestore(m_pHookHelper.Hook)
            win.restoreWindow()
        Catch ex As Exception

        End Try

    End Sub
End Class
