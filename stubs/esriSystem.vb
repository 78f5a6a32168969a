' Stand-in for the ArcObjects engine (ESRI.ArcGIS.esriSystem, ESRI.ArcGIS.ADF): only the members
' that the program calls. Not ESRI's code; see README.md.
Namespace ESRI.ArcGIS.esriSystem
    Public Interface IClone
        Function Clone() As IClone
    End Interface

    Public Enum esriUnits
        esriUnknownUnits = 0
        esriMeters = 9
        esriKilometers = 10
        esriDecimalDegrees = 11
    End Enum

    Public Interface IPropertySet
        Sub SetProperty(ByVal name As String, ByVal value As Object)
        Function GetProperty(ByVal name As String) As Object
    End Interface

    ''' <summary>Named values, names compared without case.</summary>
    Public Class PropertySetClass
        Implements IPropertySet
        Private m_values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub SetProperty(ByVal name As String, ByVal value As Object) Implements IPropertySet.SetProperty
            m_values(name) = value
        End Sub

        Public Function GetProperty(ByVal name As String) As Object Implements IPropertySet.GetProperty
            Dim value As Object = Nothing
            m_values.TryGetValue(name, value)
            Return value
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.ADF.COMSupport
    Public Class AOUninitialize
        ''' <summary>The stand-in holds no COM objects, so there is nothing to release.</summary>
        Public Shared Sub Shutdown()
        End Sub
    End Class
End Namespace
