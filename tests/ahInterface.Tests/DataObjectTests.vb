''' <summary>
''' The metadata of the report source database: tables, views, virtual views, catalogs, role access
''' to them and relationships.
''' </summary>
<Collection("Instance")>
Public Class DataObjectTests

    ''' <summary>
    ''' xUnit hands every test class in the "Instance" collection the same fixture, so all these
    ''' tests share one instance folder and one metadata database. Rows a test leaves behind stay
    ''' visible to later tests, which is why AddTable first removes any table of the same name.
    ''' </summary>
    Private ReadOnly ah As ahInterface
    Private ReadOnly myInstance As Instance

    ''' <summary>
    ''' xUnit builds a new test class object for each test, so each test gets its own ahInterface on
    ''' the shared instance folder.
    ''' </summary>
    Public Sub New(ByVal instance As Instance)
        myInstance = instance
        ah = New ahInterface(instance.Folder)
    End Sub

    ''' <summary>
    ''' Builds a detached Column element, owned by a throwaway XmlDocument, for InsertColumn,
    ''' InsertVirtualViewColumn and InsertCatalogColumn. It links the column to its object through
    ''' ObjectID, and DataType defaults to "Integer" when not given.
    ''' </summary>
    Private Shared Function ColumnElement(ByVal nObjectID As Integer, ByVal sName As String, Optional ByVal sDataType As String = "Integer") As XmlElement
        Dim ele As XmlElement = New XmlDocument().CreateElement("Column")
        ele.SetAttribute("ObjectID", nObjectID.ToString)
        ele.SetAttribute("ColumnName", sName)
        ele.SetAttribute("DataType", sDataType)
        Return ele
    End Function

    ''' <summary>
    ''' Adds a table of the source database as an object with the columns named (replacing an
    ''' object of that name a test left behind); the object ID comes first, then the column IDs.
    ''' </summary>
    Private Function AddTable(ByVal sName As String, ByVal ParamArray sColumns() As String) As Integer()
        Dim sMessage As String = ""
        ' Every object of connection 1 whose name matches exactly is removed. Any message from a
        ' removal is kept in sMessage but never checked.
        For Each dr As DataRow In ah.GetObjects(1).Rows
            If dr("ObjectName").ToString = sName Then ah.RemoveObject(CInt(dr("ObjectID")), sMessage)
        Next
        ' The table is inserted on connection 1 as type "U" with no alias. Its ID is always the
        ' first entry, so AddTable("Orders", "OrderID", "Amount") returns {object, OrderID,
        ' Amount}, and ids(n) is the nth named column.
        Dim ids As New List(Of Integer) From {ah.InsertObject(sName, "", "U", "", 1, "", "", sMessage)}
        ' A failed insert returns a non-positive ID (-1 in the tests below), and the reason in
        ' sMessage becomes the assertion text.
        Assert.True(ids(0) > 0, sMessage)
        For Each sColumn As String In sColumns
            ids.Add(ah.InsertColumn(ColumnElement(ids(0), sColumn), sMessage))
            Assert.True(ids.Last > 0, sMessage)
        Next
        Return ids.ToArray
    End Function

    <Fact>
    Public Sub UtilityChecks()
        ' The group name "default" is expected to count as taken when checked against ID -1, but
        ' unique when checked for GroupID 1. So the row with the given ID is left out of the
        ' comparison.
        Assert.False(ah.IsUnique("GroupName", "default", "GroupID", -1, "UserGroups"))
        Assert.True(ah.IsUnique("GroupName", "default", "GroupID", 1, "UserGroups"))
        ' IsAdHocApp is expected to turn from False to True once the bin folder of the instance
        ' holds both assemblies, copied under the file names rdServer.dll and braviRen.dll.
        Assert.False(ah.IsAdHocApp(myInstance.Folder))
        ' The host deploys the report engine (here its stand-in) and braviRen into the instance.
        Dim sBin As String = IO.Path.Combine(myInstance.Folder, "bin")
        IO.Directory.CreateDirectory(sBin)
        ' The True argument overwrites a copy left by an earlier run of this test on the same
        ' fixture.
        IO.File.Copy(GetType(rdServer.rdEventLogging).Assembly.Location, IO.Path.Combine(sBin, "rdServer.dll"), True)
        IO.File.Copy(GetType(braviRen.ahMetadata).Assembly.Location, IO.Path.Combine(sBin, "braviRen.dll"), True)
        Assert.True(ah.IsAdHocApp(myInstance.Folder))
        Dim sMessage As String = ""
        ' The role is given only "Default" in its fourth list, and its info row is expected to
        ' carry the product type "AH".
        Dim nRoleID As Integer = ah.CreateRole("Designer", "", {}, {}, {}, {"Default"}, sMessage)
        Assert.Equal("AH", ah.GetRoleInfo(nRoleID)("ProductType"))
    End Sub

    <Fact>
    Public Sub DatabaseMetadataIsReadBack()
        Dim ids() As Integer = AddTable("Customers", "CustomerID", "CompanyName")
        ' Connection 1 is the report source database the fixture creates, so it must always be
        ' listed.
        Assert.Contains(ah.GetDatabaseList().Rows.Cast(Of DataRow), Function(dr) CInt(dr("DatabaseID")) = 1)
        Assert.Contains(ah.GetObjects(1).Rows.Cast(Of DataRow), Function(dr) CInt(dr("ObjectID")) = ids(0))
        Assert.Equal("U", ah.GetObjectDetails(ids(0))("Type"))
        ' Columns are expected back in insertion order, which is also what makes ids(2) the
        ' CompanyName column below.
        Assert.Equal({"CustomerID", "CompanyName"}, ah.GetObjectColumns(ids(0)).Rows.Cast(Of DataRow).Select(Function(dr) dr("ColumnName").ToString).ToArray)
        Assert.Equal("CompanyName", ah.GetColumnDetails(ids(2))("ColumnName"))
        ' A table and column that were just added are expected to be used by no report, so both
        ' lists are empty.
        Assert.Empty(ah.GetReportsUsingThisObject(ids(0)).Rows)
        Assert.Empty(ah.GetReportsUsingThisColumn(ids(1)).Rows)
        Assert.True(ah.IsAliasValid("cust", True, 1))
        ' With an empty alias, GetValidAlias builds one from "o" and the object ID. For example,
        ' object 42 gets "o42".
        Assert.Equal("o" & ids(0), ah.GetValidAlias("", True, 1, ids(0)))
    End Sub

    <Fact>
    Public Sub TablesAndTheirColumnsAreAddedChangedAndRemoved()
        Dim sMessage As String = ""
        Dim ids() As Integer = AddTable("Orders", "OrderID", "Amount")
        ' Of the three texts, the test checks that the first lands in Description and the second
        ' in ObjectAlias.
        ah.UpdateObject(ids(0), "Sales orders", "ord", "Every order", sMessage)
        Dim drObject As DataRow = ah.GetObjectDetails(ids(0))
        Assert.Equal("Sales orders", drObject("Description"))
        Assert.Equal("ord", drObject("ObjectAlias"))
        ' The update element names its column only by ColumnID and carries just the fields being
        ' changed.
        Dim col As XmlElement = New XmlDocument().CreateElement("Column")
        col.SetAttribute("ColumnID", ids(2).ToString)
        col.SetAttribute("Description", "Order amount")
        col.SetAttribute("ColumnAlias", "amt")
        ah.UpdateColumn(col, sMessage)
        Assert.Equal("Order amount", ah.GetColumnDetails(ids(2))("Description"))
        Assert.Equal("amt", ah.GetColumnDetails(ids(2))("ColumnAlias"))
        ah.RemoveColumn(ids(2), sMessage)
        ' After Amount is removed, only OrderID is left.
        Assert.Single(ah.GetObjectColumns(ids(0)).Rows)
        ah.RemoveObject(ids(0), sMessage)
        ' A removed object has no details row, so GetObjectDetails returns Nothing.
        Assert.Null(ah.GetObjectDetails(ids(0)))
        ' Only types "U" and "V" are accepted. "P" gives -1 and the fixed message checked next.
        Assert.Equal(-1, ah.InsertObject("Orders", "", "P", "", 1, "", "", sMessage))
        Assert.Equal("Object type should be set to either 'U' or 'V'.", sMessage)
        ' A view object on connection 2 exists only so that RemoveDBConnection(2) can be shown to
        ' take the connection's objects with it.
        Assert.True(ah.InsertObject("Archive", "", "V", "", 2, "", "", sMessage) > 0, sMessage)
        ah.RemoveDBConnection(2, sMessage)
        Assert.Empty(ah.GetObjects(2).Rows)
    End Sub

    <Fact>
    Public Sub RoleAccessToObjectsAndColumns()
        Dim ids() As Integer = AddTable("Customers", "CustomerID", "CompanyName", "Country")
        ' Access of role 1 is derived from its column grants. A new table starts Full. Removing
        ' one column makes it Limited. Removing object access sets every column to None. Granting
        ' one column makes it Limited again. Granting the object restores Full, even for the
        ' column removed earlier.
        Assert.Equal("Full", ah.GetObjectAccess(ids(0), 1))
        ah.RemoveColumnAccess(ids(3), 1)
        Assert.Equal("None", ah.GetColumnAccess(ids(3), 1))
        Assert.Equal("Limited", ah.GetObjectAccess(ids(0), 1))
        ah.RemoveObjectAccess(ids(0), 1)
        Assert.Equal("None", ah.GetObjectAccess(ids(0), 1))
        Assert.Equal("None", ah.GetColumnAccess(ids(1), 1))
        ah.AddColumnAccess(ids(1), 1)
        Assert.Equal("Limited", ah.GetObjectAccess(ids(0), 1))
        ah.AddObjectAccess(ids(0), 1)
        Assert.Equal("Full", ah.GetObjectAccess(ids(0), 1))
        Assert.Equal("Full", ah.GetColumnAccess(ids(3), 1))
    End Sub

    <Fact>
    Public Sub VirtualViewsAreDefinedByASelectOnTheSource()
        Dim sMessage As String = ""
        ' The query relies on the fixture's example source database holding a Customers table with
        ' a Country column.
        Const sQuery As String = "SELECT Country, COUNT(*) AS Customers FROM Customers GROUP BY Country"
        ' Both the test run and the column listing use connection 1. Columns come back in SELECT
        ' order, named by their aliases.
        Assert.True(ah.TestVirtualViewQuery(sQuery, 1, sMessage), sMessage)
        Dim dtColumns As DataTable = ah.GetVirtualViewColumns(sQuery, 1, sMessage)
        Assert.Equal({"Country", "Customers"}, dtColumns.Rows.Cast(Of DataRow).Select(Function(dr) dr("ColumnName").ToString).ToArray)
        Dim nViewID As Integer = ah.InsertVirtualView("CustomersByCountry", "Customers by country", "", 1, "", sQuery, sMessage)
        Assert.True(nViewID > 0, sMessage)
        Dim nColumnID As Integer = ah.InsertVirtualViewColumn(ColumnElement(nViewID, "Customers"), sMessage)
        ' The Definition of a virtual view column is expected to equal the column name given at
        ' insert.
        Assert.Equal("Customers", ah.GetColumnDetails(nColumnID)("Definition"))
        Dim col As XmlElement = ColumnElement(nViewID, "CustomerCount")
        ' Adding ColumnID turns the same element shape into an update of that column, here a
        ' rename to CustomerCount.
        col.SetAttribute("ColumnID", nColumnID.ToString)
        ah.UpdateVirtualViewColumn(col, sMessage)
        Assert.Equal("CustomerCount", ah.GetColumnDetails(nColumnID)("ColumnName"))
        ah.UpdateVirtualView(nViewID, "Countries", "", "", sQuery & " ORDER BY Country", sMessage)
        ' Virtual views are stored with type "VV", apart from the "U" and "V" objects.
        Assert.Equal("VV", ah.GetObjectDetails(nViewID)("Type"))
        Assert.EndsWith("ORDER BY Country", ah.GetObjectDetails(nViewID)("Definition").ToString)
        ' The column is removed before its view, and afterwards the view has no details row.
        ah.RemoveVirtualViewColumn(nColumnID, sMessage)
        ah.RemoveVirtualView(nViewID, sMessage)
        Assert.Null(ah.GetObjectDetails(nViewID))
    End Sub

    <Fact>
    Public Sub AVirtualViewWhoseSqlFailsIsReported()
        Dim sMessage As String = ""
        ' The failing table's name is expected in sMessage, compared ignoring case because
        ' database error texts differ in casing.
        Assert.False(ah.TestVirtualViewQuery("SELECT Nothing FROM NoSuchTable", 1, sMessage))
        Assert.Contains("NoSuchTable", sMessage, StringComparison.OrdinalIgnoreCase)
        ' sMessage is cleared so that the NotEmpty check below proves GetVirtualViewColumns wrote
        ' a message of its own.
        sMessage = ""
        Assert.Null(ah.GetVirtualViewColumns("SELECT Nothing FROM NoSuchTable", 1, sMessage))
        Assert.NotEmpty(sMessage)
        ' An empty SQL text is refused with -1.
        Assert.Equal(-1, ah.InsertVirtualView("Empty", "", "", 1, "", "", sMessage))
    End Sub

    <Fact>
    Public Sub CatalogsJoinObjectsThroughRelationships()
        Dim sMessage As String = ""
        Dim customers() As Integer = AddTable("Customers", "CustomerID", "CompanyName")
        Dim orders() As Integer = AddTable("Orders", "OrderID", "CustomerID")
        ' The arguments are name, main object, join type, joined object, connection, a flag, two
        ' labels, then parallel arrays of main and joined column IDs as strings. Here they pair
        ' customers' CustomerID with orders' CustomerID (orders(2)).
        Dim nRelationID As Integer = ah.InsertRelationship("Customer orders", customers(0), "inner", orders(0), 1, True, "Customer", "Order", {customers(1).ToString}, {orders(2).ToString}, sMessage)
        ' Only orders is expected as related to customers.
        Assert.Equal({orders(0)}, ah.GetObjectsWithRelationships(customers(0)).Rows.Cast(Of DataRow).Select(Function(dr) CInt(dr("ObjectID"))).ToArray)
        ' The child data source key is parentKey_relationID_childObjectID_0, while the root's key
        ' is its own object ID. For example, customers 10, relation 5 and orders 12 give
        ' "10_5_12_0".
        Dim sChildKey As String = customers(0) & "_" & nRelationID & "_" & orders(0) & "_0"
        Dim sDefinition As String = "<DataSource ObjectID=""" & customers(0) & """ ObjectKey=""" & customers(0) & """>" &
            "<DataSource ObjectID=""" & orders(0) & """ ObjectKey=""" & sChildKey & """ RelationID=""" & nRelationID & """ RelationDirection=""0"" /></DataSource>"
        Assert.True(ah.VerifyCatalogDefinition(sDefinition, 1, sMessage), sMessage)
        Dim nCatalogID As Integer = ah.InsertCatalog("CustomerOrders", "Customer orders", 1, "", sDefinition, sMessage)
        Assert.True(nCatalogID > 0, sMessage)
        Dim col As XmlElement = ColumnElement(nCatalogID, "OrderNumber")
        ' A catalog column's Definition names its data source key and underlying column ID, each
        ' inside « » marks: «key».«columnID».
        col.SetAttribute("Definition", "«" & sChildKey & "».«" & orders(1) & "»")
        Dim nColumnID As Integer = ah.InsertCatalogColumn(col, sMessage)
        Assert.True(nColumnID > 0, sMessage)
        ' ObjectKey and UnderlyingColumnID are expected to be read out of that Definition.
        Dim drColumn As DataRow = ah.GetCatalogColumns(nCatalogID).Rows(0)
        Assert.Equal(sChildKey, drColumn("ObjectKey"))
        Assert.Equal(orders(1), CInt(drColumn("UnderlyingColumnID")))
        ah.UpdateCatalog(nCatalogID, "Orders of customers", "", "", sMessage)
        Assert.Equal("Orders of customers", ah.GetObjectDetails(nCatalogID)("Description"))
        ' The column is removed before its catalog.
        ah.RemoveCatalogColumn(nColumnID, sMessage)
        ah.RemoveCatalog(nCatalogID, sMessage)
        Assert.Null(ah.GetObjectDetails(nCatalogID))
    End Sub

    <Fact>
    Public Sub ACatalogDefinitionMustFollowItsRelationships()
        Dim sMessage As String = ""
        Dim customers() As Integer = AddTable("Customers", "CustomerID")
        Dim orders() As Integer = AddTable("Orders", "CustomerID")
        Dim nRelationID As Integer = ah.InsertRelationship("Customer orders", customers(0), "inner", orders(0), 1, False, "", "", {customers(1).ToString}, {orders(1).ToString}, sMessage)
        ' {0} takes the child's ObjectKey and {1} its RelationDirection, so each check below
        ' changes one value at a time.
        Dim sChild As String = "<DataSource ObjectID=""" & orders(0) & """ ObjectKey=""{0}"" RelationID=""" & nRelationID & """ RelationDirection=""{1}"" />"
        Dim sRoot As String = "<DataSource ObjectID=""" & customers(0) & """ ObjectKey=""" & customers(0) & """>{0}</DataSource>"
        ' Direction 1 is refused for this relationship, whatever the key.
        Assert.False(ah.VerifyCatalogDefinition(String.Format(sRoot, String.Format(sChild, "x", 1)), 1, sMessage))
        Assert.StartsWith("Value given for RelationDirection is incorrect", sMessage)
        ' With direction 0 but key "x", the message names the key required, built the same way as
        ' sChildKey in the previous test.
        Assert.False(ah.VerifyCatalogDefinition(String.Format(sRoot, String.Format(sChild, "x", 0)), 1, sMessage))
        Assert.EndsWith("It should be '" & customers(0) & "_" & nRelationID & "_" & orders(0) & "_0'.", sMessage)
        ' A definition without a DataSource element is refused with the fixed message.
        Assert.False(ah.VerifyCatalogDefinition("<Catalog />", 1, sMessage))
        Assert.Equal("DataSource element was not found in the XML Definition.", sMessage)
    End Sub

    <Fact>
    Public Sub RelationshipsJoinColumnPairs()
        Dim sMessage As String = ""
        Dim customers() As Integer = AddTable("Customers", "CustomerID", "Country")
        Dim orders() As Integer = AddTable("Orders", "CustomerID", "OrderID")
        Dim nRelationID As Integer = ah.InsertRelationship("Customer orders", customers(0), "inner", orders(0), 1, True, "Customer", "Order", {customers(1).ToString}, {orders(1).ToString}, sMessage)
        Assert.True(nRelationID > 0, sMessage)
        Assert.Equal("inner", ah.GetRelationshipDetails(nRelationID)("Relation"))
        Assert.Contains(ah.GetRelationships(1).Rows.Cast(Of DataRow), Function(dr) CInt(dr("JoinRelationID")) = nRelationID)
        ' UpdateRelationship replaces the column pairs. Here it becomes two pairs joined "left",
        ' and the next update leaves only the Country pair, so ColumnID1 holds only customers(2).
        ah.UpdateRelationship(nRelationID, "Customer orders by city", customers(0), "left", orders(0), 1, False, "Customer", "Order",
                              {customers(1).ToString, customers(2).ToString}, {orders(1).ToString, orders(2).ToString}, sMessage)
        Assert.Equal("left", ah.GetRelationshipDetails(nRelationID)("Relation"))
        Assert.Equal(2, ah.GetRelationshipColumns(nRelationID).Rows.Count)
        ah.UpdateRelationship(nRelationID, "Customer orders", customers(0), "left", orders(0), 1, False, "", "", {customers(2).ToString}, {orders(2).ToString}, sMessage)
        Assert.Equal({customers(2)}, ah.GetRelationshipColumns(nRelationID).Rows.Cast(Of DataRow).Select(Function(dr) CInt(dr("ColumnID1"))).ToArray)
        ' Removal returns True, and afterwards the details row is Nothing.
        Assert.True(ah.RemoveRelationship(nRelationID, sMessage))
        Assert.Null(ah.GetRelationshipDetails(nRelationID))
    End Sub

    <Fact>
    Public Sub ARelationshipEqualToAnExistingOneIsRefused()
        Dim sMessage As String = ""
        Dim customers() As Integer = AddTable("Customers", "CustomerID", "Country")
        Dim orders() As Integer = AddTable("Orders", "CustomerID", "OrderID")
        Dim sMain() As String = {customers(1).ToString, customers(2).ToString}
        Dim sJoined() As String = {orders(1).ToString, orders(2).ToString}
        ' Two relationships count as equal when they have the same join type and the same set of
        ' column pairs, in either direction. Listing both arrays reversed still gives the same
        ' pairs. Swapping the main and joined sides is refused too. A subset of the pairs and a
        ' different join type are both accepted.
        Assert.True(ah.InsertRelationship("First", customers(0), "inner", orders(0), 1, True, "", "", sMain, sJoined, sMessage) > 0)
        Assert.Equal(-1, ah.InsertRelationship("Again", customers(0), "inner", orders(0), 1, True, "", "", sMain.Reverse.ToArray, sJoined.Reverse.ToArray, sMessage))
        Assert.Equal("A similar relationship already exists.", sMessage)
        Assert.Equal(-1, ah.InsertRelationship("Backwards", orders(0), "inner", customers(0), 1, True, "", "", sJoined, sMain, sMessage))
        Assert.True(ah.InsertRelationship("Part", customers(0), "inner", orders(0), 1, True, "", "", {sMain(0)}, {sJoined(0)}, sMessage) > 0)
        Assert.True(ah.InsertRelationship("Outer", customers(0), "left", orders(0), 1, True, "", "", sMain, sJoined, sMessage) > 0)
    End Sub

    <Fact>
    Public Sub AnInvalidAliasIsCorrected()
        Dim sMessage As String = ""
        Dim ids() As Integer = AddTable("Customers", "CustomerID")
        ' Gives the table the alias "cust" for the checks below.
        ah.UpdateObject(ids(0), "Customers", "cust", "", sMessage)
        ' A space makes an alias invalid and is replaced by an underscore. A leading digit gets
        ' "o" put in front, so "1st" becomes "o1st".
        Assert.False(ah.IsAliasValid("my alias", True, 1))
        Assert.Equal("my_alias", ah.GetValidAlias("my alias", True, 1))
        Assert.Equal("o1st", ah.GetValidAlias("1st", True, 1))
        ' Aliases are compared ignoring case, so "CUST" collides with "cust".
        Assert.False(ah.IsAliasValid("CUST", True, 1))
        ' Passing the object's own ID leaves it out of the comparison, so its current alias stays
        ' valid for it.
        Assert.True(ah.IsAliasValid("cust", True, 1, ids(0)))
        ' A taken alias gets a number appended: "cust" becomes "cust1".
        Assert.Equal("cust1", ah.GetValidAlias("cust", True, 1))
        Assert.Equal(-1, ah.InsertObject("Products", "", "U", "cust", 1, "", "", sMessage))
        Assert.StartsWith("Object alias should be unique", sMessage)
    End Sub

    <Fact>
    Public Sub ChangingOrRemovingARelationshipBreaksTheReportsUsingIt()
        Dim sMessage As String = ""
        Dim customers() As Integer = AddTable("Customers", "CustomerID")
        Dim orders() As Integer = AddTable("Orders", "CustomerID")
        Dim nRelationID As Integer = ah.InsertRelationship("Customer orders", customers(0), "inner", orders(0), 1, True, "", "", {customers(1).ToString}, {orders(1).ToString}, sMessage)
        ' The report is saved for user 1 in folder type 3, folder 0, listing both objects, both
        ' columns and the relationship as comma-separated IDs.
        Dim nReportID As Integer = Instance.AddReport("Orders per customer", 1, 3, 0, customers(0) & "," & orders(0), customers(1) & "," & orders(1), nRelationID.ToString)
        Dim nCatalogID As Integer = ah.InsertCatalog("CustomerOrders", "", 1, "", "<DataSource ObjectID=""" & customers(0) & """ ObjectKey=""" & customers(0) & """>" &
            "<DataSource ObjectID=""" & orders(0) & """ ObjectKey=""x"" RelationID=""" & nRelationID & """ RelationDirection=""0"" /></DataSource>", sMessage)
        ' The update changes only the name, so the report stays unbroken (Broken 0) and the
        ' catalog remains.
        ah.UpdateRelationship(nRelationID, "Renamed", customers(0), "inner", orders(0), 1, True, "", "", {customers(1).ToString}, {orders(1).ToString}, sMessage)
        Assert.Equal(0, CInt(ah.GetReportsUsingThisRelationship(nRelationID).Rows(0)("Broken")))
        Assert.NotNull(ah.GetObjectDetails(nCatalogID))
        ' Changing the join type to "left" is expected to mark the report broken (1) and remove
        ' the catalog built on the relationship.
        ah.UpdateRelationship(nRelationID, "Renamed", customers(0), "left", orders(0), 1, True, "", "", {customers(1).ToString}, {orders(1).ToString}, sMessage)
        Assert.Equal(1, CInt(ah.GetReportsUsingThisRelationship(nRelationID).Rows(0)("Broken")))
        Assert.Null(ah.GetObjectDetails(nCatalogID))
        ' A second report on the relationship shows that removal marks every report using it as
        ' broken, giving {1, 1}.
        Dim nOtherID As Integer = Instance.AddReport("Customers with orders", 1, 3, 0, "", "", nRelationID.ToString)
        Assert.True(ah.RemoveRelationship(nRelationID, sMessage))
        Assert.Equal({1, 1}, ah.GetReportsUsingThisRelationship(nRelationID).Rows.Cast(Of DataRow).Select(Function(dr) CInt(dr("Broken"))).ToArray)
    End Sub

End Class
