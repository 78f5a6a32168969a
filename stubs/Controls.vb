' Stand-in for the ArcObjects engine (ESRI.ArcGIS.Controls): the map control's interface, the
' hook helper and the built-in select tool. Not ESRI's code; see README.md.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.Controls
    Public Interface IMapControl2
        ReadOnly Property Map() As IMap
        ReadOnly Property ActiveView() As IActiveView
        Property SpatialReference() As ISpatialReference
        Property CurrentTool() As ITool
        ''' <summary>The scale denominator: 25000 for 1:25,000.</summary>
        Property MapScale() As Double
        Property Extent() As IEnvelope
        ''' <summary>Drags the map with the mouse until the button is released.</summary>
        Sub Pan()
    End Interface

    Public Interface IHookHelper
        Property Hook() As Object
        ReadOnly Property ActiveView() As IActiveView
        ReadOnly Property FocusMap() As IMap
    End Interface

    ''' <summary>Gives the active view and map of a map control or TOC control hook.</summary>
    Public Class HookHelperClass
        Implements IHookHelper
        Public Property Hook() As Object Implements IHookHelper.Hook
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As Object)
                Throw New NotImplementedException()
            End Set
        End Property
        Public ReadOnly Property ActiveView() As IActiveView Implements IHookHelper.ActiveView
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property FocusMap() As IMap Implements IHookHelper.FocusMap
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>The engine's select tool: a click selects the features under the point in
    ''' visible layers and raises the map control's OnSelectionChanged.</summary>
    Public Class ControlsSelectFeaturesToolClass
        Implements ICommand, ITool
        Public ReadOnly Property Bitmap() As Integer Implements ICommand.Bitmap
            Get
                Return 0
            End Get
        End Property
        Public ReadOnly Property Caption() As String Implements ICommand.Caption
            Get
                Return "选择要素"
            End Get
        End Property
        Public ReadOnly Property Checked() As Boolean Implements ICommand.Checked
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Enabled() As Boolean Implements ICommand.Enabled
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Tooltip() As String Implements ICommand.Tooltip
            Get
                Return Caption
            End Get
        End Property
        Public Sub OnClick() Implements ICommand.OnClick
        End Sub
        Public Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
            Throw New NotImplementedException()
        End Sub
        Public Sub OnMouseDown(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ITool.OnMouseDown
            Throw New NotImplementedException()
        End Sub
        Public Sub OnMouseMove(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ITool.OnMouseMove
        End Sub
        Public Sub OnMouseUp(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ITool.OnMouseUp
        End Sub
    End Class
End Namespace
