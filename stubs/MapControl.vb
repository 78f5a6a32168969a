' Stand-in for the ArcObjects engine (ESRI.ArcGIS.MapControl): the map control as a WinForms
' control, with ESRI's event shapes, button numbers (1 left, 2 right, 4 middle) and Windows key
' codes. It paints the features of visible layers as plain dots. Not ESRI's code; see README.md.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display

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

        Public Shadows Event OnKeyDown(ByVal sender As Object, ByVal e As IMapControlEvents2_OnKeyDownEvent)
        Public Shadows Event OnMouseDown(ByVal sender As Object, ByVal e As IMapControlEvents2_OnMouseDownEvent)
        Public Shadows Event OnMouseMove(ByVal sender As Object, ByVal e As IMapControlEvents2_OnMouseMoveEvent)
        Public Shadows Event OnMouseUp(ByVal sender As Object, ByVal e As IMapControlEvents2_OnMouseUpEvent)
        Public Event OnSelectionChanged As EventHandler
        ''' <summary>Raised after the map is painted or refreshed (the TOC repaints on it).</summary>
        Friend Event MapRedrawn As EventHandler

        Private ReadOnly m_object As MapControl
        Private ReadOnly m_map As New MapClass
        Private ReadOnly m_view As MapActiveView
        Private m_tool As ITool
        ' The extent last asked for; the visible one is fitted around it. Nothing: none yet.
        Private m_asked As IEnvelope
        ' The mouse pan started by Pan(): where it started and the extent then.
        Private m_panning As Boolean
        Private m_panFrom As Point
        Private m_panExtent As IEnvelope
        ' Where the mouse was last seen over the control.
        Private m_mouse As Point

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
            BackColor = Color.White
            TabStop = True
            m_object = New MapControl(Me)
            m_view = New MapActiveView(Me)
        End Sub

        ''' <summary>The map control itself, or the one whose Object the hook is; else Nothing.</summary>
        Friend Shared Function FromHook(ByVal hook As Object) As AxMapControl
            If TypeOf hook Is AxMapControl Then Return CType(hook, AxMapControl)
            If TypeOf hook Is MapControl Then Return CType(hook, MapControl).Ax
            Return Nothing
        End Function

        Public ReadOnly Property [Object]() As MapControl
            Get
                Return m_object
            End Get
        End Property
        Public ReadOnly Property Map() As IMap Implements IMapControl2.Map
            Get
                Return m_map
            End Get
        End Property
        Public ReadOnly Property ActiveView() As IActiveView Implements IMapControl2.ActiveView
            Get
                Return m_view
            End Get
        End Property
        ''' <summary>The map's spatial reference.</summary>
        Public Property SpatialReference() As ISpatialReference Implements IMapControl2.SpatialReference
            Get
                Return m_map.SpatialReference
            End Get
            Set(ByVal value As ISpatialReference)
                m_map.SpatialReference = value
            End Set
        End Property
        Public Property CurrentTool() As ITool Implements IMapControl2.CurrentTool
            Get
                Return m_tool
            End Get
            Set(ByVal value As ITool)
                m_tool = value
            End Set
        End Property
        ''' <summary>Map units per pixel turned into a scale at 96 dpi, a map unit being a metre.
        ''' Setting it keeps the centre.</summary>
        Public Property MapScale() As Double Implements IMapControl2.MapScale
            Get
                ' The stub fixes 96 dpi and metre map units whatever the screen or the map,
                ' whereas ArcObjects takes the scale from the display's resolution and the map's
                ' units; for example 10 map units per pixel gives 10 × 96 / 0.0254, about 37795.
                Return UnitsPerPixel() * 96.0 / 0.0254
            End Get
            Set(ByVal value As Double)
                If value <= 0 Then Return
                Dim ext As IEnvelope = VisibleExtent()
                Dim upp As Double = value * 0.0254 / 96.0
                Dim cx As Double = (ext.XMin + ext.XMax) / 2, cy As Double = (ext.YMin + ext.YMax) / 2
                Dim hw As Double = ClientWidth() * upp / 2, hh As Double = ClientHeight() * upp / 2
                SetAsked(cx - hw, cy - hh, cx + hw, cy + hh)
            End Set
        End Property
        ''' <summary>The visible extent: the one asked for, widened to the control's shape.</summary>
        Public Property Extent() As IEnvelope Implements IMapControl2.Extent
            Get
                Return VisibleExtent()
            End Get
            Set(ByVal value As IEnvelope)
                If value Is Nothing Then Return
                SetAsked(Math.Min(value.XMin, value.XMax), Math.Min(value.YMin, value.YMax), Math.Max(value.XMin, value.XMax), Math.Max(value.YMin, value.YMax))
            End Set
        End Property
        ''' <summary>Drags the map with the mouse until the button is released.</summary>
        Public Sub Pan() Implements IMapControl2.Pan
            m_panExtent = VisibleExtent()
            m_panFrom = m_mouse
            m_panning = True
        End Sub

        Friend Sub RaiseSelectionChanged()
            EventRaiser.Raise(OnSelectionChangedEvent, Me, EventArgs.Empty)
        End Sub

        ''' <summary>Repaints the map now.</summary>
        Friend Sub RefreshMap()
            MyBase.Refresh()
            RaiseEvent MapRedrawn(Me, EventArgs.Empty)
        End Sub

