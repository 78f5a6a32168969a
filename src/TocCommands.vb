Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports MelreRia.LMS.Survey.CommBase

Namespace Global.MelreRia.LMS.Survey.TocCommands
    ''' <summary>A TOC menu command gets the TOC and the clicked layer before it runs.</summary>
    Public Interface ITocCommand
        Sub setTocControl(ByVal toc As Object, ByVal layer As ILayer)
    End Interface

    ''' <summary>
    ''' Starts or stops editing the workspace of the clicked layer (only the current layer is
    ''' edited); checked while editing. Stopping asks whether to save.
    ''' </summary>
    Public Class CmdTocEdit
        Inherits BaseComm
        Implements ITocCommand

        Private m_layer As ILayer

        Public Sub New()
            MyBase.New("TocCommands.CmdTocEdit", False)
        End Sub

        Public Sub setTocControl(ByVal toc As Object, ByVal layer As ILayer) Implements ITocCommand.setTocControl
            m_layer = layer
        End Sub

        Private Function getWorkspaceEdit() As IWorkspaceEdit
            If Not TypeOf m_layer Is IFeatureLayer Then Return Nothing
            Return CType(CType(CType(m_layer, IFeatureLayer).FeatureClass, IDataset).Workspace, IWorkspaceEdit)
        End Function

        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                Return getWorkspaceEdit() IsNot Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property Checked() As Boolean
            Get
                Dim wse As IWorkspaceEdit = getWorkspaceEdit()
                Return wse IsNot Nothing AndAlso wse.IsBeingEdited
            End Get
        End Property

        Public Overrides Sub OnClick()
            Dim wse As IWorkspaceEdit = getWorkspaceEdit()
            If wse Is Nothing Then Return
            If wse.IsBeingEdited Then
                Dim exitCheck As New LmsMainForm.ExitAppCheck(m_pHookHelper.Hook)
                exitCheck.StopEditNew()
            Else
                wse.StartEditing(False)
            End If
        End Sub
    End Class
End Namespace
