Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Databases, data objects (tables, views, virtual views, catalogs, procedures) and their
''' columns, role access to them, admin parameters, appearance classes, data formats and system
''' settings.
''' </summary>
Partial Public Class ahMetadata

    Private Const ObjectColumns As String = "o.ObjectID, o.DatabaseID, o.ObjectName, o.ObjectSchema, o.Type, o.Description, o.ObjectAlias, o.Definition, o.HideObject, o.Explanation, o.ExplanationID, o.IsCatalogue"
    Private Const ColumnColumns As String = "c.ColumnID, c.ObjectID, c.ColumnName, c.Description, c.ColumnAlias, c.ColumnType, c.Definition, c.DataType, c.CharacterMaxLen, c.NumericPrecision, c.NumericScale, " &
                                            "c.HideColumn, c.Explanation, c.ExplanationID, c.Presentation, c.DisplayFormat, c.Alignment, c.LinkRptID, c.LinkURL, c.FrameID, c.ColumnOrder"

#Region "Databases"

    ''' <summary>
    ''' Databases (SourceDatabase) linked to a role (sFilter ""), not linked ("NOT") or all
    ''' ("no_role"), keyed by DatabaseID. A non-empty DatabaseIDs list keeps only those.
    ''' </summary>
    Public Function GetDatabases(ByVal RoleID As String, ByVal sFilter As String, ByVal DatabaseIDs As String) As DataTable
        Dim args As New List(Of Object)
        Dim sSQL As String = "SELECT DatabaseID, Description FROM SourceDatabase WHERE 1 = 1"
        Select Case sFilter.ToUpperInvariant
            Case "NO_ROLE"
            Case "NOT"
                sSQL &= " AND DatabaseID NOT IN (SELECT DatabaseID FROM RoleDatabases WHERE RoleID = @RoleID)"
                args.AddRange(New Object() {"RoleID", ToInt(RoleID)})
            Case Else
                sSQL &= " AND DatabaseID IN (SELECT DatabaseID FROM RoleDatabases WHERE RoleID = @RoleID)"
                args.AddRange(New Object() {"RoleID", ToInt(RoleID)})
        End Select
        If Not String.IsNullOrEmpty(DatabaseIDs) Then sSQL &= " AND DatabaseID IN (" & InList("D", ToIDList(DatabaseIDs), args) & ")"
        Dim dt As DataTable = GetTable(sSQL & " ORDER BY Description", "Databases", args.ToArray)
        dt.PrimaryKey = New DataColumn() {dt.Columns("DatabaseID")}
        Return dt
    End Function

    ''' <summary>
    ''' Removes a database from the metadata with its objects, relationships, categories, settings
    ''' and role links; reports using its objects are marked broken.
    ''' </summary>
    Public Sub RemoveDatabase(ByVal DatabaseID As Integer, ByVal PhysicalPath As String, ByRef ReturnedMessage As String)
        For Each dr As DataRow In GetTable("SELECT ObjectID FROM Objects WHERE DatabaseID = @ID", "Objects", "ID", DatabaseID).Rows
            RemoveObject(CInt(dr("ObjectID")), ReturnedMessage)
        Next
        For Each dr As DataRow In GetTable("SELECT ID, UsedDatabases FROM UserReport", "Reports").Rows
            If ContainsID(dr("UsedDatabases"), DatabaseID) Then MarkBrokenReport(CInt(dr("ID")), ahUtility.BreakType.B_Full, ahUtility.BreakReasonType.BR_Database, "Database " & DatabaseID.ToString & " was removed.")
        Next
        Execute("DELETE FROM CategoryObjects WHERE CategoryID IN (SELECT CategoryID FROM Categories WHERE DatabaseID = @ID)", "ID", DatabaseID)
        Execute("DELETE FROM Categories WHERE DatabaseID = @ID", "ID", DatabaseID)
        Execute("DELETE FROM CascadingFilterDetails WHERE FilterID IN (SELECT FilterID FROM CascadingFilters WHERE DatabaseID = @ID)", "ID", DatabaseID)
        Execute("DELETE FROM CascadingFilters WHERE DatabaseID = @ID", "ID", DatabaseID)
        Execute("DELETE FROM SystemSettings WHERE DatabaseID = @ID", "ID", DatabaseID)
        Execute("DELETE FROM RoleDatabases WHERE DatabaseID = @ID", "ID", DatabaseID)
        Execute("DELETE FROM SourceDatabase WHERE DatabaseID = @ID", "ID", DatabaseID)
    End Sub

    ''' <summary>
    ''' A setting of a database (SystemSettings, e.g. MaxListRecords), falling back to the global
    ''' one (DatabaseID 0); Nothing when neither is set.
    ''' </summary>
    Public Function GetSystemSetting(ByVal DatabaseID As String, ByVal SettingName As String) As String
        Dim dt As DataTable = GetTable("SELECT DatabaseID, SettingValue FROM SystemSettings WHERE SettingName = @Name AND (DatabaseID = @ID OR DatabaseID = 0) ORDER BY DatabaseID DESC",
                                       "Settings", "Name", SettingName, "ID", ToInt(DatabaseID))
        If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)("SettingValue")) Then Return Nothing
        Return dt.Rows(0)("SettingValue").ToString
    End Function

#End Region

#Region "Objects"

    Public Function GetObjects(ByVal DatabaseID As Integer) As DataTable
        Return SetKey(GetTable("SELECT " & ObjectColumns & " FROM Objects o WHERE o.DatabaseID = @ID ORDER BY o.Description", "Objects", "ID", DatabaseID), "ObjectID")
    End Function

    ''' <summary>
    ''' The object's row of Objects, or Nothing.
    ''' </summary>
    Public Function GetObjectDetailsRow(ByVal ObjectID As Integer) As DataRow
        Return GetRow("SELECT " & ObjectColumns & " FROM Objects o WHERE o.ObjectID = @ID", "ID", ObjectID)
    End Function

    ''' <summary>
    ''' The object as a data source object on its source connection, keyed by its ID, with its
    ''' columns, admin parameters and aliases; Nothing for an unknown ID.
    ''' </summary>
    Public Function GetObjectDetails(ByVal ObjectID As Object) As AHDataSourceObject
        Dim dr As DataRow = GetObjectDetailsRow(ToInt(ObjectID))
        If IsNothing(dr) Then Return Nothing
        Dim dso As New AHDataSourceObject
        dso.Database = ahUtility.NewSettings().GetConnectionFromID(dr("DatabaseID").ToString)
        dso.ObjectID = CInt(dr("ObjectID"))
        dso.ObjectKey = dr("ObjectID").ToString
        dso.ObjectSchema = dr("ObjectSchema").ToString
        dso.ObjectName = dr("ObjectName").ToString
        dso.ObjectLabel = dr("Description").ToString
        dso.ObjectType = dr("Type").ToString
        dso.SetObjectAlias(dr("ObjectAlias").ToString)
        dso.ObjectDefinition = dr("Definition").ToString
        dso.Hidden = (ToInt(dr("HideObject")) = 1)
        For Each drColumn As DataRow In SelectObjectColumns(dso.ObjectID).Rows
            SharedFunctions.AddDSObjectColumn(dso, drColumn)
        Next
        SetAdminParametersForObject(dso)
        ' An object used on its own gets its aliases here; a report gives its whole tree unique
        ' aliases again when it builds its query.
        If Not IsNothing(dso.Database) Then dso.SetUniqueAliases(New ArrayList)
        If dso.ObjectType = "E" AndAlso Not String.IsNullOrEmpty(dso.ObjectDefinition) Then
            Dim xml As New XmlDocument
            xml.XmlResolver = Nothing
            xml.LoadXml(dso.ObjectDefinition)
            dso.CatalogPrimaryObject = GetCatalogDefinitionObject(CType(xml.SelectSingleNode("DataSource"), XmlElement), "")
        End If
        Return dso
    End Function

    ''' <summary>
    ''' The column as a data source column whose ParentObject is its object (GetObjectDetails).
    ''' </summary>
    Public Function GetColumnDetailsWithObject(ByVal ColumnID As Object) As AHDataSourceColumn
        Dim nColumnID As Integer = ToInt(ColumnID)
        Dim dr As DataRow = GetColumn(nColumnID)
        If IsNothing(dr) Then Return Nothing
        Dim dso As AHDataSourceObject = GetObjectDetails(dr("ObjectID"))
        If IsNothing(dso) Then Return Nothing
        Return dso.GetColumnByID(nColumnID)
    End Function

    ''' <summary>
    ''' True when no other object (ObjectID excluded) of the database has this schema and name.
    ''' </summary>
    Public Function IsObjectNameValid(ByVal ObjectSchema As String, ByVal ObjectName As String, ByVal DatabaseID As Integer, ByVal ObjectID As Integer) As Boolean
        Return GetInteger("SELECT COUNT(*) FROM Objects WHERE DatabaseID = @DatabaseID AND UPPER(ObjectName) = UPPER(@Name) AND UPPER(COALESCE(ObjectSchema, '')) = UPPER(@Schema) AND ObjectID <> @ID",
                          "DatabaseID", DatabaseID, "Name", ObjectName, "Schema", If(ObjectSchema, ""), "ID", ObjectID) = 0
    End Function

    Private Shared Function Attr(ByVal ele As XmlElement, ByVal sName As String, Optional ByVal sDefault As String = "") As String
        If IsNothing(ele.Attributes(sName)) Then Return sDefault
        Return ele.GetAttribute(sName)
    End Function

    ''' <summary>
    ''' Adds an object from an Object element (ObjectName, ObjectSchema, ObjectAlias, Description,
    ''' ObjectType, DatabaseID, Definition, HideObject, Explanation) and returns its ID, or -1 with
    ''' the reason in ReturnedMessage. bCheckName refuses a schema and name already in the database.
    ''' </summary>
    Public Function InsertObject(ByVal eleObject As XmlElement, ByRef ReturnedMessage As String, ByVal bCheckName As Boolean) As Integer
        Dim sName As String = Attr(eleObject, "ObjectName")
        Dim nDatabaseID As Integer = ToInt(Attr(eleObject, "DatabaseID"))
        If String.IsNullOrEmpty(sName) OrElse nDatabaseID <= 0 Then
            ReturnedMessage = "Object name and DatabaseID are required."
            Return -1
        End If
        If bCheckName AndAlso Not IsObjectNameValid(Attr(eleObject, "ObjectSchema"), sName, nDatabaseID, -1) Then
            ReturnedMessage = "This object name already exists in the database."
            Return -1
        End If
        Dim sType As String = Attr(eleObject, "ObjectType", "U")
        Return InsertRow("INSERT INTO Objects (DatabaseID, ObjectName, ObjectSchema, Type, Description, ObjectAlias, Definition, HideObject, Explanation, ExplanationID, IsCatalogue) " &
                         "VALUES (@DatabaseID, @Name, @Schema, @Type, @Description, @Alias, @Definition, @Hide, @Explanation, 0, @IsCatalogue)", "Objects", "ObjectID",
                         "DatabaseID", nDatabaseID, "Name", sName, "Schema", Attr(eleObject, "ObjectSchema"), "Type", sType,
                         "Description", Attr(eleObject, "Description", sName), "Alias", Attr(eleObject, "ObjectAlias"), "Definition", Attr(eleObject, "Definition"),
                         "Hide", ToInt(Attr(eleObject, "HideObject")), "Explanation", Attr(eleObject, "Explanation"), "IsCatalogue", If(sType = "E", 1, 0))
    End Function

    ''' <summary>
    ''' Adds a catalog (Type E) whose Definition is its DataSource tree and returns its ID.
    ''' </summary>
    Public Function InsertCatalog(ByVal CatalogName As String, ByVal CatalogAlias As String, ByVal ObjectType As String, ByVal Description As String,
                                  ByVal DatabaseID As Integer, ByVal Definition As String, ByRef ReturnedMessage As String) As Integer
        Dim ele As XmlElement = New XmlDocument().CreateElement("Object")
        ele.SetAttribute("ObjectName", CatalogName)
        ele.SetAttribute("ObjectAlias", CatalogAlias)
        ele.SetAttribute("ObjectType", ObjectType)
        ele.SetAttribute("Description", Description)
        ele.SetAttribute("DatabaseID", DatabaseID.ToString)
        ele.SetAttribute("Definition", Definition)
        Return InsertObject(ele, ReturnedMessage, True)
    End Function

    ''' <summary>
    ''' Updates the fields given as attributes of an Object element (ObjectID required).
    ''' </summary>
    Public Sub UpdateObject(ByVal eleObject As XmlElement, ByRef ReturnedMessage As String)
        Dim nObjectID As Integer = ToInt(Attr(eleObject, "ObjectID"))
        If nObjectID <= 0 Then
            ReturnedMessage = "ObjectID is required."
            Return
        End If
        Dim fields As String()() = {New String() {"ObjectName", "ObjectName"}, New String() {"ObjectSchema", "ObjectSchema"}, New String() {"ObjectAlias", "ObjectAlias"},
                                    New String() {"Description", "Description"}, New String() {"Definition", "Definition"}, New String() {"Explanation", "Explanation"},
                                    New String() {"HideObject", "HideObject"}, New String() {"ObjectType", "Type"}}
        UpdateFields("Objects", "ObjectID", nObjectID, eleObject, fields, New String() {"HideObject"})
    End Sub

    Private Sub UpdateFields(ByVal sTable As String, ByVal sKey As String, ByVal nID As Integer, ByVal ele As XmlElement, ByVal fields As String()(), ByVal numeric As String())
        Dim sets As New List(Of String)
        Dim args As New List(Of Object)
        For Each f As String() In fields
            If IsNothing(ele.Attributes(f(0))) Then Continue For
            sets.Add(f(1) & " = @" & f(1))
            args.Add(f(1))
            If Array.IndexOf(numeric, f(0)) >= 0 Then args.Add(ToInt(ele.GetAttribute(f(0)))) Else args.Add(ele.GetAttribute(f(0)))
        Next
        If sets.Count = 0 Then Return
        args.AddRange(New Object() {"KeyValue", nID})
        Execute("UPDATE " & sTable & " SET " & String.Join(", ", sets.ToArray) & " WHERE " & sKey & " = @KeyValue", args.ToArray)
    End Sub

    ''' <summary>
    ''' Removes an object with its columns, access rows, admin parameters, relationships and
    ''' category links; reports using it are marked broken.
    ''' </summary>
    Public Sub RemoveObject(ByVal ObjectID As Object, ByRef ReturnedMessage As String)
        Dim nObjectID As Integer = ToInt(ObjectID)
        For Each dr As DataRow In GetReportsUsingThisObject(nObjectID).Rows
            MarkBrokenReport(CInt(dr("ID")), ahUtility.BreakType.B_Full, ahUtility.BreakReasonType.BR_Object, "Object " & nObjectID.ToString & " was removed.")
        Next
        For Each dr As DataRow In GetTable("SELECT JoinRelationID FROM JoinRelation WHERE ObjectID1 = @ID OR ObjectID2 = @ID", "Relations", "ID", nObjectID).Rows
            RemoveRelation(CInt(dr("JoinRelationID")), ReturnedMessage)
        Next
        Execute("DELETE FROM RoleColumns WHERE ColumnID IN (SELECT ColumnID FROM Columns WHERE ObjectID = @ID)", "ID", nObjectID)
        Execute("DELETE FROM LinkParameters WHERE ColumnID IN (SELECT ColumnID FROM Columns WHERE ObjectID = @ID)", "ID", nObjectID)
        Execute("DELETE FROM CascadingFilterDetails WHERE FilterID IN (SELECT FilterID FROM CascadingFilters WHERE ObjectID = @ID)", "ID", nObjectID)
        Execute("DELETE FROM CascadingFilters WHERE ObjectID = @ID", "ID", nObjectID)
        Execute("DELETE FROM Columns WHERE ObjectID = @ID", "ID", nObjectID)
        Execute("DELETE FROM RoleObjects WHERE ObjectID = @ID", "ID", nObjectID)
        Execute("DELETE FROM ObjectParameters WHERE ObjectID = @ID", "ID", nObjectID)
        Execute("DELETE FROM CategoryObjects WHERE ObjectID = @ID", "ID", nObjectID)
        Execute("DELETE FROM Objects WHERE ObjectID = @ID", "ID", nObjectID)
    End Sub

    ''' <summary>
    ''' Builds the catalog's primary object from its DataSource tree: each DataSource becomes an
    ''' object (GetObjectDetails) keyed by its ObjectKey, joined under its parent by RelationID and
    ''' RelationDirection.
    ''' </summary>
    Public Function GetCatalogDefinitionObject(ByVal eleDataSource As XmlElement, ByVal ParentKey As String) As AHDataSourceObject
        If IsNothing(eleDataSource) Then Return Nothing
        Dim dso As AHDataSourceObject = GetObjectDetails(eleDataSource.GetAttribute("ObjectID"))
        If IsNothing(dso) Then Throw New Exception("Object with ObjectID '" & eleDataSource.GetAttribute("ObjectID") & "' of the catalog definition does not exist.")
        dso.RelationID = ToInt(eleDataSource.GetAttribute("RelationID"))
        dso.RelationDirection = ToInt(eleDataSource.GetAttribute("RelationDirection"))
        If Not String.IsNullOrEmpty(eleDataSource.GetAttribute("ObjectKey")) Then
            dso.ObjectKey = eleDataSource.GetAttribute("ObjectKey")
        Else
            dso.ObjectKey = GetObjectKey(ParentKey, dso.RelationID.ToString, dso.ObjectID.ToString, dso.RelationDirection.ToString)
        End If
        For Each eleChild As XmlElement In eleDataSource.SelectNodes("DataSource")
            Dim child As AHDataSourceObject = GetCatalogDefinitionObject(eleChild, dso.ObjectKey)
            dso.AddJoin(dso.ObjectKey, child)
        Next
        Return dso
    End Function

#End Region

#Region "Columns"

    ''' <summary>
    ''' The column's row of Columns with its object's name and database and, for a linked column,
    ''' the linked report's PhysicalName; Nothing for an unknown ID.
    ''' </summary>
    Public Function GetColumn(ByVal ColumnID As Integer) As DataRow
        Dim dr As DataRow = GetRow("SELECT " & ColumnColumns & ", o.ObjectName, o.DatabaseID, r.PhysicalName FROM Columns c INNER JOIN Objects o ON o.ObjectID = c.ObjectID " &
                                   "LEFT JOIN UserReport r ON r.ID = c.LinkRptID WHERE c.ColumnID = @ID", "ID", ColumnID)
        Return dr
    End Function

    ''' <summary>
    ''' The columns of an object in column order; hidden ones only with bIncludeHidden.
    ''' </summary>
    Public Function GetObjectColumns(ByVal ObjectID As Integer, ByVal bIncludeHidden As Boolean) As DataTable
        Return SetKey(GetTable("SELECT " & ColumnColumns & " FROM Columns c WHERE c.ObjectID = @ID AND (@All = 1 OR COALESCE(c.HideColumn, 0) = 0) ORDER BY c.ColumnOrder, c.ColumnID",
                               "Columns", "ID", ObjectID, "All", bIncludeHidden), "ColumnID")
    End Function

    ''' <summary>
    ''' The columns of an object in the shape the data structure keeps them (ColDesc label,
    ''' Deleted flag, AccessType) for SharedFunctions.AddDSObjectColumn.
    ''' </summary>
    Public Function SelectObjectColumns(ByVal ObjectID As Integer) As DataTable
        Dim dt As DataTable = GetTable("SELECT c.ColumnID, c.ObjectID, c.ColumnName, c.ColumnAlias, c.ColumnType, c.Definition, c.Description AS ColDesc, c.ExplanationID, c.Explanation, c.Presentation, " &
                                       "c.DataType, c.DisplayFormat, c.Alignment, c.LinkRptID, c.LinkURL, c.FrameID, c.ColumnOrder, c.HideColumn, 0 AS Deleted, 1 AS AccessType " &
                                       "FROM Columns c WHERE c.ObjectID = @ID ORDER BY c.ColumnOrder, c.ColumnID", "Columns", "ID", ObjectID)
        For Each dr As DataRow In dt.Rows
            If String.IsNullOrEmpty(dr("DisplayFormat").ToString) Then dr("DisplayFormat") = ahUtility.GetColumnDefaultDisplayFormat(CInt(dr("DataType")))
            If String.IsNullOrEmpty(dr("Alignment").ToString) Then dr("Alignment") = ahUtility.GetColumnDefaultAlignment(CInt(dr("DataType")))
        Next
        Return dt
    End Function

    ''' <summary>
    ''' True when no other column (ColumnID excluded) of the object has this name.
    ''' </summary>
    Public Function IsColumnNameUnique(ByVal ColumnName As String, ByVal ColumnID As Integer, ByVal ObjectID As Integer) As Boolean
        Return GetInteger("SELECT COUNT(*) FROM Columns WHERE ObjectID = @ObjectID AND UPPER(ColumnName) = UPPER(@Name) AND ColumnID <> @ID",
                          "ObjectID", ObjectID, "Name", ColumnName, "ID", ColumnID) = 0
    End Function

    ''' <summary>
    ''' An OleDbType given by name ("Integer") or by number ("3").
    ''' </summary>
    Private Shared Function ParseDataType(ByVal sType As String) As Integer
        If String.IsNullOrEmpty(sType) Then Return CInt(OleDbType.VarChar)
        Dim n As Integer
        If Integer.TryParse(sType, n) Then Return n
        Return CInt(System.Enum.Parse(GetType(OleDbType), sType, True))
    End Function

    ''' <summary>
    ''' Adds a column from a Column element (ObjectID, ColumnName, Description, ColumnAlias,
    ''' ColumnType, Definition, DataType by name or number, CharacterMaxLen, NumericPrecision,
    ''' NumericScale, HideColumn, Explanation) and returns its ID, or -1 with the reason.
    ''' </summary>
    Public Function InsertColumn(ByVal eleColumn As XmlElement, ByRef ReturnedMessage As String) As Integer
        Dim nObjectID As Integer = ToInt(Attr(eleColumn, "ObjectID"))
        Dim sName As String = Attr(eleColumn, "ColumnName")
        If nObjectID <= 0 OrElse String.IsNullOrEmpty(sName) Then
            ReturnedMessage = "ObjectID and ColumnName are required."
            Return -1
        End If
        If IsNothing(GetObjectDetailsRow(nObjectID)) Then
            ReturnedMessage = "Object " & nObjectID.ToString & " does not exist."
            Return -1
        End If
        Dim nDataType As Integer
        Try
            nDataType = ParseDataType(Attr(eleColumn, "DataType"))
        Catch ex As ArgumentException
            ReturnedMessage = "Unknown data type " & Attr(eleColumn, "DataType") & "."
            Return -1
        End Try
        Dim nOrder As Integer = GetInteger("SELECT COALESCE(MAX(ColumnOrder), 0) FROM Columns WHERE ObjectID = @ID", "ID", nObjectID) + 1
        Return InsertRow("INSERT INTO Columns (ObjectID, ColumnName, Description, ColumnAlias, ColumnType, Definition, DataType, CharacterMaxLen, NumericPrecision, NumericScale, HideColumn, Explanation, ColumnOrder) " &
                         "VALUES (@ObjectID, @Name, @Description, @Alias, @Type, @Definition, @DataType, @MaxLen, @Precision, @Scale, @Hide, @Explanation, @Order)", "Columns", "ColumnID",
                         "ObjectID", nObjectID, "Name", sName, "Description", Attr(eleColumn, "Description", sName), "Alias", Attr(eleColumn, "ColumnAlias"),
                         "Type", Attr(eleColumn, "ColumnType", "D"), "Definition", Attr(eleColumn, "Definition"), "DataType", nDataType,
                         "MaxLen", ToInt(Attr(eleColumn, "CharacterMaxLen")), "Precision", ToInt(Attr(eleColumn, "NumericPrecision")), "Scale", ToInt(Attr(eleColumn, "NumericScale")),
                         "Hide", ToInt(Attr(eleColumn, "HideColumn")), "Explanation", Attr(eleColumn, "Explanation"), "Order", nOrder)
    End Function

    ''' <summary>
    ''' Adds a column from separate values (the catalog conversion's form). An empty alias is made
    ''' from the name, valid for the database type.
    ''' </summary>
    Public Function InsertColumn(ByVal DatabaseType As ahUtility.DatabaseType, ByVal ColumnName As String, ByVal ColumnAlias As String, ByVal Description As String,
                                 ByVal ColumnType As String, ByVal ObjectID As String, ByVal HideColumn As String, ByVal DataType As String,
                                 ByVal CharacterMaxLen As Integer, ByVal NumericPrecision As Integer, ByVal NumericScale As Integer, ByVal Explanation As String,
                                 ByVal Definition As String, ByRef ReturnedMessage As String) As Integer
        If String.IsNullOrEmpty(ColumnAlias) Then ColumnAlias = ahUtility.GetValidName(ColumnName, DatabaseType)
        Dim ele As XmlElement = New XmlDocument().CreateElement("Column")
        ele.SetAttribute("ObjectID", ObjectID)
        ele.SetAttribute("ColumnName", ColumnName)
        ele.SetAttribute("ColumnAlias", ColumnAlias)
        ele.SetAttribute("Description", Description)
        ele.SetAttribute("ColumnType", ColumnType)
        ele.SetAttribute("HideColumn", HideColumn)
        ele.SetAttribute("DataType", DataType)
        ele.SetAttribute("CharacterMaxLen", CharacterMaxLen.ToString)
        ele.SetAttribute("NumericPrecision", NumericPrecision.ToString)
        ele.SetAttribute("NumericScale", NumericScale.ToString)
        ele.SetAttribute("Explanation", Explanation)
        ele.SetAttribute("Definition", Definition)
        Return InsertColumn(ele, ReturnedMessage)
    End Function

    ''' <summary>
    ''' Updates the fields given as attributes of a Column element (ColumnID required).
    ''' </summary>
    Public Sub UpdateColumn(ByVal eleColumn As XmlElement, ByRef ReturnedMessage As String)
        Dim nColumnID As Integer = ToInt(Attr(eleColumn, "ColumnID"))
        If nColumnID <= 0 Then
            ReturnedMessage = "ColumnID is required."
            Return
        End If
        If Not IsNothing(eleColumn.Attributes("DataType")) Then
            Try
                eleColumn.SetAttribute("DataType", ParseDataType(eleColumn.GetAttribute("DataType")).ToString)
            Catch ex As ArgumentException
                ReturnedMessage = "Unknown data type " & eleColumn.GetAttribute("DataType") & "."
                Return
            End Try
        End If
        Dim names As String() = {"ColumnName", "Description", "ColumnAlias", "ColumnType", "Definition", "DataType", "CharacterMaxLen", "NumericPrecision", "NumericScale",
                                 "HideColumn", "Explanation", "Presentation", "DisplayFormat", "Alignment", "LinkRptID", "LinkURL", "FrameID"}
        Dim fields As New List(Of String())
        For Each s As String In names
            fields.Add(New String() {s, s})
        Next
        UpdateFields("Columns", "ColumnID", nColumnID, eleColumn, fields.ToArray,
                     New String() {"DataType", "CharacterMaxLen", "NumericPrecision", "NumericScale", "HideColumn", "LinkRptID"})
    End Sub

    ''' <summary>
    ''' Removes a column with its access rows, link parameters and the relationship details that
    ''' use it; reports using it are marked broken.
    ''' </summary>
    Public Sub RemoveColumn(ByVal ColumnID As Integer, ByRef ReturnedMessage As String)
        For Each dr As DataRow In GetReportsUsingThisColumn(ColumnID).Rows
            MarkBrokenReport(CInt(dr("ID")), ahUtility.BreakType.B_Partial, ahUtility.BreakReasonType.BR_Column, "Column " & ColumnID.ToString & " was removed.")
        Next
        Execute("DELETE FROM JoinRelationDetails WHERE ColumnID1 = @ID OR ColumnID2 = @ID", "ID", ColumnID)
        Execute("DELETE FROM RoleColumns WHERE ColumnID = @ID", "ID", ColumnID)
        Execute("DELETE FROM LinkParameters WHERE ColumnID = @ID", "ID", ColumnID)
        Execute("DELETE FROM CascadingFilterDetails WHERE FilterColumnID = @ID OR DisplayColumnID = @ID OR ValueColumnID = @ID", "ID", ColumnID)
        Execute("DELETE FROM Columns WHERE ColumnID = @ID", "ID", ColumnID)
    End Sub

    ''' <summary>
    ''' Makes an alias valid: only letters, digits and underscores, starting with a letter (prefix
    ''' "o" for objects, "c" for columns), at most 30 characters for Oracle (nDBKind 2), not a
    ''' keyword of the instance's settings, and unique among the object (or column) aliases of the
    ''' database, the object or column ID itself excluded. A clash gets a number appended.
    ''' </summary>
    Public Function EnsureValidAlias(ByVal sAlias As String, ByVal bObject As Boolean, ByVal ID As Integer, ByVal nDBKind As Integer, ByVal DatabaseID As Integer, ByVal sSuffix As String) As String
        Dim sValid As String = Regex.Replace(If(sAlias, "") & If(sSuffix, ""), "[^A-Za-z0-9_]", "_")
        If sValid.Length = 0 OrElse Not Char.IsLetter(sValid(0)) Then sValid = If(bObject, "o", "c") & sValid
        Dim nMax As Integer = If(nDBKind = 2, 30, 64)
        If sValid.Length > nMax Then sValid = sValid.Substring(0, nMax)
        Dim keywords As New List(Of String)
        Try
            For Each s As String In ahUtility.NewSettings().GetDBKeywords(False)
                keywords.Add(s.ToUpperInvariant)
            Next
        Catch ex As Exception
            ' An instance without settings has no extra keywords.
        End Try
        Dim sSQL As String
        If bObject Then
            sSQL = "SELECT COUNT(*) FROM Objects WHERE DatabaseID = @DatabaseID AND UPPER(ObjectAlias) = UPPER(@Alias) AND ObjectID <> @ID"
        Else
            sSQL = "SELECT COUNT(*) FROM Columns c INNER JOIN Objects o ON o.ObjectID = c.ObjectID WHERE o.DatabaseID = @DatabaseID AND UPPER(c.ColumnAlias) = UPPER(@Alias) AND c.ColumnID <> @ID"
        End If
        Dim sCandidate As String = sValid
        Dim n As Integer = 1
        While keywords.Contains(sCandidate.ToUpperInvariant) OrElse GetInteger(sSQL, "DatabaseID", DatabaseID, "Alias", sCandidate, "ID", ID) > 0
            Dim sNumber As String = n.ToString
            sCandidate = If(sValid.Length + sNumber.Length > nMax, sValid.Substring(0, nMax - sNumber.Length), sValid) & sNumber
            n += 1
        End While
        Return sCandidate
    End Function

#End Region

#Region "Access of roles to objects and columns"

    ''' <summary>
    ''' 0 none, 1 limited (some columns denied), 2 full (no RoleObjects row).
    ''' </summary>
    Public Function GetObjectAccessRight(ByVal ObjectID As Integer, ByVal RoleID As Integer) As Integer
        Dim o As Object = GetScalar("SELECT AccessType FROM RoleObjects WHERE ObjectID = @ObjectID AND RoleID = @RoleID", "ObjectID", ObjectID, "RoleID", RoleID)
        If IsNothing(o) Then Return 2
        Return CInt(o)
    End Function

    ''' <summary>
    ''' 0 none (a RoleColumns row), 1 full.
    ''' </summary>
    Public Function GetColumnAccessRight(ByVal ColumnID As Integer, ByVal RoleID As Integer) As Integer
        Dim o As Object = GetScalar("SELECT AccessType FROM RoleColumns WHERE ColumnID = @ColumnID AND RoleID = @RoleID", "ColumnID", ColumnID, "RoleID", RoleID)
        If IsNothing(o) Then Return 1
        Return CInt(o)
    End Function

    ''' <summary>
    ''' Sets a role's access to an object (0 none, 1 limited, 2 full) and to all its columns
    ''' (0 none, 1 full).
    ''' </summary>
    Public Sub UpdateObjectColumnPermission(ByVal RoleID As Integer, ByVal ObjectID As Integer, ByVal ObjectAccess As Integer, ByVal ColumnAccess As Integer)
        Execute("DELETE FROM RoleObjects WHERE RoleID = @RoleID AND ObjectID = @ObjectID", "RoleID", RoleID, "ObjectID", ObjectID)
        If ObjectAccess < 2 Then Execute("INSERT INTO RoleObjects (RoleID, ObjectID, AccessType) VALUES (@RoleID, @ObjectID, @Access)", "RoleID", RoleID, "ObjectID", ObjectID, "Access", ObjectAccess)
        For Each dr As DataRow In GetTable("SELECT ColumnID FROM Columns WHERE ObjectID = @ObjectID", "Columns", "ObjectID", ObjectID).Rows
            UpdateRoleColumnsPermissionInfo(RoleID, CInt(dr("ColumnID")), ColumnAccess)
        Next
    End Sub

    ''' <summary>
    ''' Sets a role's access to one column: 1 full, 0 none.
    ''' </summary>
    Public Sub UpdateRoleColumnsPermissionInfo(ByVal RoleID As Integer, ByVal ColumnID As Integer, ByVal Access As Integer)
        Execute("DELETE FROM RoleColumns WHERE RoleID = @RoleID AND ColumnID = @ColumnID", "RoleID", RoleID, "ColumnID", ColumnID)
        If Access = 0 Then Execute("INSERT INTO RoleColumns (RoleID, ColumnID, AccessType) VALUES (@RoleID, @ColumnID, 0)", "RoleID", RoleID, "ColumnID", ColumnID)
    End Sub

    ''' <summary>
    ''' Derives the role's access to the column's object from its columns: full when none is
    ''' denied, none when all are, limited otherwise.
    ''' </summary>
    Public Sub RefreshObjectPermissionsForColumn(ByVal RoleID As Integer, ByVal ColumnID As Integer)
        Dim nObjectID As Integer = GetInteger("SELECT ObjectID FROM Columns WHERE ColumnID = @ID", "ID", ColumnID)
        If nObjectID = 0 Then Return
        Dim nColumns As Integer = GetInteger("SELECT COUNT(*) FROM Columns WHERE ObjectID = @ID", "ID", nObjectID)
        Dim nDenied As Integer = GetInteger("SELECT COUNT(*) FROM RoleColumns rc INNER JOIN Columns c ON c.ColumnID = rc.ColumnID WHERE c.ObjectID = @ID AND rc.RoleID = @RoleID AND rc.AccessType = 0",
                                            "ID", nObjectID, "RoleID", RoleID)
        Execute("DELETE FROM RoleObjects WHERE RoleID = @RoleID AND ObjectID = @ObjectID", "RoleID", RoleID, "ObjectID", nObjectID)
        If nDenied > 0 Then
            Execute("INSERT INTO RoleObjects (RoleID, ObjectID, AccessType) VALUES (@RoleID, @ObjectID, @Access)", "RoleID", RoleID, "ObjectID", nObjectID, "Access", If(nDenied >= nColumns, 0, 1))
        End If
    End Sub

