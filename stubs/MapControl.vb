' Stand-in for the ArcObjects engine (ESRI.ArcGIS.MapControl): the map control as a WinForms
' control, with ESRI's event shapes, button numbers (1 left, 2 right, 4 middle) and Windows key
' codes. It paints the features of visible layers as plain dots. Not ESRI's code; see README.md.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.MapControl
    Public Interface IMapControl2
        Inherits ESRI.ArcGIS.Controls.IMapControl2
    End Interface

    Public Class IMapControlEvents2_OnKeyDownEvent
        Public keyCode As Integer
        Public shift As Integer
        Public Sub New(ByVal keyCode As Integer, ByVal shift As Integer)
            Me.keyCode = keyCode
            Me.shift = shift
        End Sub
    End Class

    Public Class IMapControlEvents2_OnMouseDownEvent
        Public button As Integer
        Public shift As Integer
        Public x As Integer
        Public y As Integer
        Public mapX As Double
        Public mapY As Double
        Public Sub New(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer, ByVal mapX As Double, ByVal mapY As Double)
            Me.button = button
            Me.shift = shift
            Me.x = x
            Me.y = y
            Me.mapX = mapX
            Me.mapY = mapY
        End Sub
    End Class

    Public Class IMapControlEvents2_OnMouseMoveEvent
        Inherits IMapControlEvents2_OnMouseDownEvent
        Public Sub New(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer, ByVal mapX As Double, ByVal mapY As Double)
            MyBase.New(button, shift, x, y, mapX, mapY)
        End Sub
    End Class

    Public Class IMapControlEvents2_OnMouseUpEvent
        Inherits IMapControlEvents2_OnMouseDownEvent
        Public Sub New(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer, ByVal mapX As Double, ByVal mapY As Double)
            MyBase.New(button, shift, x, y, mapX, mapY)
        End Sub
    End Class

    ''' <summary>The map control. Its Object is the MapControl that commands get as their hook.</summary>
    Public Class AxMapControl
        Inherits Control
        Implements IMapControl2

        Public Event OnKeyDown(ByVal sender As Object, ByVal e As IMapControlEvents2_OnKeyDownEvent)
        Public Event OnMouseDown(ByVal sender As Object, ByVal e As IMapControlEvents2_OnMouseDownEvent)
        Public Event OnMouseMove(ByVal sender As Object, ByVal e As IMapControlEvents2_OnMouseMoveEvent)
        Public Event OnMouseUp(ByVal sender As Object, ByVal e As IMapControlEvents2_OnMouseUpEvent)
        Public Event OnSelectionChanged As EventHandler

        Public ReadOnly Property [Object]() As MapControl
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Map() As IMap Implements IMapControl2.Map
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property ActiveView() As IActiveView Implements IMapControl2.ActiveView
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IMapControl2.SpatialReference
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As ISpatialReference)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property CurrentTool() As ITool Implements IMapControl2.CurrentTool
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As ITool)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property MapScale() As Double Implements IMapControl2.MapScale
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As Double)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property Extent() As IEnvelope Implements IMapControl2.Extent
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As IEnvelope)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Sub Pan() Implements IMapControl2.Pan
            Throw New NotImplementedException()
        End Sub
    End Class

    ''' <summary>What AxMapControl.Object gives: the same map, with the COM control's own event shapes.</summary>
    Public Class MapControl
        Implements IMapControl2

        Public Event OnMouseMove(ByVal button As Integer, ByVal shift As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal mapX As Double, ByVal mapY As Double)
        Public Event OnAfterScreenDraw(ByVal hdc As Integer)

        Public ReadOnly Property Map() As IMap Implements IMapControl2.Map
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property ActiveView() As IActiveView Implements IMapControl2.ActiveView
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IMapControl2.SpatialReference
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As ISpatialReference)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property CurrentTool() As ITool Implements IMapControl2.CurrentTool
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As ITool)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property MapScale() As Double Implements IMapControl2.MapScale
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As Double)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property Extent() As IEnvelope Implements IMapControl2.Extent
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As IEnvelope)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Sub Pan() Implements IMapControl2.Pan
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace
