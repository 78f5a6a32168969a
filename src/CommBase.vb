Imports System.Configuration
Imports System.IO
Imports System.Xml
Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports cvshareLib

Namespace Global.MelreRia.LMS.Survey.CommBase

    Public Class XmlParser
        ''' <summary>
        ''' The attribute's value, or defaultValue when the node has no such attribute (comments
        ''' and text nodes have none).
        ''' </summary>
        Public Shared Function readAttribute(ByVal node As XmlNode, ByVal name As String, ByVal defaultValue As String) As String
            If node.Attributes Is Nothing OrElse node.Attributes(name) Is Nothing Then Return defaultValue
            Return node.Attributes(name).Value
        End Function
    End Class

    ''' <summary>
    ''' Base of the program's commands. The caption comes from the XML node's "caption" and every
    ''' attribute of the node is kept in m_hash; there is no art, so Bitmap is 0.
    ''' </summary>
    Public MustInherit Class BaseComm
        Implements ICommand

        Protected m_pHookHelper As IHookHelper = New HookHelperClass
        Protected m_hash As New Hashtable
        Protected m_name As String
        Protected m_caption As String
        Private m_checked As Boolean

        Public Sub New(ByVal name As String, ByVal checked As Boolean)
            m_name = name
            m_caption = name
            m_checked = checked
        End Sub

        Public Sub parseParameters(ByVal node As XmlNode)
            For Each attr As XmlAttribute In node.Attributes
                m_hash(attr.Name) = attr.Value
            Next
            m_caption = XmlParser.readAttribute(node, "caption", m_caption)
        End Sub

        Public Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
            m_pHookHelper.Hook = hook
        End Sub

        Public Overridable Sub OnClick() Implements ICommand.OnClick
        End Sub

        Public Overridable ReadOnly Property Enabled() As Boolean Implements ICommand.Enabled
            Get
                Return True
            End Get
        End Property

        Public Overridable ReadOnly Property Checked() As Boolean Implements ICommand.Checked
            Get
                Return m_checked
            End Get
        End Property

        Public ReadOnly Property Caption() As String Implements ICommand.Caption
            Get
                Return m_caption
            End Get
        End Property

        Public ReadOnly Property Tooltip() As String Implements ICommand.Tooltip
            Get
                Return m_caption
            End Get
        End Property

        Public ReadOnly Property Bitmap() As Integer Implements ICommand.Bitmap
            Get
                Return 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' State shared by the program's modules. The database to open is kept in the program's
    ''' config under "DBType" (Access, FileGDB or SDE) and "DBPath" (relative to the program's
    ''' folder, or absolute).
    ''' </summary>
    Public Module CommMod
        Public m_pWorkSpace As IWorkspace
        Public m_pMapCtl As ESRI.ArcGIS.MapControl.AxMapControl
        Public maxBsm As Integer
        Public G_intUserRight As Integer
        Public G_strUserName As String
        Public m_pMainForm As Form
        Public m_sSysType As String

        ''' <summary>
        ''' Appends a line to lms.log beside the program. The text is formatted only when
        ''' arguments are given, so a message holding braces can be logged as it is.
        ''' </summary>
        Public Sub lms_log(ByVal fmt As String, ByVal ParamArray args() As Object)
            Dim text As String = fmt
            If args.Length > 0 Then text = String.Format(fmt, args)
            File.AppendAllText(Path.Combine(Application.StartupPath, "lms.log"), Now.ToString("yyyy-MM-dd HH:mm:ss ") & text & vbCrLf)
        End Sub

        ''' <summary>The program's config, read afresh from its file (Mono's RefreshSection does not reload it).</summary>
        Private Function openConfig() As Configuration
            Dim map As New ExeConfigurationFileMap
            map.ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
            Return ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None)
        End Function

        Public Sub setDatabase2Config(ByVal dbType As String, ByVal dbPath As String)
            Dim config As Configuration = openConfig()
            Dim settings As KeyValueConfigurationCollection = config.AppSettings.Settings
            settings.Remove("DBType")
            settings.Add("DBType", dbType)
            settings.Remove("DBPath")
            settings.Add("DBPath", dbPath)
            config.Save(ConfigurationSaveMode.Modified)
        End Sub

        ''' <summary>
        ''' Opens the database named in the config into m_pWorkSpace. False when nothing is
        ''' configured or the database can't be opened.
        ''' </summary>
        Public Function Connect_SDE_MDB() As Boolean
            Dim settings As KeyValueConfigurationCollection = openConfig().AppSettings.Settings
            If settings("DBType") Is Nothing OrElse settings("DBPath") Is Nothing Then Return False
            Dim dbType As String = settings("DBType").Value
            Dim dbPath As String = settings("DBPath").Value
            dbPath = Path.Combine(Application.StartupPath, dbPath)
            Try
                Select Case dbType
                    Case "Access"
                        m_pWorkSpace = New AccessWorkspaceFactoryClass().OpenFromFile(dbPath, 0)
                    Case "FileGDB"
                        m_pWorkSpace = New FileGDBWorkspaceFactoryClass().OpenFromFile(dbPath, 0)
                    Case "SDE"
                        Using reader As IReadLmsContent = LmsConnectFile.createReader(dbPath)
                            m_pWorkSpace = New SdeWorkspaceFactoryClass().Open(reader.getPropertySet(), 0)
                        End Using
                    Case Else
                        lms_log("<Connect_SDE_MDB>未知的数据库类型{0}</>", dbType)
                        Return False
                End Select
            Catch ex As Exception
                lms_log("<Connect_SDE_MDB>{0}:{1}</>", dbPath, ex.Message)
                Return False
            End Try
            Return True
        End Function

        ''' <summary>The spatial reference of the workspace's first feature class.</summary>
        Public Function readSR(ByVal ws As IWorkspace) As ISpatialReference
            Dim ds As IDataset = ws.Datasets(esriDatasetType.esriDTFeatureClass).Next
            If ds Is Nothing Then Return Nothing
            Return CType(ds, IGeoDataset).SpatialReference
        End Function

        ''' <summary>DM to MC of the DM_DIC rows of the given LX.</summary>
        Public Function readDictionary(ByVal lx As Integer) As Hashtable
            Dim hash As New Hashtable
            Dim cur As ICursor = CType(m_pWorkSpace, IFeatureWorkspace).OpenTable("DM_DIC").Search(Nothing, False)
            Dim iLX As Integer = cur.FindField("LX")
            Dim iDM As Integer = cur.FindField("DM")
            Dim iMC As Integer = cur.FindField("MC")
            Dim row As IRow = cur.NextRow
            While row IsNot Nothing
                If CInt(row.Value(iLX)) = lx Then hash(CStr(row.Value(iDM))) = CStr(row.Value(iMC))
                row = cur.NextRow
            End While
            Return hash
        End Function

        ''' <summary>Flips m_bSnap in the "LMS" variable store.</summary>
        Public Sub TurnSnap()
            Dim share As IVarShare = New VarShareClass
            share.Open("LMS", 0)
            share.PutVar("m_bSnap", emVarShareValueType.vtypeBool, Not CBool(share.GetVar("m_bSnap")))
        End Sub

        Public Sub InitManageModule(ByVal frm As Form, ByVal sysType As String)
            m_pMainForm = frm
            m_sSysType = sysType
        End Sub
    End Module

    Public Interface IReadLmsContent
        Inherits IDisposable
        Function getDBType() As String
        Function getPropertySet() As IPropertySet
    End Interface

    ''' <summary>
    ''' An .lms connection file: plain text, one KEY=VALUE a line. DBTYPE names the database type;
    ''' the other keys are the connection properties, DATABASE relative to the file's folder.
    ''' </summary>
    Public Class LmsConnectFile
        Implements IReadLmsContent

        Private m_file As String
        Private m_values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Private Sub New(ByVal file As String)
            m_file = file
            For Each line As String In System.IO.File.ReadAllLines(file)
                Dim i As Integer = line.IndexOf("="c)
                If i > 0 Then m_values(line.Substring(0, i).Trim) = line.Substring(i + 1).Trim
            Next
        End Sub

        Public Shared Function createReader(ByVal file As String) As IReadLmsContent
            Return New LmsConnectFile(file)
        End Function

        Public Function getDBType() As String Implements IReadLmsContent.getDBType
            Dim dbType As String = String.Empty
            m_values.TryGetValue("DBTYPE", dbType)
            Return dbType
        End Function

        Public Function getPropertySet() As IPropertySet Implements IReadLmsContent.getPropertySet
            Dim props As IPropertySet = New PropertySetClass
            For Each kv As KeyValuePair(Of String, String) In m_values
                If String.Compare(kv.Key, "DATABASE", True) = 0 Then
                    props.SetProperty(kv.Key, Path.Combine(Path.GetDirectoryName(m_file), kv.Value))
                ElseIf String.Compare(kv.Key, "DBTYPE", True) <> 0 Then
                    props.SetProperty(kv.Key, kv.Value)
                End If
            Next
            Return props
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
