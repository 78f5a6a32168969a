' Saves and restores the map extent as one row of the DM_DIC table in the shared workspace. The
' row is identified by LX 2001 and DM "BND", and its MC column holds the extent as four
' comma-separated whole numbers. saveWindow checks with a cursor whether that row exists, then
' runs either an UPDATE or an INSERT through ExecuteSQL. restoreWindow reads the row through
' readDictionary and turns it back into an envelope in the map's spatial reference. Both do
' nothing when no workspace is open.
Imports MelreRia.LMS.Survey.CommBase.CommMod
Imports MelreRia.LMS.Survey.CommBase.XmlParser

Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Friend Class MapWindowRestore
    Dim map As IMapControl2
    ''' <summary>
    ''' LX and DM together select the single row; the query, the update and the insert all use both
    ''' values.
    ''' </summary>
    Const LX As Integer = 2001
    Const DM As String = "BND"

    Public Sub New(ByVal mctrl As IMapControl2)
        map = mctrl
    End Sub
    Public Sub restoreWindow()
        If m_pWorkSpace Is Nothing Then Return

        Dim str As String
        Dim hash As Hashtable = readDictionary(LX)
        ' The returned table is keyed by DM value, so a missing row gives Nothing here.
        str = hash.Item(DM)
        ' With no extent saved yet, the extent is left unchanged.
        If str Is Nothing Then Return
        map.ActiveView.Extent = decodeEnvelope(str)
        map.ActiveView.Refresh()
    End Sub
    Public Sub saveWindow()
        If m_pWorkSpace Is Nothing Then
            lms_log("<MapWindowRestore.saveWindow>m_pWorkspace is Nothing</>")
            Return
        End If
        Dim str As String
        str = encodeEnvelope(map.ActiveView.Extent)

        lms_log("<MapWindowRestore.saveWindow>str</>")

        '查找数据存在否
        Dim tbl As ITable = getTable()
        ' A recycling cursor is enough because only the first row is checked, to tell whether the
        ' record exists.
        Dim cur As ICursor = tbl.Search(getQuery, True)
        Dim exists As Boolean
        Try
            Dim row As IRow = cur.NextRow
            exists = row IsNot Nothing
        Finally
            ' The COM cursor is released at once, so the underlying cursor is freed before
            ' ExecuteSQL runs on the same workspace.
            If cur IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(cur) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(cur)
        End Try
        Dim sql As String = ""
        If exists Then
            '更新
            sql = String.Format("update DM_DIC set MC = '{0}' where {1}", str, getWhereClause())

        Else
            '插入记录
            sql = String.Format("insert into DM_DIC(LX,DM,MC) VALUES({0},'{1}','{2}')", LX, DM, str)
        End If

        m_pWorkSpace.ExecuteSQL(sql)
    End Sub
    Private Function encodeEnvelope(ByVal env As IEnvelope) As String
        ' The "0" format rounds each value to a whole number; XMin 100.4, YMin 200.6, XMax 300.2
        ' and YMax 400.9 are stored as "100,201,300,401", so a restored extent can differ slightly
        ' from the saved one.
        Dim str As String = "{0:0},{1:0},{2:0},{3:0}"
        Return String.Format(str, env.XMin, env.YMin, env.XMax, env.YMax)
    End Function
    Private Function decodeEnvelope(ByVal str As String) As IEnvelope
        Dim coords() As String
        coords = str.Split(","c)
        ' A value with fewer than four parts throws here, and restoreWindow's caller swallows that
        ' exception.
        Dim minx As Double = Double.Parse(coords(0))
        Dim miny As Double = Double.Parse(coords(1))
        Dim maxx As Double = Double.Parse(coords(2))
        Dim maxy As Double = Double.Parse(coords(3))
        Dim env As IEnvelope = New EnvelopeClass
        ' The stored text carries no spatial reference, so the map's current one is assumed.
        env.SpatialReference = map.SpatialReference
        env.PutCoords(minx, miny, maxx, maxy)
        Return env
    End Function
    Private Function getTable() As ITable
        Dim featWS As IFeatureWorkspace = DirectCast(m_pWorkSpace, IFeatureWorkspace)
        Dim pTable As ITable = featWS.OpenTable("DM_DIC")
        Return pTable
    End Function
    Private Function getQuery() As IQueryFilter
        Dim qu As IQueryFilter = New QueryFilterClass
        qu.WhereClause = getWhereClause()
        Return qu
    End Function
    Private Function getWhereClause() As String
        ' The spaces on both sides let this text be placed straight after "where" in the query
        ' filter and in the UPDATE statement.
        Return String.Format(" lx = {0} and dm = '{1}' ", LX, DM)
    End Function
End Class
