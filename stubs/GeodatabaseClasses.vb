' Stand-in for the ArcObjects engine (ESRI.ArcGIS.Geodatabase, ESRI.ArcGIS.DataSourcesGDB): the
' classes behind the interfaces of Geodatabase.vb. Not ESRI's code; see README.md.
'
' A workspace is ONE SQLite database, opened through Mono.Data.Sqlite:
' - Access (.mdb): the .mdb file IS the SQLite file.
' - File GDB: the folder holds the SQLite file under the fixed name "gdb.sqlite".
' - SDE: the property "DATABASE" of the connection properties names the SQLite file.
' The stand-in's own layout in that database:
' - GDB_FEATURECLASSES(NAME TEXT PRIMARY KEY, SRCODE INTEGER) lists the point feature
'   classes, SRCODE being the factory code of their spatial reference (SpatialReferenceEnvironmentClass).
' - Each feature class is a table (OBJECTID INTEGER PRIMARY KEY, SHAPE_X REAL, SHAPE_Y REAL, ...attributes).
' - Any other table is a plain table (e.g. DM_DIC).
' An edit session is one transaction on the workspace's connection: StopEditing(True) commits it,
' StopEditing(False) rolls it back. An edit operation is a savepoint inside it.
Imports System.IO
Imports Mono.Data.Sqlite
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesGDB
    ''' <summary>Opens an .mdb path: that file is the SQLite database.</summary>
    Public Class AccessWorkspaceFactoryClass
        Implements IWorkspaceFactory

        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Return New SqliteWorkspace(fileName, fileName)
        End Function
        Public Function Open(ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Throw New NotSupportedException("AccessWorkspaceFactory opens a file: use OpenFromFile.")
        End Function
    End Class

    ''' <summary>Opens a File GDB folder: the folder holds the SQLite database as "gdb.sqlite".</summary>
    Public Class FileGDBWorkspaceFactoryClass
        Implements IWorkspaceFactory
        Public Const DatabaseFileName As String = "gdb.sqlite"

        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            If Not Directory.Exists(SqliteWorkspace.NativePath(fileName)) Then
                Throw New DirectoryNotFoundException("File geodatabase folder not found: " & fileName)
            End If
            Return New SqliteWorkspace(fileName, Path.Combine(SqliteWorkspace.NativePath(fileName), DatabaseFileName))
        End Function
        Public Function Open(ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Throw New NotSupportedException("FileGDBWorkspaceFactory opens a folder: use OpenFromFile.")
        End Function
    End Class

    ''' <summary>Opens the SQLite database named by the connection property "DATABASE".</summary>
    Public Class SdeWorkspaceFactoryClass
        Implements IWorkspaceFactory

        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Throw New NotSupportedException("SdeWorkspaceFactory takes connection properties: use Open.")
        End Function
        Public Function Open(ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Dim db As Object = If(connectionProperties Is Nothing, Nothing, connectionProperties.GetProperty("DATABASE"))
            If db Is Nothing OrElse CStr(db) = "" Then
                Throw New ArgumentException("The connection properties name no DATABASE.")
            End If
            Return New SqliteWorkspace(CStr(db), CStr(db))
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    ''' <summary>Where clause of a search; empty or Nothing reads every row.</summary>
    Public Class QueryFilterClass
        Implements IQueryFilter
        Public Property WhereClause() As String = "" Implements IQueryFilter.WhereClause
    End Class

    ''' <summary>One SQLite database with one open connection (see the top of this file).</summary>
    Public Class SqliteWorkspace
        Implements IWorkspace, IWorkspaceEdit2, IFeatureWorkspace
        Private ReadOnly m_pathName As String
        Private m_conn As SqliteConnection
        Private m_tx As SqliteTransaction
        Private m_inOperation As Boolean

        ''' <summary>Opens the existing file dbFile; pathName is what PathName gives back.</summary>
        Friend Sub New(ByVal pathName As String, ByVal dbFile As String)
            m_pathName = pathName
            Dim file As String = NativePath(dbFile)
            If Not System.IO.File.Exists(file) Then
                Throw New FileNotFoundException("Database file not found: " & dbFile, dbFile)
            End If
            m_conn = New SqliteConnection("Data Source=" & file)
            m_conn.Open()
        End Sub

        ''' <summary>Windows separators turned into this system's (native SQLite doesn't see MONO_IOMAP).</summary>
        Friend Shared Function NativePath(ByVal p As String) As String
            If Path.DirectorySeparatorChar = "/"c Then Return p.Replace("\"c, "/"c)
            Return p
        End Function

        Friend Shared Function Quote(ByVal name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        ''' <summary>A command on the connection, inside the edit transaction while editing.</summary>
        Friend Function NewCommand(ByVal sql As String, ByVal ParamArray namesAndValues() As Object) As SqliteCommand
            If m_conn Is Nothing Then Throw New ObjectDisposedException("SqliteWorkspace", "The workspace is closed.")
            Dim cmd As SqliteCommand = m_conn.CreateCommand()
            cmd.CommandText = sql
            cmd.Transaction = m_tx
            For i As Integer = 0 To namesAndValues.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(namesAndValues(i)), namesAndValues(i + 1))
            Next
            Return cmd
        End Function

        ''' <summary>Reads the whole result into memory and closes the reader.</summary>
        Friend Function Query(ByVal sql As String, ByVal ParamArray namesAndValues() As Object) As RowSet
            Dim result As New RowSet()
            Using cmd As SqliteCommand = NewCommand(sql, namesAndValues)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    For i As Integer = 0 To reader.FieldCount - 1
                        result.Fields.Add(reader.GetName(i))
                    Next
                    While reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        result.Rows.Add(values)
                    End While
                End Using
            End Using
            Return result
        End Function

        Public ReadOnly Property PathName() As String Implements IWorkspace.PathName
            Get
                Return m_pathName
            End Get
        End Property

        ''' <summary>The feature classes (the only dataset type asked for).</summary>
        Public ReadOnly Property Datasets(ByVal datasetType As esriDatasetType) As IEnumDataset Implements IWorkspace.Datasets
            Get
                Dim list As New List(Of IDataset)
                If HasTable("GDB_FEATURECLASSES") Then
                    For Each r As Object() In Query("SELECT NAME FROM GDB_FEATURECLASSES ORDER BY NAME").Rows
                        list.Add(OpenFeatureClass(CStr(r(0))))
                    Next
                End If
                Return New EnumDatasetClass(list)
            End Get
        End Property

        ''' <summary>Runs the statement as it is.</summary>
        Public Sub ExecuteSQL(ByVal sqlStmt As String) Implements IWorkspace.ExecuteSQL
            Using cmd As SqliteCommand = NewCommand(sqlStmt)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Private Function HasTable(ByVal name As String) As Boolean
            Return Query("SELECT name FROM sqlite_master WHERE type = 'table' AND name = @n COLLATE NOCASE", "@n", name).Rows.Count > 0
        End Function

        ''' <summary>A table or feature class by name (a feature class opens as one); unknown names throw.</summary>
        Public Function OpenTable(ByVal name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Dim found As RowSet = Query("SELECT name FROM sqlite_master WHERE type = 'table' AND name = @n COLLATE NOCASE", "@n", name)
            If found.Rows.Count = 0 Then Throw New ArgumentException("Table not found: " & name, "name")
            If IsFeatureClass(CStr(found.Rows(0)(0))) Then Return OpenFeatureClass(name)
            Return New TableClass(Me, CStr(found.Rows(0)(0)))
        End Function

        Private Function IsFeatureClass(ByVal name As String) As Boolean
            Return HasTable("GDB_FEATURECLASSES") AndAlso
                Query("SELECT NAME FROM GDB_FEATURECLASSES WHERE NAME = @n COLLATE NOCASE", "@n", name).Rows.Count > 0
        End Function

        ''' <summary>A point feature class listed in GDB_FEATURECLASSES; unknown names throw.</summary>
        Public Function OpenFeatureClass(ByVal name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim found As RowSet = Nothing
            If HasTable("GDB_FEATURECLASSES") Then
                found = Query("SELECT NAME, SRCODE FROM GDB_FEATURECLASSES WHERE NAME = @n COLLATE NOCASE", "@n", name)
            End If
            If found Is Nothing OrElse found.Rows.Count = 0 OrElse Not HasTable(CStr(found.Rows(0)(0))) Then
                Throw New ArgumentException("Feature class not found: " & name, "name")
            End If
            Dim r As Object() = found.Rows(0)
            Dim sr As ISpatialReference = Nothing
            If Not IsDBNull(r(1)) Then
                Dim code As Integer = CInt(r(1))
                Dim env As New SpatialReferenceEnvironmentClass()
                sr = If(code = SpatialReferenceEnvironmentClass.GcsCode, CType(env.CreateGeographicCoordinateSystem(code), ISpatialReference),
                        env.CreateProjectedCoordinateSystem(code))
            End If
            Return New FeatureClassClass(Me, CStr(r(0)), sr)
        End Function

        ''' <summary>Begins the edit transaction; throws while already editing.</summary>
        Public Sub StartEditing(ByVal withUndoRedo As Boolean) Implements IWorkspaceEdit.StartEditing
            If m_tx IsNot Nothing Then Throw New InvalidOperationException("The workspace is already being edited.")
            m_tx = m_conn.BeginTransaction()
        End Sub

        ''' <summary>Commits (saveEdits) or rolls back the edit transaction.</summary>
        Public Sub StopEditing(ByVal saveEdits As Boolean) Implements IWorkspaceEdit.StopEditing
            If m_tx Is Nothing Then Throw New InvalidOperationException("The workspace is not being edited.")
            Dim tx As SqliteTransaction = m_tx
            m_tx = Nothing
            m_inOperation = False
            If saveEdits Then tx.Commit() Else tx.Rollback()
            tx.Dispose()
        End Sub

        Public Function IsBeingEdited() As Boolean Implements IWorkspaceEdit.IsBeingEdited
            Return m_tx IsNot Nothing
        End Function

        ''' <summary>An edit operation is a savepoint in the edit session's transaction.</summary>
        Public Sub StartEditOperation() Implements IWorkspaceEdit.StartEditOperation
            ExecuteSQL("SAVEPOINT edit_operation")
            m_inOperation = True
        End Sub

        Public Sub StopEditOperation() Implements IWorkspaceEdit.StopEditOperation
            ExecuteSQL("RELEASE edit_operation")
            m_inOperation = False
        End Sub

        ''' <summary>Takes back the changes made since StartEditOperation.</summary>
        Public Sub AbortEditOperation() Implements IWorkspaceEdit.AbortEditOperation
            ExecuteSQL("ROLLBACK TO edit_operation")
            StopEditOperation()
        End Sub

        Public ReadOnly Property IsInEditOperation() As Boolean Implements IWorkspaceEdit2.IsInEditOperation
            Get
                Return m_inOperation
            End Get
        End Property
    End Class

    ''' <summary>Field names and rows of a query, read into memory.</summary>
    Friend Class RowSet
        Public ReadOnly Fields As New List(Of String)
        Public ReadOnly Rows As New List(Of Object())

        ''' <summary>Index of a field, ignoring case; -1 when absent.</summary>
        Public Function FindField(ByVal name As String) As Integer
            Return Fields.FindIndex(Function(f) String.Equals(f, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Friend Class EnumDatasetClass
        Implements IEnumDataset
        Private ReadOnly m_items As List(Of IDataset)
        Private m_next As Integer

        Public Sub New(ByVal items As List(Of IDataset))
            m_items = items
        End Sub
        Public Function [Next]() As IDataset Implements IEnumDataset.Next
            If m_next >= m_items.Count Then Return Nothing
            m_next += 1
            Return m_items(m_next - 1)
        End Function
    End Class

    ''' <summary>A plain table of the workspace (name as stored in the database).</summary>
    Public Class TableClass
        Implements ITable, IDataset
        Protected ReadOnly m_ws As SqliteWorkspace
        Protected ReadOnly m_name As String

        Friend Sub New(ByVal ws As SqliteWorkspace, ByVal name As String)
            m_ws = ws
            m_name = name
        End Sub

        Public ReadOnly Property Name() As String Implements IDataset.Name
            Get
                Return m_name
            End Get
        End Property
        Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                Return m_ws
            End Get
        End Property

        ''' <summary>SELECT * of the table, with the filter's where clause as it is when it has one.</summary>
        Friend Function Read(ByVal filter As IQueryFilter) As RowSet
            Dim sql As String = "SELECT * FROM " & SqliteWorkspace.Quote(m_name)
            If filter IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(filter.WhereClause) Then
                sql &= " WHERE " & filter.WhereClause
            End If
            Return m_ws.Query(sql)
        End Function

        Public Function Search(ByVal queryFilter As IQueryFilter, ByVal recycling As Boolean) As ICursor Implements ITable.Search
            Return New CursorClass(Me, Read(queryFilter))
        End Function

        ''' <summary>Deletes the row with that OBJECTID.</summary>
        Friend Sub DeleteRow(ByVal oid As Integer)
            Using cmd = m_ws.NewCommand("DELETE FROM " & SqliteWorkspace.Quote(m_name) & " WHERE OBJECTID = @oid", "@oid", oid)
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class

    ''' <summary>A point feature class: its table plus its spatial reference from GDB_FEATURECLASSES.</summary>
    Public Class FeatureClassClass
        Inherits TableClass
        Implements IFeatureClass, IGeoDataset
        Private ReadOnly m_sr As ISpatialReference

        Friend Sub New(ByVal ws As SqliteWorkspace, ByVal name As String, ByVal sr As ISpatialReference)
            MyBase.New(ws, name)
            m_sr = sr
        End Sub

        Public ReadOnly Property SpatialReference() As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return m_sr
            End Get
        End Property

        ''' <summary>Features whose Shape is a point at SHAPE_X, SHAPE_Y in the class's reference.</summary>
        Public Function SearchFeatures(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return New CursorClass(Me, Read(filter))
        End Function
    End Class

    ''' <summary>Rows read in full when the search ran; features when made for a feature class.</summary>
    Friend Class CursorClass
        Implements ICursor, IFeatureCursor
        Private ReadOnly m_table As TableClass
        Private ReadOnly m_rows As RowSet
        Private m_next As Integer

        Public Sub New(ByVal table As TableClass, ByVal rows As RowSet)
            m_table = table
            m_rows = rows
        End Sub

        Public Function FindField(ByVal name As String) As Integer Implements ICursor.FindField
            Return m_rows.FindField(name)
        End Function

        ''' <summary>The next row; Nothing at the end.</summary>
        Public Function NextRow() As IRow Implements ICursor.NextRow
            If m_next >= m_rows.Rows.Count Then Return Nothing
            m_next += 1
            Return New RowClass(m_table, m_rows, m_rows.Rows(m_next - 1))
        End Function

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return CType(NextRow(), IFeature)
        End Function
    End Class

    ''' <summary>A row (or feature) as read; Value(i) gives DBNull for a NULL.</summary>
    Friend Class RowClass
        Implements IFeature
        Private ReadOnly m_table As TableClass
        Private ReadOnly m_values As Object()
        Private ReadOnly m_oid As Integer = -1
        Private ReadOnly m_shape As IGeometry

        Public Sub New(ByVal table As TableClass, ByVal rows As RowSet, ByVal values As Object())
            m_table = table
            m_values = values
            Dim i As Integer = rows.FindField("OBJECTID")
            If i >= 0 AndAlso Not IsDBNull(values(i)) Then m_oid = CInt(values(i))
            Dim ix As Integer = rows.FindField("SHAPE_X")
            Dim iy As Integer = rows.FindField("SHAPE_Y")
            Dim fc As FeatureClassClass = TryCast(table, FeatureClassClass)
            If fc IsNot Nothing AndAlso ix >= 0 AndAlso iy >= 0 AndAlso
                    Not IsDBNull(values(ix)) AndAlso Not IsDBNull(values(iy)) Then
                Dim pt As New PointClass()
                pt.X = CDbl(values(ix))
                pt.Y = CDbl(values(iy))
                pt.SpatialReference = fc.SpatialReference
                m_shape = pt
            End If
        End Sub

        ''' <summary>OBJECTID of the row; -1 when the table has none.</summary>
        Public ReadOnly Property OID() As Integer Implements IRow.OID
            Get
                Return m_oid
            End Get
        End Property
        Public ReadOnly Property Value(ByVal index As Integer) As Object Implements IRow.Value
            Get
                Return m_values(index)
            End Get
        End Property
        Public ReadOnly Property Shape() As IGeometry Implements IFeature.Shape
            Get
                Return m_shape
            End Get
        End Property

        ''' <summary>Deletes the row by OBJECTID, inside the edit transaction while editing.</summary>
        Public Sub Delete() Implements IRow.Delete
            If m_oid < 0 Then Throw New NotSupportedException("The row has no OBJECTID to delete it by.")
            m_table.DeleteRow(m_oid)
        End Sub
    End Class
End Namespace
