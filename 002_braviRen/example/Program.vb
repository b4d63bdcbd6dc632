Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState
Imports System.Xml
Imports MySql.Data.MySqlClient
Imports braviRen

''' <summary>
''' Sets up a copy of the braviRen instance folder on this machine's MariaDB (a metadata database
''' and a small sales database), registers the sales tables as the admin tool does, builds one
''' report definition for the Customers table and prints its path and the SQL of its data layer.
''' Connection values come from BRAVIREN_DB_HOST, BRAVIREN_DB_USER, BRAVIREN_DB_PASSWORD (default
''' localhost, ci, ci); the databases are BRAVIREN_DB_NAME and BRAVIREN_SRC_NAME (default
''' braviren_example_meta and braviren_example_src).
''' </summary>
Module Program

    Private Function Setting(ByVal sName As String, ByVal sDefault As String) As String
        Dim s As String = Environment.GetEnvironmentVariable(sName)
        Return If(String.IsNullOrEmpty(s), sDefault, s)
    End Function

    Private ReadOnly Host As String = Setting("BRAVIREN_DB_HOST", "localhost")
    Private ReadOnly User As String = Setting("BRAVIREN_DB_USER", "ci")
    Private ReadOnly Password As String = Setting("BRAVIREN_DB_PASSWORD", "ci")
    Private ReadOnly MetaName As String = Setting("BRAVIREN_DB_NAME", "braviren_example_meta")
    Private ReadOnly SourceName As String = Setting("BRAVIREN_SRC_NAME", "braviren_example_src")

    Function Main() As Integer
        Dim sBase As String = AppDomain.CurrentDomain.BaseDirectory
        CreateDatabase(MetaName, Path.Combine(sBase, "ahMetadata_CreateUpdate_MySQL.sql"))
        CreateDatabase(SourceName, Path.Combine(sBase, "SourceDatabase_MySQL.sql"))

        ' The instance: a copy of the folder that ships with braviRen, pointed at the databases.
        Dim sInstance As String = Path.Combine(Path.GetTempPath(), "braviren_example_" & Guid.NewGuid().ToString("N"))
        CopyFolder(Path.Combine(sBase, "instance"), sInstance)
        Dim sSettings As String = Path.Combine(sInstance, "_Definitions", "_Settings.cyrefen")
        Dim settings As New XmlDocument
        settings.Load(sSettings)
        For Each sID As String In New String() {"ahMetadata", "1"}
            Dim con As XmlElement = settings.SelectSingleNode("//Connection[@ID='" & sID & "']")
            con.SetAttribute("MySqlServer", Host)
            con.SetAttribute("MySqlUser", User)
            con.SetAttribute("MySqlPassword", Password)
            con.SetAttribute("MySqlDatabase", If(sID = "1", SourceName, MetaName))
        Next
        settings.Save(sSettings)
        ahUtility.InstancePhysicalPath = sInstance
        StartRequest(sInstance)

        ' The context of the Admin user, and the source tables registered in the metadata.
        Dim ctx As New DatabaseContext
        ctx.Init()
        Dim md As New ahMetadata(ctx.MetadataConnection)
        Dim nCustomers As Integer = AddTable(md, "Customers", "CustomerID:Integer", "CompanyName:VarChar", "Country:VarChar", "CreditLimit:Decimal")
        AddTable(md, "Orders", "OrderID:Integer", "CustomerID:Integer", "OrderDate:DBDate", "Amount:Decimal")

        ' A report with a table of every customer column, saved and built.
        Dim report As New ngReportMetadata(ctx)
        report.DefaultDatabaseConnectionID = CInt(ctx.MainConnection.ID)
        report.LoadDefaultStructure("1")
        report.Name = "Customers"
        Dim sError As String = ""
        report.AddNewContent(ahUtility.ContentType.CT_Table, sError)
        report.AddObject(nCustomers.ToString)
        For Each dr As DataRow In md.GetObjectColumns(nCustomers, False).Rows
            report.AddTableColumn(nCustomers.ToString & "." & dr("ColumnID").ToString)
        Next
        report.Save(1, 1, sInstance, Nothing)
        Call New NewReportBuilder(True, report, ",").Build(md, sInstance, Nothing)

        Dim sDefinition As String = Path.Combine(sInstance, "_Definitions", "_Reports", "ahReport" & report.ID & ".cyrefen")
        Dim definition As New XmlDocument
        definition.Load(sDefinition)
        Console.WriteLine("Definition: " & sDefinition)
        Console.WriteLine("SQL:")
        Console.WriteLine(CType(definition.SelectSingleNode("//DataTable/DataLayer"), XmlElement).GetAttribute("Source"))
        Return 0
    End Function

    Private Sub CreateDatabase(ByVal sName As String, ByVal sScript As String)
        Using con As New MySqlConnection("Server=" & Host & ";User=" & User & ";Password=" & Password & ";")
            con.Open()
            Call New MySqlCommand("DROP DATABASE IF EXISTS `" & sName & "`; CREATE DATABASE `" & sName & "`;", con).ExecuteNonQuery()
            con.ChangeDatabase(sName)
            Call New MySqlScript(con, File.ReadAllText(sScript)).Execute()
        End Using
    End Sub

    Private Sub CopyFolder(ByVal sFrom As String, ByVal sTo As String)
        Directory.CreateDirectory(sTo)
        For Each sFile As String In Directory.GetFiles(sFrom)
            File.Copy(sFile, Path.Combine(sTo, Path.GetFileName(sFile)))
        Next
        For Each sDir As String In Directory.GetDirectories(sFrom)
            CopyFolder(sDir, Path.Combine(sTo, Path.GetFileName(sDir)))
        Next
    End Sub

    ''' <summary>
    ''' The web host's part: a request on the instance folder with a session and application state.
    ''' </summary>
    Private Sub StartRequest(ByVal sInstance As String)
        Dim sAppPath As String = sInstance & Path.DirectorySeparatorChar
        AppDomain.CurrentDomain.SetData(".appPath", sAppPath)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim ctx As New HttpContext(New SimpleWorkerRequest("/", sAppPath, "default.aspx", "", New StringWriter))
        SessionStateUtility.AddHttpSessionStateToContext(ctx, New HttpSessionStateContainer(Guid.NewGuid().ToString("N"), New SessionStateItemCollection,
            New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseUri, SessionStateMode.InProc, False))
        HttpContext.Current = ctx
        ctx.Application("rdInputValueDelimiter") = ","
    End Sub

    Private Function AddTable(ByVal md As ahMetadata, ByVal sName As String, ByVal ParamArray columns As String()) As Integer
        Dim doc As New XmlDocument
        Dim obj As XmlElement = doc.CreateElement("Object")
        obj.SetAttribute("ObjectName", sName)
        obj.SetAttribute("ObjectType", "U")
        obj.SetAttribute("DatabaseID", "1")
        Dim sMessage As String = ""
        Dim nObjectID As Integer = md.InsertObject(obj, sMessage, True)
        For Each sColumn As String In columns
            Dim col As XmlElement = doc.CreateElement("Column")
            col.SetAttribute("ObjectID", nObjectID.ToString)
            col.SetAttribute("ColumnName", sColumn.Split(":"c)(0))
            col.SetAttribute("DataType", sColumn.Split(":"c)(1))
            md.InsertColumn(col, sMessage)
        Next
        Return nObjectID
    End Function

End Module
