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

    Public Interface IGroupLayer
        Inherits ILayer
        Sub Add(ByVal layer As ILayer)
    End Interface
End Namespace
