' Small working replacement of the COM helper library CommonUtilityLib: moves and zooms the map
' control's extent for the main window's keys and middle-button pan. See README.md.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.MapControl

Namespace CommonUtilityLib
    Public Enum emMapMoveDirection
        MapMove_Up = 0
        MapMove_Down = 1
        MapMove_Left = 2
        MapMove_Right = 3
        MapZoom_In = 4
        MapZoom_Out = 5
        MapMove_Pan = 6
    End Enum

    Public Interface MapTrack
        ''' <summary>The AxMapControl or its Object.</summary>
        Property Map() As Object
        ''' <summary>Pans a quarter of the extent, zooms by two centred on screen point x, y
        ''' (-1, -1: the centre), or starts the mouse pan.</summary>
        Sub MapMove(ByVal direction As emMapMoveDirection, ByVal x As Integer, ByVal y As Integer)
    End Interface

    Public Class MapTrackClass
        Implements MapTrack
        Private m_map As Object

        Public Property Map() As Object Implements MapTrack.Map
            Get
                Return m_map
            End Get
            Set(ByVal value As Object)
                m_map = value
            End Set
        End Property

        Public Sub MapMove(ByVal direction As emMapMoveDirection, ByVal x As Integer, ByVal y As Integer) Implements MapTrack.MapMove
            Dim ax As AxMapControl = AxMapControl.FromHook(m_map)
            If ax Is Nothing Then Return
            If direction = emMapMoveDirection.MapMove_Pan Then
                ax.Pan()
                Return
            End If
            Dim ext As IEnvelope = ax.Extent
            Dim w As Double = ext.Width, h As Double = ext.Height
            Dim cx As Double = (ext.XMin + ext.XMax) / 2, cy As Double = (ext.YMin + ext.YMax) / 2
            Select Case direction
                Case emMapMoveDirection.MapMove_Up
                    cy += h / 4
                Case emMapMoveDirection.MapMove_Down
                    cy -= h / 4
                Case emMapMoveDirection.MapMove_Left
                    cx -= w / 4
                Case emMapMoveDirection.MapMove_Right
                    cx += w / 4
                Case emMapMoveDirection.MapZoom_In, emMapMoveDirection.MapZoom_Out
                    If x <> -1 OrElse y <> -1 Then
                        Dim pt As IPoint = ax.ToMapPoint(x, y)
                        cx = pt.X
                        cy = pt.Y
                    End If
                    Dim factor As Double = If(direction = emMapMoveDirection.MapZoom_In, 0.5, 2.0)
                    w *= factor
                    h *= factor
            End Select
            Dim env As IEnvelope = New EnvelopeClass
            env.PutCoords(cx - w / 2, cy - h / 2, cx + w / 2, cy + h / 2)
            ax.Extent = env
            ax.ActiveView.Refresh()
        End Sub
    End Class
End Namespace