#Region "Extent and screen points"
        Private Function ClientWidth() As Integer
            Return Math.Max(1, ClientSize.Width)
        End Function
        Private Function ClientHeight() As Integer
            Return Math.Max(1, ClientSize.Height)
        End Function

        Private Sub SetAsked(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double)
            If xMax - xMin <= 0 AndAlso yMax - yMin <= 0 Then
                ' A single point: a box of 1000 map units around it.
                xMin -= 500 : xMax += 500 : yMin -= 500 : yMax += 500
            End If
            Dim env As IEnvelope = New EnvelopeClass
            env.PutCoords(xMin, yMin, xMax, yMax)
            m_asked = env
            Invalidate()
        End Sub

        ''' <summary>The extent asked for; the first time data is there, the data's box with a margin.</summary>
        Private Function AskedExtent() As IEnvelope
            If m_asked Is Nothing Then
                Dim xMin As Double = Double.MaxValue, yMin As Double = Double.MaxValue
                Dim xMax As Double = Double.MinValue, yMax As Double = Double.MinValue
                For Each lyr As IFeatureLayer In m_map.FeatureLayers(False)
                    Try
                        For Each f As IFeature In Features(lyr)
                            Dim pt As IPoint = CType(f.Shape, IPoint)
                            xMin = Math.Min(xMin, pt.X) : xMax = Math.Max(xMax, pt.X)
                            yMin = Math.Min(yMin, pt.Y) : yMax = Math.Max(yMax, pt.Y)
                        Next
                    Catch ex As Exception
                        ' A layer that cannot be read adds nothing.
                    End Try
                Next
                If xMin <= xMax Then
                    Dim margin As Double = 0.05 * Math.Max(xMax - xMin, yMax - yMin)
                    SetAsked(xMin - margin, yMin - margin, xMax + margin, yMax + margin)
                End If
            End If
            If m_asked IsNot Nothing Then Return m_asked
            Dim none As IEnvelope = New EnvelopeClass
            none.PutCoords(0, 0, ClientWidth(), ClientHeight())
            Return none
        End Function

        ''' <summary>The point features of a layer (shapes that are no points are left out).</summary>
        Friend Shared Function Features(ByVal lyr As IFeatureLayer) As List(Of IFeature)
            Dim result As New List(Of IFeature)
            If lyr.FeatureClass Is Nothing Then Return result
            Dim cur As IFeatureCursor = lyr.FeatureClass.Search(Nothing, False)
            Dim f As IFeature = cur.NextFeature
            While f IsNot Nothing
                ' Only point shapes are kept, so lines and polygons are neither painted nor
                ' counted in the first extent, unlike ArcObjects, which draws every geometry type
                ' a layer holds.
                If TypeOf f.Shape Is IPoint Then result.Add(f)
                f = cur.NextFeature
            End While
            Return result
        End Function

        Friend Function UnitsPerPixel() As Double
            Dim asked As IEnvelope = AskedExtent()
            Dim upp As Double = Math.Max(asked.Width / ClientWidth(), asked.Height / ClientHeight())
            If upp <= 0 Then upp = 1
            Return upp
        End Function

        Friend Function VisibleExtent() As IEnvelope
            Dim asked As IEnvelope = AskedExtent()
            Dim upp As Double = UnitsPerPixel()
            Dim cx As Double = (asked.XMin + asked.XMax) / 2, cy As Double = (asked.YMin + asked.YMax) / 2
            Dim hw As Double = ClientWidth() * upp / 2, hh As Double = ClientHeight() * upp / 2
            Dim env As IEnvelope = New EnvelopeClass
            env.PutCoords(cx - hw, cy - hh, cx + hw, cy + hh)
            env.SpatialReference = m_map.SpatialReference
            Return env
        End Function

        Friend Function ToMapPoint(ByVal x As Integer, ByVal y As Integer) As IPoint
            Dim ext As IEnvelope = VisibleExtent()
            Dim upp As Double = UnitsPerPixel()
            Dim pt As IPoint = New PointClass
            pt.X = ext.XMin + (x + 0.5) * upp
            pt.Y = ext.YMax - (y + 0.5) * upp
            pt.SpatialReference = m_map.SpatialReference
            Return pt
        End Function

        Friend Function ToScreen(ByVal mapX As Double, ByVal mapY As Double) As PointF
            Dim ext As IEnvelope = VisibleExtent()
            Dim upp As Double = UnitsPerPixel()
            Return New PointF(CSng((mapX - ext.XMin) / upp - 0.5), CSng((ext.YMax - mapY) / upp - 0.5))
        End Function
