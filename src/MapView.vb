Imports System.Configuration
Imports System.Xml
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports MelreRia.LMS.Survey.CommBase

Namespace Global.MelreRia.LMS.Survey.MapView

    ''' <summary>
    ''' Loads the layers of a GroupLayersAndLayers_*.xml file into the hook's map: each
    ''' &lt;GroupLayer name=""&gt; becomes a group layer of the layers inside it, each
    ''' &lt;Layer name="" featureclass=""&gt; a feature layer opened from the workspace.
    ''' </summary>
    Public Class LoadDataFromXML
        Private m_mapCtl As IMapControl2
        Private m_ws As IFeatureWorkspace

        Public Sub New(ByVal hook As Object, ByVal ws As IWorkspace)
            m_mapCtl = CType(hook, IMapControl2)
            m_ws = CType(ws, IFeatureWorkspace)
        End Sub

        Public Sub loadLayers(ByVal file As String)
            Dim doc As New XmlDocument
            doc.Load(file)
            For Each node As XmlNode In doc.DocumentElement.ChildNodes
                Dim layer As ILayer = readLayer(node)
                If layer IsNot Nothing Then m_mapCtl.Map.AddLayer(layer)
            Next
            m_mapCtl.ActiveView.Refresh()
        End Sub

        ''' <summary>A feature class that the workspace lacks is logged and its layer skipped.</summary>
        Private Function readLayer(ByVal node As XmlNode) As ILayer
            If node.NodeType <> XmlNodeType.Element Then Return Nothing
            Dim name As String = XmlParser.readAttribute(node, "name", String.Empty)
            If node.Name = "GroupLayer" Then
                Dim group As IGroupLayer = New GroupLayerClass
                group.Name = name
                For Each child As XmlNode In node.ChildNodes
                    Dim layer As ILayer = readLayer(child)
                    If layer IsNot Nothing Then group.Add(layer)
                Next
                Return group
            End If
            Dim fcName As String = XmlParser.readAttribute(node, "featureclass", String.Empty)
            Try
                Dim featureLayer As IFeatureLayer = New FeatureLayerClass
                featureLayer.FeatureClass = m_ws.OpenFeatureClass(fcName)
                featureLayer.Name = name
                Return featureLayer
            Catch ex As Exception
                lms_log("<LoadDataFromXML.loadLayers>图层[{0}]的要素类[{1}]不能打开:{2}</>", name, fcName, ex.Message)
                Return Nothing
            End Try
        End Function
    End Class

    Public Class CommonMapView
        ''' <summary>
        ''' The status bar's display unit: the "MapUnit" setting (esriMeters, esriKilometers or
        ''' esriDecimalDegrees), metres when it is not set.
        ''' </summary>
        Public Shared m_MapUnit As esriUnits = readMapUnit()
        ''' <summary>The layer last clicked by name in the TOC.</summary>
        Public Shared m_pCurrentLayer As ILayer
        ''' <summary>The TOC draws each row's visibility box in its first 16 pixels.</summary>
        Private Const TOC_BOX_WIDTH As Integer = 16

        ''' <summary>A click on a layer's box flips its visibility; on its name it makes it the current layer.</summary>
        Public Shared Sub setLayerVisubleAndSelect(ByVal layer As ILayer, ByVal x As Integer, ByVal y As Integer)
            If x < TOC_BOX_WIDTH Then
                layer.Visible = Not layer.Visible
            Else
                m_pCurrentLayer = layer
            End If
            CommMod.m_pMapCtl.ActiveView.Refresh()
        End Sub

        Private Shared Function readMapUnit() As esriUnits
            Dim unit As String = ConfigurationManager.AppSettings("MapUnit")
            If String.IsNullOrEmpty(unit) Then Return esriUnits.esriMeters
            Return CType([Enum].Parse(GetType(esriUnits), unit), esriUnits)
        End Function
    End Class
End Namespace
