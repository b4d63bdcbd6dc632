Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState
Imports System.Xml
Imports braviRen

''' <summary>
''' Plays the host's part for a test: copies the instance folder that ships with braviRen to a new
''' temporary folder, points its settings at the test databases (metadata database from
''' MetadataDatabase, source database by default BRAVIREN_SRC_NAME, else braviren_src_test), sets
''' ahUtility.InstancePhysicalPath to the copy and gives the thread an HttpContext whose
''' application path is the copy, with a session and application state.
''' </summary>
Public Class TestInstance

    Public ReadOnly Path As String
    ''' <summary>The name of this instance's metadata database.</summary>
    Public ReadOnly MetaName As String
    ''' <summary>The name of the report source database (connection 1).</summary>
    Public ReadOnly SourceName As String
    Public Property CustomersID As Integer
    Public Property OrdersID As Integer
    ''' <summary>Column IDs of the registered source tables by "Table.Column".</summary>
    Public ReadOnly ColumnIDs As New Dictionary(Of String, Integer)

    ''' <summary>The source databases made in this run.</summary>
    Private Shared ReadOnly ourSources As New List(Of String)

    ''' <summary>
    ''' A fresh instance copy and metadata database; the source database is made once per run.
    ''' With bRegisterSource the source tables are registered in the metadata as the admin tool
    ''' does it (ahMetadata.InsertObject/InsertColumn).
    ''' </summary>
    Public Sub New(Optional ByVal bRegisterSource As Boolean = True, Optional ByVal sMetaName As String = Nothing, Optional ByVal sSourceName As String = Nothing)
        MetaName = If(sMetaName, MetadataDatabase.Name)
        SourceName = If(sSourceName, MetadataDatabase.Setting("BRAVIREN_SRC_NAME", "braviren_src_test"))
        ' The databases are made before the request exists: the MySQL client reads its
        ' configuration once, and outside a web host it must not look for a web.config.
        HttpContext.Current = Nothing
        MetadataDatabase.Create(MetaName)
        If Not ourSources.Contains(SourceName) Then
            MetadataDatabase.Create(SourceName, "SourceDatabase_MySQL.sql")
            ourSources.Add(SourceName)
        End If
        If bRegisterSource Then RegisterSource()
        Path = IO.Path.Combine(IO.Path.GetTempPath(), "braviren_" & Guid.NewGuid().ToString("N"))
        CopyFolder(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "instance"), Path)
        PointSettingsAtTestDatabases()
        ahUtility.InstancePhysicalPath = Path
        NewHttpContext()
    End Sub

    Private Shared Sub CopyFolder(ByVal sFrom As String, ByVal sTo As String)
        Directory.CreateDirectory(sTo)
        For Each sFile As String In Directory.GetFiles(sFrom)
            File.Copy(sFile, IO.Path.Combine(sTo, IO.Path.GetFileName(sFile)))
        Next
        For Each sDir As String In Directory.GetDirectories(sFrom)
            CopyFolder(sDir, IO.Path.Combine(sTo, IO.Path.GetFileName(sDir)))
        Next
    End Sub

    Public ReadOnly Property SettingsFile As String
        Get
            Return IO.Path.Combine(Path, "_Definitions", "_Settings.cyrefen")
        End Get
    End Property

    Private Sub PointSettingsAtTestDatabases()
        Dim xml As New XmlDocument
        xml.Load(SettingsFile)
        For Each sID As String In New String() {"ahMetadata", "1"}
            Dim con As XmlElement = xml.SelectSingleNode("//Connection[@ID='" & sID & "']")
            con.SetAttribute("MySqlServer", MetadataDatabase.Setting("BRAVIREN_DB_HOST", "localhost"))
            con.SetAttribute("MySqlUser", MetadataDatabase.Setting("BRAVIREN_DB_USER", "ci"))
            con.SetAttribute("MySqlPassword", MetadataDatabase.Setting("BRAVIREN_DB_PASSWORD", "ci"))
            con.SetAttribute("MySqlDatabase", If(sID = "1", SourceName, MetaName))
        Next
        xml.Save(SettingsFile)
    End Sub

    ''' <summary>
    ''' A new request of a new session on the instance, as the web host would give the code.
    ''' </summary>
    Public Sub NewHttpContext()
        Dim sAppPath As String = Path & IO.Path.DirectorySeparatorChar
        AppDomain.CurrentDomain.SetData(".appPath", sAppPath)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim ctx As New HttpContext(New HostRequest(sAppPath))
        Dim session As New HttpSessionStateContainer(Guid.NewGuid().ToString("N"), New SessionStateItemCollection, New HttpStaticObjectsCollection,
                                                     20, True, HttpCookieMode.UseUri, SessionStateMode.InProc, False)
        SessionStateUtility.AddHttpSessionStateToContext(ctx, session)
        HttpContext.Current = ctx
        ctx.Application("rdInputValueDelimiter") = ","
    End Sub

    ''' <summary>
    ''' A request for the application's root page; virtual paths map into the instance folder, as
    ''' the web host maps them (the configuration system asks for them).
    ''' </summary>
    Private Class HostRequest
        Inherits SimpleWorkerRequest

        Private ReadOnly myAppPath As String

        Public Sub New(ByVal sAppPath As String)
            MyBase.New("/", sAppPath, "default.aspx", "", New StringWriter)
            myAppPath = sAppPath
        End Sub

        Public Overrides Function MapPath(ByVal virtualPath As String) As String
            Return IO.Path.Combine(myAppPath, If(virtualPath, "").TrimStart("/"c).Replace("/"c, IO.Path.DirectorySeparatorChar))
        End Function
    End Class

    ''' <summary>
    ''' Registers the source database (ID 1) and its two tables with their columns.
    ''' </summary>
    Private Sub RegisterSource()
        MetadataDatabase.Execute(MetadataDatabase.Connection(MetaName), "INSERT INTO SourceDatabase (DatabaseID, Description) VALUES (1, 'Sales')")
        Dim md As New ahMetadata(MetadataDatabase.Connection(MetaName))
        CustomersID = AddTable(md, "Customers", {"CustomerID", "Integer"}, {"CompanyName", "VarChar"}, {"Country", "VarChar"}, {"CreditLimit", "Decimal"})
        OrdersID = AddTable(md, "Orders", {"OrderID", "Integer"}, {"CustomerID", "Integer"}, {"OrderDate", "DBDate"}, {"Amount", "Decimal"})
    End Sub

    Private Function AddTable(ByVal md As ahMetadata, ByVal sName As String, ByVal ParamArray columns As String()()) As Integer
        Dim doc As New XmlDocument
        Dim obj As XmlElement = doc.CreateElement("Object")
        obj.SetAttribute("ObjectName", sName)
        obj.SetAttribute("ObjectType", "U")
        obj.SetAttribute("DatabaseID", "1")
        Dim sMessage As String = ""
        Dim nObjectID As Integer = md.InsertObject(obj, sMessage, True)
        For Each c As String() In columns
            Dim col As XmlElement = doc.CreateElement("Column")
            col.SetAttribute("ObjectID", nObjectID.ToString)
            col.SetAttribute("ColumnName", c(0))
            col.SetAttribute("DataType", c(1))
            ColumnIDs(sName & "." & c(0)) = md.InsertColumn(col, sMessage)
        Next
        Return nObjectID
    End Function

    ''' <summary>
    ''' The metadata context as the host builds it (DatabaseContext.Init for the Admin user).
    ''' </summary>
    Public Function Context() As DatabaseContext
        Dim ctx As New DatabaseContext
        ctx.Init()
        Return ctx
    End Function

    ''' <summary>The key of a registered column in a report's data structure ("ObjectID.ColumnID").</summary>
    Public Function ColumnKey(ByVal sTableColumn As String) As String
        Dim sTable As String = sTableColumn.Split("."c)(0)
        Return If(sTable = "Orders", OrdersID, CustomersID).ToString & "." & ColumnIDs(sTableColumn).ToString
    End Function

    Public Function FilePath(ByVal ParamArray parts As String()) As String
        Return IO.Path.Combine(Path, IO.Path.Combine(parts))
    End Function

End Class