#End Region

#Region "Painting"
        ''' <summary>The colour of a layer's simple marker symbol; black when it has none.</summary>
        Friend Shared Function LayerColor(ByVal lyr As ILayer) As Color
            Try
                ' A colour comes only from a simple renderer with a simple marker symbol, and any
                ' other renderer falls back to black dots, whereas ArcObjects draws each layer
                ' with whatever renderer and symbol it has.
                Dim symbol As ISimpleMarkerSymbol = CType(CType(CType(lyr, IGeoFeatureLayer).Renderer, ISimpleRenderer).Symbol, ISimpleMarkerSymbol)
                Return ColorTranslator.FromWin32(symbol.Color.RGB)
            Catch ex As Exception
                Return Color.Black
            End Try
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g As Graphics = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using ring As New Pen(Color.Cyan, 2)
                For Each lyr As IFeatureLayer In m_map.FeatureLayers(True)
                    Try
                        Using brush As New SolidBrush(LayerColor(lyr))
                            For Each f As IFeature In Features(lyr)
                                Dim pt As IPoint = CType(f.Shape, IPoint)
                                Dim p As PointF = ToScreen(pt.X, pt.Y)
                                If p.X < -10 OrElse p.Y < -10 OrElse p.X > Width + 10 OrElse p.Y > Height + 10 Then Continue For
                                ' The marker symbol's size and style are not used: every point is
                                ' painted as the same 7-pixel filled circle, and a selected one
                                ' gets a 14-pixel cyan ring around it.
                                g.FillEllipse(brush, p.X - 3.5F, p.Y - 3.5F, 7, 7)
                                If m_map.IsSelected(lyr, f.OID) Then g.DrawEllipse(ring, p.X - 7, p.Y - 7, 14, 14)
                            Next
                        End Using
                    Catch ex As Exception
                        ' A layer that cannot be read is left out of the picture.
                    End Try
                Next
            End Using
            ' The handle passed is always 0, not the device context that the real control gives to
            ' OnAfterScreenDraw, so a handler cannot draw through it here.
            m_object.RaiseAfterScreenDraw(0)
            RaiseEvent MapRedrawn(Me, EventArgs.Empty)
        End Sub
#End Region

#Region "Mouse and keys"
        ''' <summary>ESRI's shift mask: 1 Shift, 2 Ctrl, 4 Alt.</summary>
        Friend Shared Function EsriShift() As Integer
            Dim keys As Keys = Control.ModifierKeys
            Return If((keys And Keys.Shift) <> 0, 1, 0) Or If((keys And Keys.Control) <> 0, 2, 0) Or If((keys And Keys.Alt) <> 0, 4, 0)
        End Function

        ''' <summary>ESRI's button mask: 1 left, 2 right, 4 middle.</summary>
        Friend Shared Function EsriButton(ByVal buttons As MouseButtons) As Integer
            Return If((buttons And MouseButtons.Left) <> 0, 1, 0) Or If((buttons And MouseButtons.Right) <> 0, 2, 0) Or If((buttons And MouseButtons.Middle) <> 0, 4, 0)
        End Function

        Private Sub Ax_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseDown
            Focus()
            m_mouse = e.Location
            Dim button As Integer = EsriButton(e.Button), shift As Integer = EsriShift()
            Dim pt As IPoint = ToMapPoint(e.X, e.Y)
            If m_tool IsNot Nothing Then EventRaiser.Run(Sub() m_tool.OnMouseDown(button, shift, e.X, e.Y))
            EventRaiser.Raise(OnMouseDownEvent, Me, New IMapControlEvents2_OnMouseDownEvent(button, shift, e.X, e.Y, pt.X, pt.Y))
        End Sub

        Private Sub Ax_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseMove
            m_mouse = e.Location
            If m_panning Then
                If e.Button = MouseButtons.None Then
                    m_panning = False
                Else
                    Dim upp As Double = m_panExtent.Width / ClientWidth()
                    Dim dx As Double = (e.X - m_panFrom.X) * upp, dy As Double = (e.Y - m_panFrom.Y) * upp
                    SetAsked(m_panExtent.XMin - dx, m_panExtent.YMin + dy, m_panExtent.XMax - dx, m_panExtent.YMax + dy)
                End If
            End If
            Dim button As Integer = EsriButton(e.Button), shift As Integer = EsriShift()
            Dim pt As IPoint = ToMapPoint(e.X, e.Y)
            If m_tool IsNot Nothing Then EventRaiser.Run(Sub() m_tool.OnMouseMove(button, shift, e.X, e.Y))
            EventRaiser.Raise(OnMouseMoveEvent, Me, New IMapControlEvents2_OnMouseMoveEvent(button, shift, e.X, e.Y, pt.X, pt.Y))
            m_object.RaiseMouseMove(button, shift, e.X, e.Y, pt.X, pt.Y)
        End Sub

        Private Sub Ax_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseUp
            m_panning = False
            Dim button As Integer = EsriButton(e.Button), shift As Integer = EsriShift()
            Dim pt As IPoint = ToMapPoint(e.X, e.Y)
            If m_tool IsNot Nothing Then EventRaiser.Run(Sub() m_tool.OnMouseUp(button, shift, e.X, e.Y))
            EventRaiser.Raise(OnMouseUpEvent, Me, New IMapControlEvents2_OnMouseUpEvent(button, shift, e.X, e.Y, pt.X, pt.Y))
        End Sub

        Private Sub Ax_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
            Dim shift As Integer = If(e.Shift, 1, 0) Or If(e.Control, 2, 0) Or If(e.Alt, 4, 0)
            EventRaiser.Raise(OnKeyDownEvent, Me, New IMapControlEvents2_OnKeyDownEvent(CInt(e.KeyCode), shift))
        End Sub

        ''' <summary>Every key but Tab goes to OnKeyDown (arrows, Delete, F7, F8, letters).</summary>
        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            If (keyData And Keys.KeyCode) = Keys.Tab Then Return MyBase.IsInputKey(keyData)
            Return True
        End Function

        ''' <summary>Typed characters stay with the map (a letter such as E is not a menu's access key here).</summary>
        Protected Overrides Function IsInputChar(ByVal charCode As Char) As Boolean
            Return True
        End Function
#End Region
    End Class

    ''' <summary>What AxMapControl.Object gives: the same map, with the COM control's own event shapes.</summary>
    Public Class MapControl
        Implements IMapControl2

        Public Event OnMouseMove(ByVal button As Integer, ByVal shift As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal mapX As Double, ByVal mapY As Double)
        Public Event OnAfterScreenDraw(ByVal hdc As Integer)

        Private ReadOnly m_ax As AxMapControl

        Friend Sub New(ByVal ax As AxMapControl)
            m_ax = ax
        End Sub

        Friend ReadOnly Property Ax() As AxMapControl
            Get
                Return m_ax
            End Get
        End Property
        Friend Sub RaiseMouseMove(ByVal button As Integer, ByVal shift As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal mapX As Double, ByVal mapY As Double)
            EventRaiser.Raise(OnMouseMoveEvent, button, shift, X, Y, mapX, mapY)
        End Sub
        Friend Sub RaiseAfterScreenDraw(ByVal hdc As Integer)
            EventRaiser.Raise(OnAfterScreenDrawEvent, hdc)
        End Sub

        Public ReadOnly Property Map() As IMap Implements IMapControl2.Map
            Get
                Return m_ax.Map
            End Get
        End Property
        Public ReadOnly Property ActiveView() As IActiveView Implements IMapControl2.ActiveView
            Get
                Return m_ax.ActiveView
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IMapControl2.SpatialReference
            Get
                Return m_ax.SpatialReference
            End Get
            Set(ByVal value As ISpatialReference)
                m_ax.SpatialReference = value
            End Set
        End Property
        Public Property CurrentTool() As ITool Implements IMapControl2.CurrentTool
            Get
                Return m_ax.CurrentTool
            End Get
            Set(ByVal value As ITool)
                m_ax.CurrentTool = value
            End Set
        End Property
        Public Property MapScale() As Double Implements IMapControl2.MapScale
            Get
                Return m_ax.MapScale
            End Get
            Set(ByVal value As Double)
                m_ax.MapScale = value
            End Set
        End Property
        Public Property Extent() As IEnvelope Implements IMapControl2.Extent
            Get
                Return m_ax.Extent
            End Get
            Set(ByVal value As IEnvelope)
                m_ax.Extent = value
            End Set
        End Property
        Public Sub Pan() Implements IMapControl2.Pan
            m_ax.Pan()
        End Sub
    End Class

    ''' <summary>The map control's active view and screen display.</summary>
    Friend Class MapActiveView
        Implements IActiveView, IScreenDisplay
        Private ReadOnly m_ax As AxMapControl

        Public Sub New(ByVal ax As AxMapControl)
            m_ax = ax
        End Sub
        Public Property Extent() As IEnvelope Implements IActiveView.Extent
            Get
                Return m_ax.Extent
            End Get
            Set(ByVal value As IEnvelope)
                m_ax.Extent = value
            End Set
        End Property
        Public ReadOnly Property FocusMap() As IMap Implements IActiveView.FocusMap
            Get
                Return m_ax.Map
            End Get
        End Property
        Public ReadOnly Property ScreenDisplay() As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property hWnd() As Integer Implements IScreenDisplay.hWnd
            Get
                Return m_ax.Handle.ToInt32()
            End Get
        End Property
        Public Sub Refresh() Implements IActiveView.Refresh
            m_ax.RefreshMap()
        End Sub
    End Class

    ''' <summary>Calls event handlers and tools the way the COM control does: an exception one
    ''' of them throws is dropped.</summary>
    Friend NotInheritable Class EventRaiser
        Public Shared Sub Raise(ByVal handlers As [Delegate], ByVal ParamArray args() As Object)
            If handlers Is Nothing Then Return
            For Each d As [Delegate] In handlers.GetInvocationList()
                Try
                    d.DynamicInvoke(args)
                Catch ex As Exception
                End Try
            Next
        End Sub
        Public Shared Sub Run(ByVal action As Action)
            Try
                action()
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Namespace