#End Region

#Region "Admin parameters"

    ''' <summary>
    ''' The admin parameters of an object (ObjectParameters) as ngParameters on the object's
    ''' columns. ParamType follows ngParameter.ParameterType (0 fixed, 1 required, 2 required
    ''' editable).
    ''' </summary>
    Private Function GetAdminParameters(ByVal dso As AHDataSourceObject, ByVal bFixedOnly As Boolean) As ngParameterCollection
        Dim params As New ngParameterCollection
        Dim operators As New ahOperators
        For Each dr As DataRow In GetTable("SELECT ObjectParameterID, ColumnID, Operator, ParamValue, ParamValue2, ParamOrder, ParamType, ParamName, ParamCaption, ParamDataType, ParamDirection " &
                                           "FROM ObjectParameters WHERE ObjectID = @ID AND (@FixedOnly = 0 OR ParamType = 0) ORDER BY ParamOrder, ObjectParameterID",
                                           "ObjectParameters", "ID", dso.ObjectID, "FixedOnly", bFixedOnly).Rows
            Dim param As New ngParameter
            param.ID = CInt(dr("ObjectParameterID"))
            param.Column = dso.GetColumnByID(ToInt(dr("ColumnID")))
            If IsNothing(param.Column) AndAlso ToInt(dr("ColumnID")) > 0 Then
                param.Column = GetColumnDetailsWithObject(ToInt(dr("ColumnID")))
            End If
            param.ParamType = CType(ToInt(dr("ParamType")), ngParameter.ParameterType)
            param.ParamName = dr("ParamName").ToString
            param.ParamFriendlyName = dr("ParamCaption").ToString
            param.Caption = dr("ParamCaption").ToString
            param.ParamDirection = CType(ToInt(dr("ParamDirection")), ngParameter.ParameterDirection)
            If Not String.IsNullOrEmpty(dr("ParamDataType").ToString) Then param.ParamDataType = CType(ParseDataType(dr("ParamDataType").ToString), OleDbType)
            param.Operator = operators(If(String.IsNullOrEmpty(dr("Operator").ToString), "equal to", dr("Operator").ToString))
            If Not IsNothing(param.Column) Then param.BitCmd = param.Column.QualifiedName
            Dim values As New ArrayList
            For Each sColumn As String In New String() {"ParamValue", "ParamValue2"}
                If Not IsDBNull(dr(sColumn)) Then
                    Dim pv As New ngParamValue
                    pv.Value = dr(sColumn).ToString
                    values.Add(pv)
                End If
            Next
            param.Values = values
            params.Add(param)
        Next
        Return params
    End Function

    ''' <summary>
    ''' Loads the object's admin parameters: all of them as RequiredFilters, the fixed ones also as
    ''' AdminParameters.
    ''' </summary>
    Public Sub SetAdminParametersForObject(ByVal dso As AHDataSourceObject)
        dso.RequiredFilters = GetAdminParameters(dso, False)
        Dim fixedParams As New ngParameterCollection
        For Each param As ngParameter In dso.RequiredFilters
            If param.ParamType = ngParameter.ParameterType.Fixed Then fixedParams.Add(param)
        Next
        dso.AdminParameters = fixedParams
    End Sub

    Public Function GetFixedAdminParameters(ByVal ObjectID As Integer) As ngParameterCollection
        Dim dso As AHDataSourceObject = GetObjectDetails(ObjectID)
        If IsNothing(dso) Then Return New ngParameterCollection
        Return dso.AdminParameters
    End Function

    ''' <summary>
    ''' Adds the fixed admin parameters of an object to a query as admin criteria, keyed by the
    ''' object, nulls included when bIncludeNulls (the object sits on the outer side of a join),
    ''' and passes its required filters on as SQL parameters.
    ''' </summary>
    Public Sub AdminParamHandler(ByVal dsObj As AHDataSourceObject, ByVal bIncludeNulls As Boolean, ByVal Query As ahSQLBuilderBase)
        If IsNothing(dsObj.AdminParameters) Then SetAdminParametersForObject(dsObj)
        For Each param As ngParameter In dsObj.AdminParameters
            If IsNothing(param.Column) Then Continue For
            Dim term As SQLTerm
            If param.Column.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                term = New SQLCalculatedColumn(param.Column.UniqueColumnAlias, param.Column.DataType)
            Else
                term = New SQLColumn(param.Column.UniqueColumnAlias, param.Column.DataType)
            End If
            Query.AddAdminCriterion(term, param.BitCmd, param.Operator.InvariantName, param.Values, False, False, param.IgnoreTime, param.Level, dsObj.ObjectKey, bIncludeNulls)
        Next
        Dim required As New ngParameterCollection
        For Each param As ngParameter In dsObj.RequiredFilters
            If param.ParamType <> ngParameter.ParameterType.Fixed Then required.Add(param)
        Next
        If required.Count > 0 Then Query.AddSQLParameters(required)
    End Sub

