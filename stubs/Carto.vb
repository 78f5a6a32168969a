' Stand-in for the ArcObjects engine (ESRI.ArcGIS.Carto): the map, its layers and the active
' view. Not ESRI's code; see README.md.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display

Namespace ESRI.ArcGIS.Carto
    Public Interface IBasicMap
    End Interface

    ''' <summary>What IMap.FeatureSelection gives; it casts to IEnumFeature.</summary>
    Public Interface ISelection
    End Interface

    ''' <summary>
    ''' Far fewer members than the ArcObjects IMap, which also has, for instance, DeleteLayer and
    ''' MoveLayer.
    ''' </summary>
    Public Interface IMap
        Property Name() As String
        Property SpatialReference() As ISpatialReference
        ReadOnly Property LayerCount() As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
        ReadOnly Property SelectionCount() As Integer
        ReadOnly Property FeatureSelection() As ISelection
        Sub AddLayer(ByVal layer As ILayer)
        Sub ClearLayers()
        Sub SelectFeature(ByVal layer As ILayer, ByVal feature As IFeature)
        Sub ClearSelection()
    End Interface

    Public Interface IActiveView
        Property Extent() As IEnvelope
        ReadOnly Property FocusMap() As IMap
        ReadOnly Property ScreenDisplay() As IScreenDisplay
        Sub Refresh()
    End Interface

    Public Interface ILayer
        Property Name() As String
        Property Visible() As Boolean
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass() As IFeatureClass
    End Interface

    Public Interface IFeatureRenderer
    End Interface

    Public Interface ISimpleRenderer
        Inherits IFeatureRenderer
        Property Symbol() As ISymbol
    End Interface

    Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
        Property Renderer() As IFeatureRenderer
    End Interface

    Public Interface ICompositeLayer
        ReadOnly Property Count() As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
    End Interface

    ''' <summary>
    ''' Only Add is declared; the ArcObjects IGroupLayer also has Clear and Delete.
    ''' </summary>
    Public Interface IGroupLayer
        Inherits ILayer
        Sub Add(ByVal layer As ILayer)
    End Interface
End Namespace

