Imports braviRen

''' <summary>
''' Data access through the part's provider wrappers.
''' </summary>
Public Class DataAccessTests

    <Fact>
    Public Sub WrappersReadTheSourceDatabaseWithParameters()
        Dim inst As New TestInstance(False)
        Dim db As DatabaseConnection = inst.Context().SourceConnections.Find("1")
        ' The wrappers take the raw connection string and connection type of source connection 1.
        Dim con As New ahConnection(db.ConnectionString, db.dbConnectionType)
        con.Open()
        Try
            ' Parameters are marked ?Name in the SQL text and bound by that name through
            ' AddParameter.
            Dim cmd As New ahCommand("SELECT CompanyName FROM Customers WHERE Country = ?Country ORDER BY CustomerID", con)
            cmd.AddParameter("Country", OleDb.OleDbType.VarChar).Value = "Canada"
            Dim names As New List(Of String)
            Dim reader As ahDataReader = cmd.ExecuteReader()
            While reader.Read()
                names.Add(reader.GetString(0))
            End While
            ' The reader is closed before the same open connection runs the adapter and the scalar
            ' commands.
            reader.Close()
            Assert.Equal({"Cedar Books", "Delta Farms"}, names)

            Dim dt As New DataTable
            Call New ahDataAdapter(db.dbConnectionType, New ahCommand("SELECT * FROM Orders", con)).ahFill(dt)
            Assert.Equal(6, dt.Rows.Count)
            Assert.Equal(2, CInt(New ahCommand("SELECT COUNT(*) FROM Orders WHERE CustomerID = 4", con).ExecuteScalar()))
        Finally
            con.Close()
        End Try

        Dim tables As DataTable = ahUtility.GetSchemaTable(db, False)
        ' Table names are lower-cased before the comparison, so the check does not depend on how
        ' the provider cases them.
        Assert.Equal({"customers", "orders"}, tables.Rows.Cast(Of DataRow).Select(Function(r) r("TABLE_NAME").ToString.ToLower).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub IsTableAnswersFalseForATableTheMetadataDatabaseLacks()
        Dim inst As New TestInstance(False)
        Dim meta As DatabaseConnection = inst.Context().MetadataConnection
        Assert.True(ahUtility.IsTable(meta, "Objects"))
        ' A missing table gives False rather than an exception.
        Assert.False(ahUtility.IsTable(meta, "NoSuchTable"))
    End Sub

End Class