#End Region

#Region "Classes and data formats"

    ''' <summary>
    ''' The appearance class row (ClassID, Class, FriendlyName) by ID; Nothing when unknown.
    ''' </summary>
    Public Function GetClass(ByVal ClassID As Integer) As DataRow
        Return GetRow("SELECT ClassID, Class, FriendlyName, Description FROM Classes WHERE ClassID = @ID", "ID", ClassID)
    End Function

    ''' <summary>
    ''' A numeric text is a ClassID and gives the class row (as GetClass(Integer), for settings that
    ''' store an ID); any other text is a friendly name and gives that appearance's CSS class, ""
    ''' when unknown.
    ''' </summary>
    Public Function GetClass(ByVal FriendlyName As String) As Object
        Dim nClassID As Integer
        If Integer.TryParse(FriendlyName, nClassID) Then Return GetClass(nClassID)
        Dim o As Object = GetScalar("SELECT Class FROM Classes WHERE UPPER(FriendlyName) = UPPER(@Name)", "Name", FriendlyName)
        Return If(IsNothing(o), "", o.ToString)
    End Function

    ''' <summary>
    ''' The ID of the appearance with this friendly name; 0 when unknown.
    ''' </summary>
    Public Function GetClassID(ByVal FriendlyName As String) As Integer
        Return GetInteger("SELECT ClassID FROM Classes WHERE UPPER(FriendlyName) = UPPER(@Name)", "Name", FriendlyName)
    End Function

    Public Function GetDataFormats() As DataTable
        Return SetKey(GetTable("SELECT FormatID, FormatKey, FormatName, Format, Internal, AppliesTo, Explanation, ExampleBefore, ExampleAfter, IsAvailable, SortOrder FROM DataFormats ORDER BY SortOrder",
                               "DataFormats"), "FormatID")
    End Function

#End Region

End Class