Namespace ESRI.ArcGIS.Carto
    ''' <summary>The map: its layers, spatial reference and feature selection.</summary>
    Public Class MapClass
        Implements IMap, IBasicMap
        Private m_layers As New List(Of ILayer)
        ' Selected features, one entry per layer and OID.
        Private m_selection As New List(Of KeyValuePair(Of ILayer, IFeature))

        Public Property Name() As String = "Layers" Implements IMap.Name
        Public Property SpatialReference() As ISpatialReference Implements IMap.SpatialReference
        Public ReadOnly Property LayerCount() As Integer Implements IMap.LayerCount
            Get
                Return m_layers.Count
            End Get
        End Property
        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements IMap.Layer
            Get
                Return m_layers(index)
            End Get
        End Property
        Public ReadOnly Property SelectionCount() As Integer Implements IMap.SelectionCount
            Get
                Return m_selection.Count
            End Get
        End Property
        ''' <summary>The selected features as they are now; it casts to IEnumFeature.</summary>
        Public ReadOnly Property FeatureSelection() As ISelection Implements IMap.FeatureSelection
            Get
                Return New EnumSelectedFeatures(m_selection.Select(Function(p) p.Value).ToList())
            End Get
        End Property
        Public Sub AddLayer(ByVal layer As ILayer) Implements IMap.AddLayer
            m_layers.Add(layer)
        End Sub
        ''' <summary>Removes every layer and the selection.</summary>
        Public Sub ClearLayers() Implements IMap.ClearLayers
            m_layers.Clear()
            m_selection.Clear()
        End Sub
        Public Sub SelectFeature(ByVal layer As ILayer, ByVal feature As IFeature) Implements IMap.SelectFeature
            If IsSelected(layer, feature.OID) Then Return
            m_selection.Add(New KeyValuePair(Of ILayer, IFeature)(layer, feature))
        End Sub
        Public Sub ClearSelection() Implements IMap.ClearSelection
            m_selection.Clear()
        End Sub

        Friend Function IsSelected(ByVal layer As ILayer, ByVal oid As Integer) As Boolean
            For Each p As KeyValuePair(Of ILayer, IFeature) In m_selection
                If p.Key Is layer AndAlso p.Value.OID = oid Then Return True
            Next
            Return False
        End Function

        ''' <summary>The feature layers, inside group layers too; with visibleOnly, only those drawn
        ''' (visible, inside visible group layers).</summary>
        Friend Function FeatureLayers(ByVal visibleOnly As Boolean) As List(Of IFeatureLayer)
            Dim result As New List(Of IFeatureLayer)
            For Each lyr As ILayer In m_layers
                AddFeatureLayers(lyr, visibleOnly, result)
            Next
            Return result
        End Function
        Private Shared Sub AddFeatureLayers(ByVal lyr As ILayer, ByVal visibleOnly As Boolean, ByVal result As List(Of IFeatureLayer))
            If lyr Is Nothing OrElse (visibleOnly AndAlso Not lyr.Visible) Then Return
            If TypeOf lyr Is IFeatureLayer Then result.Add(CType(lyr, IFeatureLayer))
            If TypeOf lyr Is ICompositeLayer Then
                Dim group As ICompositeLayer = CType(lyr, ICompositeLayer)
                For i As Integer = 0 To group.Count - 1
                    AddFeatureLayers(group.Layer(i), visibleOnly, result)
                Next
            End If
        End Sub
    End Class

    ''' <summary>What MapClass.FeatureSelection gives: the selected features, one by one.</summary>
    Friend Class EnumSelectedFeatures
        Implements ISelection, IEnumFeature
        Private m_features As List(Of IFeature)
        Private m_index As Integer

        Public Sub New(ByVal features As List(Of IFeature))
            m_features = features
        End Sub
        ''' <summary>
        ''' Only Next exists; unlike the ArcObjects IEnumFeature, this stub's enumerator has no
        ''' Reset, so it cannot be walked twice.
        ''' </summary>
        Public Function [Next]() As IFeature Implements IEnumFeature.Next
            If m_index >= m_features.Count Then Return Nothing
            m_index += 1
            Return m_features(m_index - 1)
        End Function
    End Class

    ''' <summary>A point feature layer. Each new layer gets a colour of its own from a small palette.</summary>
    Public Class FeatureLayerClass
        Implements IGeoFeatureLayer
        Private Shared ReadOnly s_palette() As Color = {Color.Red, Color.Blue, Color.Green, Color.DarkOrange, Color.Magenta, Color.Brown, Color.Teal, Color.Black}
        Private Shared s_next As Integer

        Public Sub New()
            Dim color As IColor = New RgbColorClass
            color.RGB = ColorTranslator.ToWin32(s_palette(s_next Mod s_palette.Length))
            s_next += 1
            Dim symbol As ISimpleMarkerSymbol = New SimpleMarkerSymbolClass
            symbol.Color = color
            Dim renderer As ISimpleRenderer = New SimpleRendererClass
            renderer.Symbol = symbol
            Me.Renderer = renderer
        End Sub

        Public Property Name() As String = "" Implements ILayer.Name
        Public Property Visible() As Boolean = True Implements ILayer.Visible
        Public Property FeatureClass() As IFeatureClass Implements IFeatureLayer.FeatureClass
        Public Property Renderer() As IFeatureRenderer Implements IGeoFeatureLayer.Renderer
    End Class

    ''' <summary>A layer holding other layers; hiding it hides them.</summary>
    Public Class GroupLayerClass
        Implements IGroupLayer, ICompositeLayer
        Private m_layers As New List(Of ILayer)

        Public Property Name() As String = "" Implements ILayer.Name
        Public Property Visible() As Boolean = True Implements ILayer.Visible
        Public ReadOnly Property Count() As Integer Implements ICompositeLayer.Count
            Get
                Return m_layers.Count
            End Get
        End Property
        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements ICompositeLayer.Layer
            Get
                Return m_layers(index)
            End Get
        End Property
        Public Sub Add(ByVal layer As ILayer) Implements IGroupLayer.Add
            m_layers.Add(layer)
        End Sub
    End Class

    ''' <summary>Draws every feature of a layer with one symbol.</summary>
    Public Class SimpleRendererClass
        Implements ISimpleRenderer
        Public Property Symbol() As ISymbol Implements ISimpleRenderer.Symbol
    End Class
End Namespace
