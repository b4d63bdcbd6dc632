Imports System.Xml

''' <summary>
''' Relationships (JoinRelation) between two objects of a database and their column pairs
''' (JoinRelationDetails). A relation reads Object1 [Relation] Object2; AutoReverse lets it be
''' followed from Object2 back to Object1 (direction 1). JoinType 1 marks an automatic join.
''' </summary>
Partial Public Class ahMetadata

    Private Const RelationSelect As String = "SELECT j.JoinRelationID, j.DatabaseID, j.ObjectID1, j.ObjectID2, j.Relation, j.RelationName, j.ObjectLabel1, j.ObjectLabel2, j.JoinType, " &
        "j.HideJoin, j.AutoReverse, j.Description, o1.DatabaseID AS Object1DatabaseID, o1.ObjectSchema AS Object1Schema, o1.ObjectName AS Object1Name, o1.Description AS Object1Label, " &
        "o2.DatabaseID AS Object2DatabaseID, o2.ObjectSchema AS Object2Schema, o2.ObjectName AS Object2Name, o2.Description AS Object2Label " &
        "FROM JoinRelation j INNER JOIN Objects o1 ON o1.ObjectID = j.ObjectID1 INNER JOIN Objects o2 ON o2.ObjectID = j.ObjectID2"

    Private Const DetailSelect As String = "SELECT d.JoinRelationDetailsID, d.JoinRelationID, d.ColumnID1, d.ColumnID2, c1.ColumnName AS Column1Name, c2.ColumnName AS Column2Name, " &
        "c1.Description AS Column1Label, c2.Description AS Column2Label FROM JoinRelationDetails d " &
        "INNER JOIN Columns c1 ON c1.ColumnID = d.ColumnID1 INNER JOIN Columns c2 ON c2.ColumnID = d.ColumnID2"

    Private Shared Function QualifiedName(ByVal sSchema As Object, ByVal sName As Object) As String
        If IsDBNull(sSchema) OrElse String.IsNullOrEmpty(sSchema.ToString) Then Return sName.ToString
        Return sSchema.ToString & "." & sName.ToString
    End Function

    Private Shared Sub AddQualifiedNames(ByVal dt As DataTable)
        dt.Columns.Add("QUALIFIEDOBJECT1", GetType(String))
        dt.Columns.Add("QUALIFIEDOBJECT2", GetType(String))
        For Each dr As DataRow In dt.Rows
            dr("QUALIFIEDOBJECT1") = QualifiedName(dr("Object1Schema"), dr("Object1Name"))
            dr("QUALIFIEDOBJECT2") = QualifiedName(dr("Object2Schema"), dr("Object2Name"))
        Next
    End Sub

    ''' <summary>
    ''' The relationships of a database with the names of both objects.
    ''' </summary>
    Public Function GetRelations(ByVal DatabaseID As Integer) As DataTable
        Dim dt As DataTable = GetTable(RelationSelect & " WHERE j.DatabaseID = @ID ORDER BY j.RelationName", "Relations", "ID", DatabaseID)
        AddQualifiedNames(dt)
        Return SetKey(dt, "JoinRelationID")
    End Function

    ''' <summary>
    ''' The relationship's row with the names of both objects; Nothing when unknown.
    ''' </summary>
    Public Function GetJoin(ByVal RelationID As Integer) As DataRow
        Return GetRow(RelationSelect & " WHERE j.JoinRelationID = @ID", "ID", RelationID)
    End Function

    ''' <summary>
    ''' The column pairs of a relationship in the order they were saved.
    ''' </summary>
    Public Function GetRelationsGroup(ByVal RelationID As Integer) As DataTable
        Return GetTable(DetailSelect & " WHERE d.JoinRelationID = @ID ORDER BY d.JoinRelationDetailsID", "JoinColumns", "ID", RelationID)
    End Function

    ''' <summary>
    ''' The relationship as two tables: "Relationship" (its row) and "JoinColumns" (its column pairs
    ''' with the column names).
    ''' </summary>
    Public Function SelectJoin(ByVal RelationID As Object) As DataSet
        Dim ds As New DataSet("Join")
        ds.Tables.Add(GetTable(RelationSelect & " WHERE j.JoinRelationID = @ID", "Relationship", "ID", ToInt(RelationID)))
        ds.Tables.Add(GetRelationsGroup(ToInt(RelationID)))
        Return ds
    End Function

    ''' <summary>
    ''' Relationships that start at the object, and those that end at it and may be reversed, with
    ''' QUALIFIEDOBJECT1/2 names.
    ''' </summary>
    Public Function GetObjectRelationsWithReverse(ByVal ObjectID As Integer) As DataTable
        Dim dt As DataTable = GetTable(RelationSelect & " WHERE j.ObjectID1 = @ID OR (j.ObjectID2 = @ID AND j.AutoReverse = 1) ORDER BY j.JoinRelationID", "Relations", "ID", ObjectID)
        AddQualifiedNames(dt)
        Return dt
    End Function

    ''' <summary>
    ''' The objects that can be joined to an object: through relationships starting at it (direction
    ''' 0) and through reversible ones ending at it (direction 1), except the relationship it was
    ''' itself reached through and hidden joins. Objects the roles (comma-separated IDs) may not see
    ''' are left out, unless the roles include role 1. Columns ObjectID, JoinRelationID,
    ''' JoinDirection, RelationName, ObjectLabel.
    ''' </summary>
    Public Function GetExtendedJoinsForObject(ByVal Roles As String, ByVal ObjectID As String, ByVal DatabaseID As Integer, ByVal RelationID As String) As DataTable
        Dim dtJoins As New DataTable("Joins")
        dtJoins.Columns.Add("ObjectID", GetType(Integer))
        dtJoins.Columns.Add("JoinRelationID", GetType(Integer))
        dtJoins.Columns.Add("JoinDirection", GetType(Integer))
        dtJoins.Columns.Add("RelationName", GetType(String))
        dtJoins.Columns.Add("ObjectLabel", GetType(String))
        Dim roleIDs As List(Of Integer) = ToIDList(Roles)
        Dim denied As New List(Of Integer)
        If Not roleIDs.Contains(1) Then
            Dim args As New List(Of Object)
            For Each dr As DataRow In GetTable("SELECT ObjectID FROM RoleObjects WHERE AccessType = 0 AND RoleID IN (" & InList("R", roleIDs, args) & ")", "Denied", args.ToArray).Rows
                denied.Add(CInt(dr("ObjectID")))
            Next
        End If
        Dim nObjectID As Integer = ToInt(ObjectID)
        Dim nCameThrough As Integer = ToInt(RelationID)
        Dim dt As DataTable = GetTable(RelationSelect & " WHERE (j.ObjectID1 = @ID OR (j.ObjectID2 = @ID AND j.AutoReverse = 1)) AND COALESCE(j.HideJoin, 0) = 0 AND j.DatabaseID = @DatabaseID ORDER BY j.RelationName",
                                       "Relations", "ID", nObjectID, "DatabaseID", DatabaseID)
        For Each dr As DataRow In dt.Rows
            If CInt(dr("JoinRelationID")) = nCameThrough Then Continue For
            Dim bForward As Boolean = (CInt(dr("ObjectID1")) = nObjectID)
            Dim nOther As Integer = CInt(If(bForward, dr("ObjectID2"), dr("ObjectID1")))
            If denied.Contains(nOther) Then Continue For
            Dim oLabel As Object = If(bForward, dr("ObjectLabel2"), dr("ObjectLabel1"))
            dtJoins.Rows.Add(nOther, dr("JoinRelationID"), If(bForward, 0, 1), dr("RelationName").ToString, If(IsDBNull(oLabel), "", oLabel.ToString))
        Next
        Return dtJoins
    End Function

    ''' <summary>
    ''' The automatic joins (JoinType 1) with all their fields.
    ''' </summary>
    Public Function GetAllAutomaticJoins() As DataTable
        Return GetTable(RelationSelect & " WHERE j.JoinType = 1 ORDER BY j.JoinRelationID", "AutomaticJoins")
    End Function

    Public Function InsertRelation(ByVal DatabaseID As Integer, ByVal ObjectID1 As Integer, ByVal ObjectID2 As Integer, ByVal Relation As String, ByVal RelationName As String,
                                   ByVal ObjectLabel1 As String, ByVal ObjectLabel2 As String, ByVal AutoReverse As Integer, ByVal JoinType As Integer) As Integer
        Return InsertRow("INSERT INTO JoinRelation (DatabaseID, ObjectID1, ObjectID2, Relation, RelationName, ObjectLabel1, ObjectLabel2, AutoReverse, JoinType, HideJoin) " &
                         "VALUES (@DatabaseID, @ObjectID1, @ObjectID2, @Relation, @RelationName, @Label1, @Label2, @AutoReverse, @JoinType, 0)", "JoinRelation", "JoinRelationID",
                         "DatabaseID", DatabaseID, "ObjectID1", ObjectID1, "ObjectID2", ObjectID2, "Relation", Relation, "RelationName", RelationName,
                         "Label1", ObjectLabel1, "Label2", ObjectLabel2, "AutoReverse", AutoReverse, "JoinType", JoinType)
    End Function

    Public Sub UpdateRelation(ByVal RelationID As Integer, ByVal DatabaseID As Integer, ByVal ObjectID1 As Integer, ByVal ObjectID2 As Integer, ByVal Relation As String,
                              ByVal RelationName As String, ByVal ObjectLabel1 As String, ByVal ObjectLabel2 As String, ByVal AutoReverse As Integer, ByVal JoinType As Integer)
        Execute("UPDATE JoinRelation SET DatabaseID = @DatabaseID, ObjectID1 = @ObjectID1, ObjectID2 = @ObjectID2, Relation = @Relation, RelationName = @RelationName, " &
                "ObjectLabel1 = @Label1, ObjectLabel2 = @Label2, AutoReverse = @AutoReverse, JoinType = @JoinType WHERE JoinRelationID = @ID",
                "DatabaseID", DatabaseID, "ObjectID1", ObjectID1, "ObjectID2", ObjectID2, "Relation", Relation, "RelationName", RelationName,
                "Label1", ObjectLabel1, "Label2", ObjectLabel2, "AutoReverse", AutoReverse, "JoinType", JoinType, "ID", RelationID)
    End Sub

    ''' <summary>
    ''' Removes a relationship and its column pairs; cascading filters that went through it lose the
    ''' link. False with a message when there was no such relationship.
    ''' </summary>
    Public Function RemoveRelation(ByVal RelationID As Integer, ByRef ReturnedMessage As String) As Boolean
        Execute("DELETE FROM JoinRelationDetails WHERE JoinRelationID = @ID", "ID", RelationID)
        Execute("UPDATE CascadingFilters SET JoinRelationID = 0 WHERE JoinRelationID = @ID", "ID", RelationID)
        If Execute("DELETE FROM JoinRelation WHERE JoinRelationID = @ID", "ID", RelationID) = 0 Then
            ReturnedMessage = "Relationship " & RelationID.ToString & " does not exist."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Inserts a column pair when DetailID is not positive, else updates that pair; returns its ID.
    ''' </summary>
    Public Function SaveRelationDetail(ByVal DetailID As Integer, ByVal RelationID As Integer, ByVal ColumnID1 As Integer, ByVal ColumnID2 As Integer) As Integer
        If DetailID <= 0 Then
            Return InsertRow("INSERT INTO JoinRelationDetails (JoinRelationID, ColumnID1, ColumnID2) VALUES (@RelationID, @ColumnID1, @ColumnID2)", "JoinRelationDetails", "JoinRelationDetailsID",
                             "RelationID", RelationID, "ColumnID1", ColumnID1, "ColumnID2", ColumnID2)
        End If
        Execute("UPDATE JoinRelationDetails SET JoinRelationID = @RelationID, ColumnID1 = @ColumnID1, ColumnID2 = @ColumnID2 WHERE JoinRelationDetailsID = @ID",
                "RelationID", RelationID, "ColumnID1", ColumnID1, "ColumnID2", ColumnID2, "ID", DetailID)
        Return DetailID
    End Function

    ''' <summary>
    ''' Removes the column pairs whose IDs are listed (comma separated).
    ''' </summary>
    Public Sub RemoveRelationDetail(ByVal DetailIDs As String)
        Dim ids As List(Of Integer) = ToIDList(DetailIDs)
        If ids.Count = 0 Then Return
        Dim args As New List(Of Object)
        Execute("DELETE FROM JoinRelationDetails WHERE JoinRelationDetailsID IN (" & InList("D", ids, args) & ")", args.ToArray)
    End Sub

    ''' <summary>
    ''' True when no other relationship (RelationID excluded) of the same kind joins this column
    ''' pair of the two objects, in either direction. Otherwise the IDs of the relationships that do
    ''' are appended to KeyList (comma separated) for IsRelationshipEqual.
    ''' </summary>
    Public Function IsRelationshipUnique(ByVal Relation As String, ByVal MainObjectID As Integer, ByVal MainColumnID As Integer, ByVal JoinedObjectID As Integer,
                                         ByVal JoinedColumnID As Integer, ByVal RelationID As Integer, ByRef KeyList As String) As Boolean
        Dim dt As DataTable = GetTable("SELECT DISTINCT j.JoinRelationID FROM JoinRelation j INNER JOIN JoinRelationDetails d ON d.JoinRelationID = j.JoinRelationID " &
                                       "WHERE j.JoinRelationID <> @RelationID AND j.Relation = @Relation AND (" &
                                       "(j.ObjectID1 = @Main AND j.ObjectID2 = @Joined AND d.ColumnID1 = @MainColumn AND d.ColumnID2 = @JoinedColumn) OR " &
                                       "(j.ObjectID1 = @Joined AND j.ObjectID2 = @Main AND d.ColumnID1 = @JoinedColumn AND d.ColumnID2 = @MainColumn))", "Matches",
                                       "RelationID", RelationID, "Relation", Relation, "Main", MainObjectID, "Joined", JoinedObjectID, "MainColumn", MainColumnID, "JoinedColumn", JoinedColumnID)
        If dt.Rows.Count = 0 Then Return True
        For Each dr As DataRow In dt.Rows
            KeyList &= dr("JoinRelationID").ToString & ","
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when one relationship of KeyList matched every one of the PairCount column pairs and
    ''' has no other pairs, i.e. an equal relationship exists.
    ''' </summary>
    Public Function IsRelationshipEqual(ByVal KeyList As String, ByVal PairCount As Integer) As Boolean
        Dim counts As New Dictionary(Of Integer, Integer)
        For Each nID As Integer In ToIDList(KeyList)
            counts(nID) = If(counts.ContainsKey(nID), counts(nID), 0) + 1
        Next
        For Each kv As KeyValuePair(Of Integer, Integer) In counts
            If kv.Value >= PairCount AndAlso GetInteger("SELECT COUNT(*) FROM JoinRelationDetails WHERE JoinRelationID = @ID", "ID", kv.Key) = PairCount Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Catalogs (Type E) whose definition goes through the relationship; with bReverseOnly only
    ''' those that follow it backwards (RelationDirection 1). Columns ObjectID, ObjectName.
    ''' </summary>
    Public Function GetCatalogsUsingThisRelationship(ByVal RelationID As Object, ByVal bReverseOnly As Boolean) As DataTable
        Dim nRelationID As Integer = ToInt(RelationID)
        Dim dt As DataTable = GetTable("SELECT ObjectID, ObjectName, Definition FROM Objects WHERE Type = 'E'", "Catalogs")
        For i As Integer = dt.Rows.Count - 1 To 0 Step -1
            Dim bUses As Boolean = False
            Try
                Dim xml As New XmlDocument
                xml.XmlResolver = Nothing
                xml.LoadXml(dt.Rows(i)("Definition").ToString)
                For Each ele As XmlElement In xml.SelectNodes("//DataSource[@RelationID]")
                    If ToInt(ele.GetAttribute("RelationID")) = nRelationID AndAlso (Not bReverseOnly OrElse ele.GetAttribute("RelationDirection") = "1") Then bUses = True
                Next
            Catch ex As XmlException
                ' A catalog without a readable definition uses no relationship.
            End Try
            If Not bUses Then dt.Rows.RemoveAt(i)
        Next
        dt.Columns.Remove("Definition")
        Return dt
    End Function

    ''' <summary>
    ''' Checks the relationship a saved report definition names. True when RelationID still joins
    ''' the named objects on the named columns. Otherwise a relationship of the same kind between
    ''' the same objects and columns is looked for: when found, RelationID, Direction and
    ''' RelDirection are set to it (its ID is added to AddedRelations) and False is returned; when
    ''' none is found RelationID becomes "0" (broken) and False is returned. Rel receives the kind of
    ''' join of the relationship used.
    ''' </summary>
    Public Function VerifyRelation(ByRef Direction As String, ByVal Object1Schema As String, ByVal Object1Name As String, ByVal Object2Schema As String, ByVal Object2Name As String,
                                   ByVal JoinColumns As JoinColumns, ByVal Relationship As String, ByRef RelationID As String, ByRef Rel As String, ByRef RelDirection As String,
                                   ByVal SavedDirection As String, ByVal Object1DatabaseID As String, ByVal Object2DatabaseID As String, ByVal AddedRelations As ArrayList) As Boolean
        Dim dsJoin As DataSet = SelectJoin(RelationID)
        If dsJoin.Tables("Relationship").Rows.Count > 0 AndAlso RelationMatches(dsJoin, Object1Schema, Object1Name, Object2Schema, Object2Name, JoinColumns, False) Then
            Rel = dsJoin.Tables("Relationship").Rows(0)("Relation").ToString
            Return True
        End If
        Dim dtCandidates As DataTable = GetTable(RelationSelect & " WHERE ((UPPER(o1.ObjectName) = UPPER(@Name1) AND UPPER(o2.ObjectName) = UPPER(@Name2)) OR " &
                                                 "(UPPER(o1.ObjectName) = UPPER(@Name2) AND UPPER(o2.ObjectName) = UPPER(@Name1))) AND (@Relation = '' OR j.Relation = @Relation) " &
                                                 "AND (o1.DatabaseID = @DB1 OR o1.DatabaseID = @DB2) ORDER BY j.JoinRelationID", "Candidates",
                                                 "Name1", Object1Name, "Name2", Object2Name, "Relation", If(Relationship, ""), "DB1", ToInt(Object1DatabaseID), "DB2", ToInt(Object2DatabaseID))
        For Each dr As DataRow In dtCandidates.Rows
            Dim dsCandidate As DataSet = SelectJoin(dr("JoinRelationID"))
            For Each bReversed As Boolean In New Boolean() {False, True}
                If RelationMatches(dsCandidate, Object1Schema, Object1Name, Object2Schema, Object2Name, JoinColumns, bReversed) Then
                    RelationID = dr("JoinRelationID").ToString
                    Direction = If(bReversed, If(SavedDirection = "1", "0", "1"), If(String.IsNullOrEmpty(SavedDirection), "0", SavedDirection))
                    RelDirection = Direction
                    Rel = dr("Relation").ToString
                    If Not IsNothing(AddedRelations) AndAlso Not AddedRelations.Contains(RelationID) Then AddedRelations.Add(RelationID)
                    Return False
                End If
            Next
        Next
        RelationID = "0"
        Return False
    End Function

    Private Shared Function RelationMatches(ByVal dsJoin As DataSet, ByVal Schema1 As String, ByVal Name1 As String, ByVal Schema2 As String, ByVal Name2 As String,
                                            ByVal JoinColumns As JoinColumns, ByVal bReversed As Boolean) As Boolean
        Dim drJoin As DataRow = dsJoin.Tables("Relationship").Rows(0)
        Dim s1 As String = If(bReversed, "2", "1")
        Dim s2 As String = If(bReversed, "1", "2")
        If Not String.Equals(drJoin("Object" & s1 & "Name").ToString, Name1, StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(drJoin("Object" & s2 & "Name").ToString, Name2, StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(drJoin("Object" & s1 & "Schema").ToString, If(Schema1, ""), StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(drJoin("Object" & s2 & "Schema").ToString, If(Schema2, ""), StringComparison.OrdinalIgnoreCase) Then Return False
        Dim dtColumns As DataTable = dsJoin.Tables("JoinColumns")
        If dtColumns.Rows.Count <> JoinColumns.Count Then Return False
        For Each jo As JoinOn In JoinColumns
            Dim bFound As Boolean = False
            For Each drColumn As DataRow In dtColumns.Rows
                If String.Equals(drColumn("Column" & s1 & "Name").ToString, jo.Column1, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(drColumn("Column" & s2 & "Name").ToString, jo.Column2, StringComparison.OrdinalIgnoreCase) Then bFound = True
            Next
            If Not bFound Then Return False
        Next
        Return True
    End Function

End Class
