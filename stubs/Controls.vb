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

        ''' <summary>An AxMapControl or its MapControl (any IMapControl2), or a TOC control.</summary>
        Public Property Hook() As Object Implements IHookHelper.Hook
        Public ReadOnly Property ActiveView() As IActiveView Implements IHookHelper.ActiveView
            Get
                If TypeOf Hook Is IMapControl2 Then Return CType(Hook, IMapControl2).ActiveView
                If TypeOf Hook Is ESRI.ArcGIS.TOCControl.ITOCControl2 Then Return CType(Hook, ESRI.ArcGIS.TOCControl.ITOCControl2).ActiveView
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property FocusMap() As IMap Implements IHookHelper.FocusMap
            Get
                Dim view As IActiveView = ActiveView
                If view Is Nothing Then Return Nothing
                Return view.FocusMap
            End Get
        End Property
    End Class

    ''' <summary>The engine's select tool: a click selects the features under the point in
    ''' visible layers and raises the map control's OnSelectionChanged.</summary>
    Public Class ControlsSelectFeaturesToolClass
        Implements ICommand, ITool
        ''' <summary>How far from a feature, in pixels, a click still hits it.</summary>
        Private Const Tolerance As Integer = 4
        Private m_ax As ESRI.ArcGIS.MapControl.AxMapControl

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
        ''' <summary>True while this tool is the map's current tool.</summary>
        Public ReadOnly Property Checked() As Boolean Implements ICommand.Checked
            Get
                Return m_ax IsNot Nothing AndAlso m_ax.CurrentTool Is Me
            End Get
        End Property
        ''' <summary>True when the map has a layer.</summary>
        Public ReadOnly Property Enabled() As Boolean Implements ICommand.Enabled
            Get
                Return m_ax IsNot Nothing AndAlso m_ax.Map.LayerCount > 0
            End Get
        End Property
        Public ReadOnly Property Tooltip() As String Implements ICommand.Tooltip
            Get
                Return Caption
            End Get
        End Property
        Public Sub OnClick() Implements ICommand.OnClick
        End Sub
        ''' <summary>Keeps the map control (AxMapControl or its MapControl); another hook is ignored.</summary>
        Public Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
            Dim ax As ESRI.ArcGIS.MapControl.AxMapControl = ESRI.ArcGIS.MapControl.AxMapControl.FromHook(hook)
            If ax IsNot Nothing Then m_ax = ax
        End Sub
        ''' <summary>A left click replaces the selection with the features near the point.</summary>
        Public Sub OnMouseDown(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ITool.OnMouseDown
            If m_ax Is Nothing OrElse button <> 1 Then Return
            Dim map As MapClass = CType(m_ax.Map, MapClass)
            map.ClearSelection()
            For Each lyr As IFeatureLayer In map.FeatureLayers(True)
                For Each f As ESRI.ArcGIS.Geodatabase.IFeature In ESRI.ArcGIS.MapControl.AxMapControl.Features(lyr)
                    Dim pt As IPoint = CType(f.Shape, IPoint)
                    Dim p As PointF = m_ax.ToScreen(pt.X, pt.Y)
                    If Math.Abs(p.X - x) <= Tolerance AndAlso Math.Abs(p.Y - y) <= Tolerance Then map.SelectFeature(lyr, f)
                Next
            Next
            m_ax.RaiseSelectionChanged()
            m_ax.ActiveView.Refresh()
        End Sub
        Public Sub OnMouseMove(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ITool.OnMouseMove
        End Sub
        Public Sub OnMouseUp(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ITool.OnMouseUp
        End Sub
    End Class
End Namespace
