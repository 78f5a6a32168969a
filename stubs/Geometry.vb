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

        Public Property X() As Double Implements IPoint.X
        Public Property Y() As Double Implements IPoint.Y
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
        ''' <summary>Same reference, or Nothing on either side: only the reference is set.</summary>
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IPoint.Project
            ' Only references with codes 4610 or 2370 to 2390 can be projected between in this
            ' stub, because WktOf throws ArgumentException for any other code; ArcObjects projects
            ' between any of the spatial references it supports.
            If SpatialReference IsNot Nothing AndAlso newReferenceSystem IsNot Nothing AndAlso
                    SpatialReference.FactoryCode <> newReferenceSystem.FactoryCode Then
                Dim xy As Double() = SpatialReferenceEnvironmentClass.Transform(SpatialReference.FactoryCode,
                    newReferenceSystem.FactoryCode, X, Y)
                X = xy(0)
                Y = xy(1)
            End If
            SpatialReference = newReferenceSystem
        End Sub
    End Class

    Public Class EnvelopeClass
        Implements IEnvelope

        Public Property XMin() As Double Implements IEnvelope.XMin
        Public Property YMin() As Double Implements IEnvelope.YMin
        Public Property XMax() As Double Implements IEnvelope.XMax
        Public Property YMax() As Double Implements IEnvelope.YMax
        Public ReadOnly Property Width() As Double Implements IEnvelope.Width
            Get
                Return XMax - XMin
            End Get
        End Property
        Public ReadOnly Property Height() As Double Implements IEnvelope.Height
            Get
                Return YMax - YMin
            End Get
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
        Public Sub PutCoords(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double) Implements IEnvelope.PutCoords
            Me.XMin = xMin
            Me.YMin = yMin
            Me.XMax = xMax
            Me.YMax = yMax
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geometry
    ''' <summary>Makes the Xian 1980 references by factory code: 4610 (geographic) and 2370 + k, the
    ''' 3-degree Gauss-Kruger zone with central meridian 75 + 3k degrees east (k = 0..20).</summary>
    Public Class SpatialReferenceEnvironmentClass
        Friend Const GcsCode As Integer = 4610
        Friend Const FirstGkCode As Integer = 2370
        Friend Const LastGkCode As Integer = 2390
        Private Const GcsWkt As String = "GEOGCS[""GCS_Xian_1980"",DATUM[""D_Xian_1980"",SPHEROID[""IAG_1975"",6378140,298.257]]," &
            "PRIMEM[""Greenwich"",0],UNIT[""Degree"",0.0174532925199433]]"
        Private Shared ReadOnly s_transforms As New Dictionary(Of String, ProjNet.CoordinateSystems.Transformations.MathTransform)

        Public Function CreateGeographicCoordinateSystem(ByVal code As Integer) As IGeographicCoordinateSystem
            ' Only code 4610, Xian 1980, is made here and any other code throws ArgumentException,
            ' whereas ArcObjects builds its many predefined geographic systems by factory code,
            ' such as WGS 1984 (4326).
            If code <> GcsCode Then Throw New ArgumentException("Unknown geographic coordinate system code " & code, "code")
            Return New GeographicCoordinateSystemClass()
        End Function

        Public Function CreateProjectedCoordinateSystem(ByVal code As Integer) As IProjectedCoordinateSystem
            ' Only the 21 Xian 1980 3-degree Gauss-Kruger zones, codes 2370 to 2390, are made
            ' here; ArcObjects also makes its other predefined projected systems by factory code,
            ' such as the UTM zones, which this stub rejects with ArgumentException.
            If code < FirstGkCode OrElse code > LastGkCode Then
                Throw New ArgumentException("Unknown projected coordinate system code " & code, "code")
            End If
            Return New ProjectedCoordinateSystemClass(code)
        End Function

        Friend Shared Function CentralMeridianOf(ByVal code As Integer) As Integer
            Return 75 + 3 * (code - FirstGkCode)
        End Function

        ''' <summary>Well-known text of a code that this factory makes; ArgumentException otherwise.</summary>
        Friend Shared Function WktOf(ByVal code As Integer) As String
            If code = GcsCode Then Return GcsWkt
            If code < FirstGkCode OrElse code > LastGkCode Then
                Throw New ArgumentException("Unknown spatial reference code " & code, "code")
            End If
            Return String.Format("PROJCS[""Xian_1980_3_Degree_GK_CM_{0}E"",{1},PROJECTION[""Transverse_Mercator""]," &
                "PARAMETER[""false_easting"",500000],PARAMETER[""false_northing"",0],PARAMETER[""central_meridian"",{0}]," &
                "PARAMETER[""scale_factor"",1],PARAMETER[""latitude_of_origin"",0],UNIT[""Meter"",1]]", CentralMeridianOf(code), GcsWkt)
        End Function

        ''' <summary>X/Y from one reference to another, by factory code; the maths is ProjNET's.</summary>
        Friend Shared Function Transform(ByVal fromCode As Integer, ByVal toCode As Integer, ByVal x As Double, ByVal y As Double) As Double()
            Dim key As String = fromCode & ">" & toCode
            Dim mt As ProjNet.CoordinateSystems.Transformations.MathTransform = Nothing
            SyncLock s_transforms
                If Not s_transforms.TryGetValue(key, mt) Then
                    Dim csf As New ProjNet.CoordinateSystems.CoordinateSystemFactory()
                    Dim ctf As New ProjNet.CoordinateSystems.Transformations.CoordinateTransformationFactory()
                    mt = ctf.CreateFromCoordinateSystems(csf.CreateFromWkt(WktOf(fromCode)), csf.CreateFromWkt(WktOf(toCode))).MathTransform
                    s_transforms(key) = mt
                End If
            End SyncLock
            Return mt.Transform(New Double() {x, y})
        End Function
    End Class

    ''' <summary>GCS Xian 1980 (code 4610): IAG 1975 ellipsoid, degrees.</summary>
    Public Class GeographicCoordinateSystemClass
        Implements IGeographicCoordinateSystem, ESRI.ArcGIS.esriSystem.IClone

        Friend Sub New()
        End Sub

        Public ReadOnly Property Name() As String Implements ISpatialReference.Name
            Get
                Return "GCS_Xian_1980"
            End Get
        End Property
        Public ReadOnly Property FactoryCode() As Integer Implements ISpatialReference.FactoryCode
            Get
                Return SpatialReferenceEnvironmentClass.GcsCode
            End Get
        End Property
        Public Function Clone() As ESRI.ArcGIS.esriSystem.IClone Implements ESRI.ArcGIS.esriSystem.IClone.Clone
            Return New GeographicCoordinateSystemClass()
        End Function
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is GeographicCoordinateSystemClass
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return FactoryCode
        End Function
    End Class

    ''' <summary>A Xian 1980 3-degree Gauss-Kruger zone: Transverse Mercator, scale 1, latitude of
    ''' origin 0, false easting 500000 m, false northing 0.</summary>
    Public Class ProjectedCoordinateSystemClass
        Implements IProjectedCoordinateSystem, ESRI.ArcGIS.esriSystem.IClone
        Private ReadOnly m_code As Integer

        Friend Sub New(ByVal code As Integer)
            m_code = code
        End Sub

        Public ReadOnly Property Name() As String Implements ISpatialReference.Name
            Get
                Return "Xian_1980_3_Degree_GK_CM_" & SpatialReferenceEnvironmentClass.CentralMeridianOf(m_code) & "E"
            End Get
        End Property
        Public ReadOnly Property FactoryCode() As Integer Implements ISpatialReference.FactoryCode
            Get
                Return m_code
            End Get
        End Property
        ''' <summary>Degrees when inDegrees, else radians.</summary>
        Public ReadOnly Property CentralMeridian(ByVal inDegrees As Boolean) As Double Implements IProjectedCoordinateSystem.CentralMeridian
            Get
                Dim cm As Double = SpatialReferenceEnvironmentClass.CentralMeridianOf(m_code)
                Return If(inDegrees, cm, cm * Math.PI / 180.0)
            End Get
        End Property
        Public ReadOnly Property FalseEasting() As Double Implements IProjectedCoordinateSystem.FalseEasting
            Get
                Return 500000.0
            End Get
        End Property
        Public ReadOnly Property GeographicCoordinateSystem() As IGeographicCoordinateSystem Implements IProjectedCoordinateSystem.GeographicCoordinateSystem
            Get
                Return New GeographicCoordinateSystemClass()
            End Get
        End Property
        Public Function Clone() As ESRI.ArcGIS.esriSystem.IClone Implements ESRI.ArcGIS.esriSystem.IClone.Clone
            Return New ProjectedCoordinateSystemClass(m_code)
        End Function
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As ProjectedCoordinateSystemClass = TryCast(obj, ProjectedCoordinateSystemClass)
            Return other IsNot Nothing AndAlso other.m_code = m_code
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return m_code
        End Function
    End Class
End Namespace
