' Stand-in for the ArcObjects engine (ESRI.ArcGIS.Geodatabase, ESRI.ArcGIS.DataSourcesGDB): a
' workspace is one SQLite database. Not ESRI's code; see README.md.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geodatabase
    Public Interface IWorkspace
        ReadOnly Property PathName() As String
        ReadOnly Property Datasets(ByVal datasetType As esriDatasetType) As IEnumDataset
        Sub ExecuteSQL(ByVal sqlStmt As String)
    End Interface

    Public Enum esriDatasetType
        esriDTFeatureClass = 5
    End Enum

    Public Interface IEnumDataset
        Function [Next]() As IDataset
    End Interface

    Public Interface IDataset
        ReadOnly Property Name() As String
        ReadOnly Property Workspace() As IWorkspace
    End Interface

    Public Interface IWorkspaceEdit
        Sub StartEditing(ByVal withUndoRedo As Boolean)
        Sub StopEditing(ByVal saveEdits As Boolean)
        Function IsBeingEdited() As Boolean
        Sub StartEditOperation()
        Sub StopEditOperation()
        Sub AbortEditOperation()
    End Interface

    Public Interface IWorkspaceEdit2
        Inherits IWorkspaceEdit
        ReadOnly Property IsInEditOperation() As Boolean
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenTable(ByVal name As String) As ITable
        Function OpenFeatureClass(ByVal name As String) As IFeatureClass
    End Interface

    Public Interface IWorkspaceFactory
        Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace
        Function Open(ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace
    End Interface

    Public Interface IQueryFilter
        Property WhereClause() As String
    End Interface

    Public Interface ITable
        Function Search(ByVal queryFilter As IQueryFilter, ByVal recycling As Boolean) As ICursor
    End Interface

    Public Interface ICursor
        Function FindField(ByVal name As String) As Integer
        Function NextRow() As IRow
    End Interface

    Public Interface IRow
        ReadOnly Property OID() As Integer
        ''' <summary>
        ''' Value is read-only in this stub, unlike ArcObjects, where IRow.Value can also be set to
        ''' change a field.
        ''' </summary>
        ReadOnly Property Value(ByVal index As Integer) As Object
        Sub Delete()
    End Interface

    Public Interface IFeature
        Inherits IRow
        ''' <summary>
        ''' Shape is read-only in this stub, unlike ArcObjects, where IFeature.Shape can also be
        ''' set.
        ''' </summary>
        ReadOnly Property Shape() As IGeometry
    End Interface

    Public Interface IFeatureClass
        Function Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Interface IEnumFeature
        Function [Next]() As IFeature
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property SpatialReference() As ISpatialReference
    End Interface
End Namespace
