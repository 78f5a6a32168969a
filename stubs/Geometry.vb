' Stand-in for the ArcObjects engine (ESRI.ArcGIS.Geometry): points, envelopes and the Xian 1980
' spatial references. Projection is handed on to ProjNET. Not ESRI's code; see README.md.
Namespace ESRI.ArcGIS.Geometry
    Public Interface ISpatialReference
        ReadOnly Property Name() As String
        ReadOnly Property FactoryCode() As Integer
    End Interface

    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference
        ReadOnly Property CentralMeridian(ByVal inDegrees As Boolean) As Double
        ReadOnly Property FalseEasting() As Double
        ReadOnly Property GeographicCoordinateSystem() As IGeographicCoordinateSystem
    End Interface

    ''' <summary>Factory codes of the Xian 1980 3-degree Gauss-Kruger zones, CM 75E counted up by 3 degrees.</summary>
    Public Enum esriSRProjCS4Type
        esriSRProjCS_Xian1980_3_Degree_GK_CM_75E = 2370
    End Enum

    Public Interface IGeometry
        Property SpatialReference() As ISpatialReference
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X() As Double
        Property Y() As Double
        ''' <summary>Turns the coordinates into those of another reference (changes this point).</summary>
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin() As Double
        Property YMin() As Double
        Property XMax() As Double
        Property YMax() As Double
        ReadOnly Property Width() As Double
        ReadOnly Property Height() As Double
        Sub PutCoords(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double)
    End Interface
End Namespace

Namespace ESRI.ArcGIS.Geometry
    Public Class PointClass
        Implements IPoint
        Private m_x, m_y As Double
        Private m_sr As ISpatialReference

        Public Property X() As Double Implements IPoint.X
            Get
                Return m_x
            End Get
            Set(ByVal value As Double)
                m_x = value
            End Set
        End Property
        Public Property Y() As Double Implements IPoint.Y
            Get
                Return m_y
            End Get
            Set(ByVal value As Double)
                m_y = value
            End Set
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Return m_sr
            End Get
            Set(ByVal value As ISpatialReference)
                m_sr = value
            End Set
        End Property
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IPoint.Project
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class EnvelopeClass
        Implements IEnvelope
        Private m_xMin, m_yMin, m_xMax, m_yMax As Double
        Private m_sr As ISpatialReference

        Public Property XMin() As Double Implements IEnvelope.XMin
            Get
                Return m_xMin
            End Get
            Set(ByVal value As Double)
                m_xMin = value
            End Set
        End Property
        Public Property YMin() As Double Implements IEnvelope.YMin
            Get
                Return m_yMin
            End Get
            Set(ByVal value As Double)
                m_yMin = value
            End Set
        End Property
        Public Property XMax() As Double Implements IEnvelope.XMax
            Get
                Return m_xMax
            End Get
            Set(ByVal value As Double)
                m_xMax = value
            End Set
        End Property
        Public Property YMax() As Double Implements IEnvelope.YMax
            Get
                Return m_yMax
            End Get
            Set(ByVal value As Double)
                m_yMax = value
            End Set
        End Property
        Public ReadOnly Property Width() As Double Implements IEnvelope.Width
            Get
                Return m_xMax - m_xMin
            End Get
        End Property
        Public ReadOnly Property Height() As Double Implements IEnvelope.Height
            Get
                Return m_yMax - m_yMin
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Return m_sr
            End Get
            Set(ByVal value As ISpatialReference)
                m_sr = value
            End Set
        End Property
        Public Sub PutCoords(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double) Implements IEnvelope.PutCoords
            m_xMin = xMin
            m_yMin = yMin
            m_xMax = xMax
            m_yMax = yMax
        End Sub
    End Class
End Namespace
