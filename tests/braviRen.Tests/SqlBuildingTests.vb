Imports System.Data.OleDb
Imports braviRen

''' <summary>
''' SQL building for the source databases, the dialect SQL resources.
''' </summary>
Public Class SqlBuildingTests

    ''' <summary>
    ''' Wraps each string as a specific (fixed) criterion value, in the ArrayList form that
    ''' AddCriterion and ahSPBuilder.AddCriterion take. A call with no strings gives an empty list.
    ''' </summary>
    Private Shared Function Values(ByVal ParamArray items As String()) As ArrayList
        Dim al As New ArrayList
        For Each s As String In items
            al.Add(New ngParamValue With {.ValueType = E_ValueType.EVT_Specific, .Value = s})
        Next
        Return al
    End Function

    ''' <summary>Canadian and Austrian sales since February, by country, largest first.</summary>
    Private Shared Function SalesByCountry(ByVal dbType As ahUtility.DatabaseType, ByVal conType As ahUtility.ConnectionType) As ahSQLBuilder
        ' One shared query feeds every dialect test, so each assertion compares output from the
        ' same builder calls. «» marks an identifier that the builder quotes for the dialect:
        ' backticks for MySQL, double quotes for PostgreSQL and Oracle, square brackets for SQL
        ' Server.
        Dim q As New ahSQLBuilder(dbType, "", False, conType)
        q.SetTableSource("Customers")
        q.SetTableAlias("c")
        q.AddSelectColumn("«c».«Country»", OleDbType.VarChar, "Country")
        q.AddSelectColumn("«o».«Amount»", OleDbType.Decimal, "Total", "Sum")
        Dim jc As New JoinColumns
        jc.Add(New JoinOn With {.Column1 = "«c».«CustomerID»", .Column2 = "«o».«CustomerID»"})
        ' Orders joins Customers under alias o, on equal CustomerID. "U" is the object type that
        ' registered tables get in TestInstance.
        q.AddRelation("INNER JOIN", "", "Orders", "U", "o", jc)
        q.AddCriterion(New SQLColumn("«c».«Country»", OleDbType.VarChar), "And", "In list", Values("Canada", "Austria"), False, False, False)
        ' The date is given in ISO form with a T. MySQL output wraps it in STR_TO_DATE, and
        ' PostgreSQL output wraps it in to_date after replacing the T with a space.
        q.AddCriterion(New SQLColumn("«o».«OrderDate»", OleDbType.DBDate), "And", "Greater than or equal to", Values("2024-02-01T00:00:00"), False, False, False)
        q.AddGroupColumn("1", "«c».«Country»", OleDbType.VarChar, "Country")
        ' Sorts on the alias Total of the summed column, and the output quotes that alias, e.g.
        ' ORDER BY "Total" DESC for PostgreSQL.
        q.AddSortColumn("Total", OleDbType.Decimal, "Total", "Descending", True)
        ' The limit of 5 is written per dialect: a trailing LIMIT 5 for MySQL and PostgreSQL, SET
        ' ROWCOUNT 5 before the SELECT for SQL Server, and ROWNUM < 6 on an outer query for Oracle
        ' (limit plus one).
        q.RecordLimit = 5
        Return q
    End Function

    <Fact>
    Public Sub BuilderWritesMySqlThatRunsOnTheSourceDatabase()
        ' False skips registering the source tables. The query names its tables directly, so only
        ' the connection from the settings is needed.
        Dim inst As New TestInstance(False)
        Dim db As DatabaseConnection = inst.Context().SourceConnections.Find("1")
        ' Connection "1" is the source database named in the settings, so the dialect comes from
        ' that connection rather than being fixed here.
        Dim sql As String = SalesByCountry(db.DatabaseType, db.dbConnectionType).Output()

        Assert.StartsWith("SELECT ", sql)
        Assert.Contains("INNER JOIN `Orders` `o` ON (`c`.`CustomerID`=`o`.`CustomerID`)", sql)
        Assert.Contains("STR_TO_DATE(", sql)
        Assert.Contains("GROUP BY (`c`.`Country`)", sql)
        Assert.EndsWith(" LIMIT 5 ", sql)
        Dim dt As DataTable = New ahMetadata(inst.Context().MetadataConnection).ExecuteQuery(db, sql, Nothing)
        ' Only two countries pass the IN list, so there are two rows despite the limit of 5.
        ' Canada has the larger total, so it comes first. The invariant culture keeps the decimal
        ' point the same on every machine.
        Assert.Equal({"Canada:956.00", "Austria:80.00"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("Country").ToString & ":" & CDec(r("Total")).ToString("0.00", Globalization.CultureInfo.InvariantCulture)))
    End Sub

    <Fact>
    Public Sub BuilderQuotesAndLimitsPerDialect()
        Dim pg As String = SalesByCountry(ahUtility.DatabaseType.DB_TYPE_POSTGRESQL, ahUtility.ConnectionType.CN_TYPE_POSTGRESQL).Output()
        Assert.Contains("""c"".""Country"" IN ('Canada','Austria')", pg)
        Assert.Contains("to_date(REPLACE('2024-02-01T00:00:00', 'T', ' '), 'YYYY-MM-DD HH24:MI:SS')", pg)
        Assert.Contains("ORDER BY ""Total"" DESC", pg)
        Assert.EndsWith(" LIMIT 5 ", pg)

        Dim ora As String = SalesByCountry(ahUtility.DatabaseType.DB_TYPE_ORACLE, ahUtility.ConnectionType.CN_TYPE_ORACLE).Output()
        Assert.StartsWith("SELECT * FROM ( ", ora)
        ' Oracle has no LIMIT clause, so the query is wrapped and ROWNUM < 6 keeps rows 1 to 5.
        Assert.EndsWith("WHERE(ROWNUM < 6 )", ora)
        Assert.Contains("""c"".""CustomerID""=""o"".""CustomerID""", ora)

        Dim sqlServer As String = SalesByCountry(ahUtility.DatabaseType.DB_TYPE_SQLSERVER, ahUtility.ConnectionType.CN_TYPE_SQLSERVER).Output()
        Assert.StartsWith("SET ROWCOUNT 5; SELECT", sqlServer)
        Assert.Contains("[c].[Country]", sqlServer)

        ' A sort column whose name is part of a selected column's name is still selected.
        Dim byName As New ahSQLBuilder(ahUtility.DatabaseType.DB_TYPE_MYSQL, "", False, ahUtility.ConnectionType.CN_TYPE_MYSQL)
        byName.SetTableSource("Customers")
        byName.AddSelectColumn("«CompanyName»", OleDbType.VarChar, "CompanyName")
        ' The sort alias Name occurs inside the selected CompanyName. The sort column must still
        ' be added to the select list under its own alias.
        byName.AddSortColumn("«ContactName»", OleDbType.VarChar, "Name", "ASC", True)
        Assert.Contains("`ContactName` AS `Name`", byName.Output())
    End Sub

    <Fact>
    Public Sub AskedCriteriaBecomeRequestTokens()
        Dim q As New ahSQLBuilder(ahUtility.DatabaseType.DB_TYPE_MYSQL, "", False, ahUtility.ConnectionType.CN_TYPE_MYSQL)
        q.SetTableSource("Customers")
        q.AddSelectColumn("«CompanyName»", OleDbType.VarChar, "CompanyName")
        Dim country As New SQLColumn("«Country»", OleDbType.VarChar) With {.FriendlyName = "Country"}
        ' True marks the criterion as asked at run time. With no values it becomes a request token
        ' built from FriendlyName, ending in ~, and quoted because the column is VarChar.
        q.AddCriterion(country, "And", "Equal to", New ArrayList, True, False, False)
        Dim limit As New SQLColumn("«CreditLimit»", OleDbType.Decimal) With {.FriendlyName = "CreditLimit"}
        ' An asked Between needs two values, so it gives two tokens with suffixes A and B. They
        ' stay unquoted for a Decimal column. Or joins the criterion after the previous one's
        ' closing bracket.
        q.AddCriterion(limit, "Or", "Between", New ArrayList, True, False, False)
        Dim sql As String = q.Output()
        Assert.Contains("`Country` = '@Request.Country~'", sql)
        Assert.Contains(") Or", sql)
        Assert.Contains("`CreditLimit` BETWEEN @Request.CreditLimitA~ AND @Request.CreditLimitB~", sql)
        ' A first criterion one level deep, then one two levels deep: as many brackets open as close.
        Dim nested As New ahSQLBuilder(ahUtility.DatabaseType.DB_TYPE_MYSQL, "", False, ahUtility.ConnectionType.CN_TYPE_MYSQL)
        nested.SetTableSource("Customers")
        nested.AddSelectColumn("«CompanyName»", OleDbType.VarChar, "CompanyName")
        ' The last arguments, 1 and 2, are nesting levels. Going from level 1 to level 2 opens an
        ' extra bracket that must be closed by the end of the output.
        nested.AddCriterion(country, "And", "Equal to", Values("CA"), False, False, False, 1)
        nested.AddCriterion(limit, "Or", "Greater than", Values("10"), False, False, False, 2)
        Dim sNested As String = nested.Output()
        ' Split gives one more part than there are separators, so equal lengths mean equal counts
        ' of opening and closing brackets.
        Assert.Equal(sNested.Split("("c).Length, sNested.Split(")"c).Length)

        ' The stored-procedure builder returns the name, criteria and sort as separate strings
        ' instead of one statement.
        Dim sp As New ahSPBuilder(ahUtility.DatabaseType.DB_TYPE_MYSQL, "", ahUtility.ConnectionType.CN_TYPE_MYSQL)
        sp.ProcedureName = "«sales».«TopCustomers»"
        ' A column name without «» stays unquoted. "Starts with" becomes LIKE, with % appended to
        ' the value.
        sp.AddCriterion(New SQLColumn("Country", OleDbType.VarChar), "And", "Starts with", Values("Ca"), False, False, False)
        sp.AddSortColumn("CompanyName", OleDbType.VarChar, "CompanyName", "DESC")
        ' Each «»-marked part of the name is quoted on its own, and the dot between them is kept.
        Assert.Equal("`sales`.`TopCustomers`", sp.GetResolvedProcedureName())
        Assert.Contains("Country LIKE 'Ca%'", sp.GetCriteriaExpression())
        Assert.Equal("CompanyName DESC", sp.GetSortExpression())
    End Sub

    <Fact>
    Public Sub DialectResourcesComeBeforeTheCommonOnes()
        Dim mysql As New ahSQLManager(ahUtility.DatabaseType.DB_TYPE_MYSQL, ahUtility.ConnectionType.CN_TYPE_MYSQL)
        Assert.Equal("SELECT 1 FROM `@Replace1~` WHERE 1 = 0", mysql.GetResourceObject("ahUtility_IsTable"))
        Dim pg As New ahSQLManager(ahUtility.DatabaseType.DB_TYPE_POSTGRESQL, ahUtility.ConnectionType.CN_TYPE_POSTGRESQL)
        ' The two results differ only in quoting. Each manager looks the key up in its own
        ' dialect's resources before the common ones.
        Assert.Equal("SELECT 1 FROM @Replace1~ WHERE 1 = 0", pg.GetResourceObject("ahUtility_IsTable"))
    End Sub

End Class
