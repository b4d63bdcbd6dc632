' Models one node of a tree of data-source objects: a database object with its columns, plus the
' objects joined to it, each joined object being another node reached through a relationship ID
' and direction. Nearly every method recurses depth-first over JoinedObjects, checking this node
' before its children in list order, so lookups return the first match in that order.
' AddJoinsToQuery reads each column's ResolvedColumnDefinition, which
' ResolveObjectColumnDefinitions fills in, and honours IncludeInJoin, which Cleanup sets. So
' aliases, then resolution, then cleanup should happen before joins are emitted. XML methods write
' the tree out for storage or display and rebuild a tree from elements.
Imports System.Text.RegularExpressions

<Serializable> _
Public Class AHDataSourceObject

    ''' <summary>
    ''' Opening and closing delimiters that enclose each part of a column reference inside formula
    ''' definitions. ProcedureName also uses them to enclose schema and object names.
    ''' </summary>
    Private Const BRCT_OPN As String = "«"
    Private Const BRCT_CLS As String = "»"
    ''' <summary>
    ''' Separator between the two bracketed parts of a reference such as «key».«name». The resolver
    ''' tries this first and falls back to a bare period.
    ''' </summary>
    Private Const BRCT_PRD_BRCT As String = "».«"

    ''' <summary>
    ''' Connection the object belongs to; its type drives alias casing and parameter syntax, and its
    ''' ID is compared across joined objects in UseInfoJoins.
    ''' </summary>
    Private myDatabase As DatabaseConnection
    Public ObjectKey As String
    Public ObjectID As Integer
    ''' <summary>
    ''' Zero means no relationship to a parent; GetDataSourceElement skips the relationship lookup
    ''' in that case.
    ''' </summary>
    Public RelationID As Integer = 0
    ''' <summary>
    ''' When 1, the relationship's column 1 belongs to the joined object and column 2 to the parent,
    ''' so join code swaps ColumnID1 and ColumnID2; any other value keeps them as listed.
    ''' </summary>
    Public RelationDirection As Integer = 0
    Public ObjectSchema As String
    Public ObjectName As String
    Public ObjectLabel As String
    Public ObjectType As String
    ' F=FTI, T=Table, V=View
    Public ObjectDefinition As String
    'Used with interface
    Public ObjectIDChanged As Boolean = False
    ''' <summary>
    ''' The Orig* values hold the identity the object had before its ID changed. While
    ''' ObjectIDChanged is True, key and identifier lookups match these instead of the current
    ''' values.
    ''' </summary>
    Public OrigObjectKey As String = ""
    Public OrigObjectID As Integer = 0
    Public OrigRelationID As Integer = 0
    Public OrigRelationDirection As Integer = 0


    'Show that Database contains a reference in it's metadata, that
    'does not exist in the database anymore.
    Public Broken As Boolean = False
    ''' <summary>
    ''' A hidden object, together with its whole subtree, is left out of GetAvailableObjects.
    ''' </summary>
    Public Hidden As Boolean = False

    'If this is used in the WHERE Clause, then it is not used in the join,
    'then we have to determine whether it is necessary or not.
    Public IncludeInJoin As Boolean = True
    ''' <summary>
    ''' Set by AddJoinsToQuery on whichever side of an outer join can produce rows with no related
    ''' values; ResetNullParameters clears it.
    ''' </summary>
    Public IncludeNullsInAdminParams As Boolean = False

    ''' <summary>
    ''' Preferred alias from SetObjectAlias; when empty, SetUniqueAliases builds one from ObjectID.
    ''' </summary>
    Private myObjectAlias As String
    'Unused when creating DataSource, but used for related stored proc objects.
    Private myUniqueObjectAlias As String = ""

    ''' <summary>
    ''' Holds AHDataSourceColumn instances; AddColumn also points each one back at this object.
    ''' </summary>
    Private myColumns As New ArrayList
    ''' <summary>
    ''' Child AHDataSourceObject nodes joined to this one; this list is what makes the structure a
    ''' tree.
    ''' </summary>
    Private myJoinedObjects As New ArrayList
    ''' <summary>
    ''' Object whose tree is consulted for "E" objects: table source, table type, extended column
    ''' formulas and extra joins all delegate to it.
    ''' </summary>
    Private myCatalogDefPrimaryObject As AHDataSourceObject = Nothing
    Private myAdminParameters As ngParameterCollection = Nothing
    Private myRequiredFilters As ngParameterCollection = Nothing

#Region " Properties "
    Public Property Database() As DatabaseConnection
        Get
            Return myDatabase
        End Get
        Set(ByVal Value As DatabaseConnection)
            myDatabase = Value
        End Set
    End Property
    Public ReadOnly Property Columns() As ArrayList
        Get
            Return myColumns
        End Get
    End Property
    Public Property AdminParameters() As ngParameterCollection
        Get
            Return myAdminParameters
        End Get
        Set(ByVal Value As ngParameterCollection)
            myAdminParameters = Value
        End Set
    End Property

    'Stored procedures can have a filters for authentication on underlying tables. 
    'This will allow us to throw an authentication error to the server.
    Public Property RequiredFilters() As ngParameterCollection
        Get
            Return myRequiredFilters
        End Get
        Set(ByVal Value As ngParameterCollection)
            myRequiredFilters = Value
        End Set
    End Property

    'This indicates that we have derived this object from a catalog entry
    Public Property CatalogPrimaryObject() As AHDataSourceObject
        Get
            Return myCatalogDefPrimaryObject
        End Get
        Set(ByVal Value As AHDataSourceObject)
            myCatalogDefPrimaryObject = Value
        End Set
    End Property

    Public ReadOnly Property JoinedObjects() As ArrayList
        Get
            Return myJoinedObjects
        End Get
    End Property

    ''' <summary>
    ''' Empty until SetUniqueAliases runs; after that it is unique across every object and column
    ''' sharing the same used-alias list.
    ''' </summary>
    Public ReadOnly Property UniqueObjectAlias() As String
        Get
            Return myUniqueObjectAlias
        End Get
    End Property

    ''' <summary>
    ''' Identity string built from object ID, relation ID and direction; for ObjectID 12, RelationID
    ''' 5 and direction 1 it gives "12_5_1".
    ''' </summary>
    Public ReadOnly Property GetOldObjectIdentifier() As String
        Get
            Return ObjectID.ToString & "_" & RelationID.ToString & "_" & RelationDirection.ToString
        End Get
    End Property


    ''' <summary>
    ''' Same format as GetOldObjectIdentifier, but built from the Orig* values kept after an ID
    ''' change.
    ''' </summary>
    Public ReadOnly Property GetOldOriginalObjectIdentifier() As String
        Get
            Return OrigObjectID.ToString & "_" & OrigRelationID.ToString & "_" & OrigRelationDirection.ToString
        End Get
    End Property

    ''' <summary>
    ''' "VV" objects yield their stored definition text and "E" objects delegate to
    ''' CatalogPrimaryObject, which must be set. Every other type yields FullObjectName, including a
    ''' parameter list for "F" objects.
    ''' </summary>
    Public ReadOnly Property GetTableSource(ByVal ConType As ahUtility.ConnectionType) As String
        'This property returns the object, or the stored object query if object is stored procedure
        'This property will disregard extended objects, and should not be used in joins.
        Get
            If ObjectType = "VV" Then
                Return ObjectDefinition
            ElseIf ObjectType = "E" Then
                Return CatalogPrimaryObject.GetTableSource(ConType)
            Else
                Return FullObjectName()
            End If
        End Get
    End Property

    ''' <summary>
    ''' "V" for "VV" objects, the catalog object's answer for "E" objects, and "N" for everything
    ''' else.
    ''' </summary>
    Public ReadOnly Property GetTableType() As String
        Get
            If ObjectType = "VV" Then
                Return "V"
            ElseIf ObjectType = "E" Then
                Return CatalogPrimaryObject.GetTableType
            Else
                Return "N"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Comma-separated IDs of columns that are used and not restricted, with a trailing comma;
    ''' columns 12 and 15 give "12,15,". ObjectID -2 and -1 always return an empty string.
    ''' </summary>
    Public ReadOnly Property UsedColumns() As String
        Get
            Dim sUsedColumns As String = String.Empty
            Select Case ObjectID
                Case -2, -1
                    'Do nothing
                Case Else
                    Dim dsCol As AHDataSourceColumn
                    For Each dsCol In myColumns
                        If dsCol.Used And Not dsCol.Restricted Then
                            sUsedColumns &= dsCol.ColumnID & ","
                        End If
                    Next
            End Select
            Return sUsedColumns
        End Get
    End Property

    ''' <summary>
    ''' True as soon as one column is used and not restricted; an object with no columns is never
    ''' used.
    ''' </summary>
    Public ReadOnly Property Used() As Boolean
        Get
            Dim blnUsed As Boolean = False
            For Each dsCol As AHDataSourceColumn In myColumns
                If dsCol.Used And Not dsCol.Restricted Then
                    blnUsed = True
                    Exit For
                End If
            Next
            Return blnUsed
        End Get
    End Property

#End Region

#Region " Public Subs/Functions "

    ''' <summary>
    ''' Setting ParentObject first matters because formula resolution and join building read the
    ''' column's parent to pick the notation and the joined table.
    ''' </summary>
    Public Sub AddColumn(ByVal col As AHDataSourceColumn)
        col.ParentObject = Me
        myColumns.Add(col)
    End Sub

    ''' <summary>
    ''' Two passes: the first matches columns whose ID changed by their original ID, and the second
    ''' matches current IDs. A column whose OrigColumnID is 10 and whose ColumnID is now 14 is found
    ''' by either 10 or 14, but an original-ID match always wins over a current-ID match.
    ''' </summary>
    Public Function GetColumnByID(ByVal ColID As Integer) As AHDataSourceColumn
        For Each dsCol As AHDataSourceColumn In Columns
            If dsCol.bColumnIDChanged And dsCol.OrigColumnID = ColID Then
                Return dsCol
            End If
        Next
        For Each dsCol As AHDataSourceColumn In Columns
            If dsCol.ColumnID = ColID Then
                Return dsCol
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a DataSource element for this node and its subtree. When RelationID is set, the
    ''' relationship row and its join-column rows are fetched through DBInfo.SelectJoin, which must
    ''' return the relationship in table 0 and the join columns in table 1.
    ''' </summary>
    Public Function GetDataSourceElement(ByRef xmlDoc As Xml.XmlDocument, ByRef DBInfo As ahMetadata) As System.Xml.XmlElement
        Dim sObject1DatabaseID As String = String.Empty
        Dim sObject1Schema As String = String.Empty
        Dim sObject1Name As String = String.Empty
        Dim sColumn1Name As String = String.Empty
        Dim sObject2DatabaseID As String = String.Empty
        Dim sObject2Schema As String = String.Empty
        Dim sObject2Name As String = String.Empty
        Dim sColumn2Name As String = String.Empty
        Dim sRelation As String = String.Empty
        Dim dtJoinColumns As DataTable = Nothing
        Dim drJoinOn As DataRow
        Dim eleDataSource, eleJoinColumns, eleJoinOn As System.Xml.XmlElement

        If RelationID <> 0 Then
            Dim dsTables As DataSet = DBInfo.SelectJoin(RelationID.ToString)
            Dim dtJoin As DataTable = dsTables.Tables(0)
            dtJoinColumns = dsTables.Tables(1)
            ' A relation ID with no relationship row aborts the whole export, since the join
            ' description could not be written.
            If dtJoin.Rows.Count = 0 Then Throw New Exception("Relationship with ID=" & RelationID.ToString & ", or any similar relationship cannot be found in the database.")
            Dim drJoin As DataRow = dtJoin.Rows(0)
            ' The first join-column pair goes into attributes on the DataSource element itself;
            ' any further pairs become JoinOn children below.
            drJoinOn = dtJoinColumns.Rows(0)
            sObject1DatabaseID = drJoin("Object1DatabaseID").ToString
            sObject1Schema = drJoin("Object1Schema").ToString
            sObject1Name = drJoin("Object1Name").ToString
            sColumn1Name = drJoinOn("Column1Name").ToString
            sObject2DatabaseID = drJoin("Object2DatabaseID").ToString
            sObject2Schema = drJoin("Object2Schema").ToString
            sObject2Name = drJoin("Object2Name").ToString
            sColumn2Name = drJoinOn("Column2Name").ToString
            sRelation = drJoin("Relation").ToString
        End If

        eleDataSource = xmlDoc.CreateElement("DataSource")
        eleDataSource.SetAttribute("ObjectID", ObjectID.ToString)
        eleDataSource.SetAttribute("ObjectKey", ObjectKey.ToString)
        eleDataSource.SetAttribute("ObjectSchema", ObjectSchema)
        eleDataSource.SetAttribute("ObjectName", ObjectName)
        eleDataSource.SetAttribute("Object1DatabaseID", sObject1DatabaseID)
        eleDataSource.SetAttribute("Object1Schema", sObject1Schema)
        eleDataSource.SetAttribute("Object1Name", sObject1Name)
        eleDataSource.SetAttribute("Column1Name", sColumn1Name)
        eleDataSource.SetAttribute("Object2DatabaseID", sObject2DatabaseID)
        eleDataSource.SetAttribute("Object2Schema", sObject2Schema)
        eleDataSource.SetAttribute("Object2Name", sObject2Name)
        eleDataSource.SetAttribute("Column2Name", sColumn2Name)
        eleDataSource.SetAttribute("Relation", sRelation)
        eleDataSource.SetAttribute("RelationID", RelationID)
        eleDataSource.SetAttribute("RelationDirection", RelationDirection)
        ' Database must be set, because its ID is written for every node.
        eleDataSource.SetAttribute("DatabaseID", Database.ID)

        ' With three join-column rows, row 0 is already on the DataSource attributes, and rows 1
        ' and 2 become two JoinOn elements under JoinColumns.
        If Not IsNothing(dtJoinColumns) AndAlso dtJoinColumns.Rows.Count > 1 Then
            eleJoinColumns = xmlDoc.CreateElement("JoinColumns")
            eleDataSource.AppendChild(eleJoinColumns)
            Dim I As Integer
            For I = 1 To dtJoinColumns.Rows.Count - 1
                drJoinOn = dtJoinColumns.Rows(I)
                eleJoinOn = xmlDoc.CreateElement("JoinOn")
                eleJoinOn.SetAttribute("Column1Name", drJoinOn("Column1Name").ToString)
                eleJoinOn.SetAttribute("Column2Name", drJoinOn("Column2Name").ToString)
                eleJoinColumns.AppendChild(eleJoinOn)
            Next
        End If

        'Recursive to the XML infrastructure to complete data source tree structure.
        Dim dsObj As AHDataSourceObject
        ' Each joined object's element is nested inside its parent's, so the XML mirrors the join
        ' tree.
        For Each dsObj In myJoinedObjects
            eleDataSource.AppendChild(dsObj.GetDataSourceElement(xmlDoc, DBInfo))
        Next
        Return eleDataSource
    End Function

    Public Function ToXML(ByRef xmlDoc As Xml.XmlDocument) As System.Xml.XmlElement
        'This function prepares data sources without joins translation (and is used
        'to display them to users), thus we use the old identifier.
        Dim eleObj As System.Xml.XmlElement
        eleObj = xmlDoc.CreateElement("Object")
        eleObj.SetAttribute("ObjectID", ObjectID.ToString)
        eleObj.SetAttribute("ObjectKey", ObjectKey.ToString)
        eleObj.SetAttribute("ObjectSchema", ObjectSchema)
        eleObj.SetAttribute("ObjectName", ObjectName)
        eleObj.SetAttribute("ObjectIdentifier", GetOldObjectIdentifier)
        Dim eleCols As System.Xml.XmlElement
        eleCols = xmlDoc.CreateElement("Columns")
        For Each dsCol As AHDataSourceColumn In myColumns
            ' Used columns are written, and so are calculated and statistical columns even when
            ' unused; restricted columns are never written.
            If (dsCol.Used Or dsCol.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Or dsCol.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL) And Not dsCol.Restricted Then
                eleCols.AppendChild(dsCol.ToXML(xmlDoc))
            End If
        Next
        eleObj.AppendChild(eleCols)
        Return eleObj
    End Function

    ''' <summary>
    ''' Fills this instance from an element and returns Me, so calls can chain after New. Missing
    ''' ObjectID, RelationID and RelationDirection attributes count as 0, while a non-numeric value
    ''' makes CInt throw.
    ''' </summary>
    Public Function FromXML(ByVal eleObj As Xml.XmlElement) As AHDataSourceObject
        Dim sObjectID As String = eleObj.GetAttribute("ObjectID")
        Dim sObjectSchema As String = eleObj.GetAttribute("ObjectSchema")
        Dim sObjectName As String = eleObj.GetAttribute("ObjectName")
        Dim sRelationID As String = eleObj.GetAttribute("RelationID")
        Dim sRelationDirection As String = eleObj.GetAttribute("RelationDirection")

        If sObjectID = String.Empty Then
            sObjectID = "0"
        End If

        If sRelationID = String.Empty Then
            sRelationID = "0"
        End If

        If sRelationDirection = String.Empty Then
            sRelationDirection = "0"
        End If

        ObjectID = CInt(sObjectID)
        ObjectKey = eleObj.GetAttribute("ObjectKey")
        ObjectSchema = sObjectSchema
        ObjectName = sObjectName
        RelationID = CInt(sRelationID)
        RelationDirection = CInt(sRelationDirection)

        Dim eleCol As Xml.XmlElement
        ' Columns are read from Columns/Column child elements, each parsed by its own FromXML.
        For Each eleCol In eleObj.SelectNodes("Columns/Column")
            Dim col As New AHDataSourceColumn
            myColumns.Add(col.FromXML(eleCol))
        Next

        ' Nested DataSource elements become joined objects, recursively rebuilding the subtree.
        For Each eleCol In eleObj.SelectNodes("DataSource")
            Dim dsObj As New AHDataSourceObject
            myJoinedObjects.Add(dsObj.FromXML(eleCol))
        Next
        Return Me
    End Function

    ''' <summary>
    ''' Schema-qualified display name, e.g. schema "s" and name "t" give "s.t"; with no schema only
    ''' the name is returned.
    ''' </summary>
    Public Function QualifiedObjectName() As String
        ' This function returns a qualified value of the object name, for display reasons.
        If String.IsNullOrEmpty(ObjectSchema) Then
            Return ObjectName
        Else
            Return ObjectSchema & "." & ObjectName
        End If
    End Function

    ''' <summary>
    ''' Name used in FROM and JOIN text. For "F" objects with a database it appends one placeholder
    ''' per RequiredFilters entry, so RequiredFilters is expected to be set for them.
    ''' </summary>
    Public Function FullObjectName() As String
        'Objects like Informix FTI have special names (ie. function, etc.).
        'We have to define a '?' for each parameter.
        Dim strFromSQL As String
        If String.IsNullOrEmpty(ObjectSchema) Then
            strFromSQL = ObjectName
        Else
            strFromSQL = ObjectSchema & "." & ObjectName
        End If

        If ObjectType = "F" AndAlso Not IsNothing(Database) Then
            strFromSQL &= "("
            Dim fFirstParam As Boolean = False
            Dim myParam As ngParameter
            For Each myParam In RequiredFilters
                If fFirstParam Then
                    strFromSQL &= ","
                End If
                ' SQL Server gets named parameters and other connection types get positional ones:
                ' filters a and b on "s.fn" give "s.fn(@a,@b)" or "s.fn(?,?)". With no filters the
                ' result is "s.fn()".
                Select Case myDatabase.dbConnectionType
                    Case ahUtility.ConnectionType.CN_TYPE_SQLSERVER
                        strFromSQL &= "@" & myParam.ParamName
                    Case Else
                        strFromSQL &= "?"
                End Select
                fFirstParam = True
            Next
            strFromSQL &= ")"
        End If

        Return strFromSQL
    End Function

    ''' <summary>
    ''' Only "SP" objects get a name; schema "s" and name "p" give the bracketed form «s».«p». Any
    ''' other type returns an empty string.
    ''' </summary>
    Public Function ProcedureName() As String
        Dim sProcName As String = ""
        If ObjectType = "SP" Then
            If String.IsNullOrEmpty(ObjectSchema) Then
                sProcName = BRCT_OPN & ObjectName & BRCT_CLS
            Else
                sProcName = BRCT_OPN & ObjectSchema & BRCT_PRD_BRCT & ObjectName & BRCT_CLS
            End If
        End If
        Return sProcName
    End Function

    ''' <summary>
    ''' Attaches dsObj under the first node, in depth-first order, whose ObjectKey equals
    ''' ParentObjectKey. Returns False and attaches nothing when no node has that key, so callers
    ''' must check the result.
    ''' </summary>
    Public Function AddJoin(ByVal ParentObjectKey As String, ByRef dsObj As AHDataSourceObject) As Boolean
        If ObjectKey = ParentObjectKey Then
            myJoinedObjects.Add(dsObj)
            Return True
        Else
            For Each dsJoinObj As AHDataSourceObject In myJoinedObjects
                If dsJoinObj.AddJoin(ParentObjectKey, dsObj) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Only children are compared with ObjKey, never this node itself. The first child match,
    ''' searched level by level and then recursively, returns that child's key together with all its
    ''' descendants' keys; Nothing means no match.
    ''' </summary>
    Friend Function GetListOfObjectsToBeRemoved(ByVal ObjKey As String) As String()
        'This sub is called from the parent dsObject. We will look in its joined objects.
        'returns an Array that contains the objects that have to be removed.
        Dim bFound As Boolean = False
        Dim dsObj As AHDataSourceObject = Nothing
        For Each dsObj In myJoinedObjects
            If dsObj.ObjectKey = ObjKey Then
                bFound = True
                Exit For
            End If
        Next
        ' bFound guards the use of dsObj, since after a loop that finishes without Exit For the
        ' variable still holds the last element visited.
        If bFound And Not IsNothing(dsObj) Then
            Return dsObj.GetObjectKeys
        Else
            Dim arrObjectsToDelete() As String = Nothing
            For Each dsObj In myJoinedObjects
                arrObjectsToDelete = dsObj.GetListOfObjectsToBeRemoved(ObjKey)
                If Not IsNothing(arrObjectsToDelete) Then
                    Return arrObjectsToDelete
                End If
            Next
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Removing a child from its parent's list drops its whole subtree, because the descendants are
    ''' reachable only through it. Like the key list above, only children of this node are matched.
    ''' </summary>
    Friend Function RemoveDSObject(ByVal ObjKey As String) As Boolean
        'This function removes not only the object, but also any joined objects.
        Dim bFound As Boolean = False
        Dim dsObj As AHDataSourceObject = Nothing
        For Each dsObj In myJoinedObjects
            If dsObj.ObjectKey = ObjKey Then
                bFound = True
                Exit For
            End If
        Next
        If bFound And Not IsNothing(dsObj) Then
            myJoinedObjects.Remove(dsObj)
            Return True
        Else
            For Each dsObj In myJoinedObjects
                If dsObj.RemoveDSObject(ObjKey) Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function

    ''' <summary>
    ''' Counts this node plus every descendant; a root with two children, one of which has a child,
    ''' gives 4.
    ''' </summary>
    Public Function GetObjectsCount() As Integer
        Dim I As Integer = 1
        Dim dsObj As AHDataSourceObject
        For Each dsObj In myJoinedObjects
            I += dsObj.GetObjectsCount
        Next
        Return I
    End Function

    Public Function GetSelectedDSObjectByKey(ByVal ObjKey As String) As AHDataSourceObject
        ' After an ID change the object answers only to its original key, so references saved
        ' before the change still find it; the current key does not match until
        ' ResetOriginalObjectIDs runs.
        If ObjectIDChanged Then
            If OrigObjectKey = ObjKey Then
                Return Me
            End If
        Else
            If ObjectKey = ObjKey Then
                Return Me
            End If
        End If

        For Each dsObj As AHDataSourceObject In myJoinedObjects
            Dim dsFoundObj As AHDataSourceObject = dsObj.GetSelectedDSObjectByKey(ObjKey)
            If Not IsNothing(dsFoundObj) Then
                Return dsFoundObj
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Keys in depth-first pre-order; root A with children B (which has child C) and D gives
    ''' {"A","B","C","D"}.
    ''' </summary>
    Public Function GetObjectKeys() As String()
        Dim arrKeys() As String = {ObjectKey}
        For Each dsObj As AHDataSourceObject In myJoinedObjects
            Dim arrNewKeys() As String = dsObj.GetObjectKeys
            Dim intOldArrSize As Integer = 0
            Dim intNewKeysCount As Integer = arrNewKeys.Length
            If intNewKeysCount > 0 Then
                intOldArrSize = arrKeys.Length
                ' Grows the array by the child's key count and copies the child's keys into the
                ' new tail slots.
                ReDim Preserve arrKeys(intOldArrSize + intNewKeysCount - 1)
                arrNewKeys.CopyTo(arrKeys, intOldArrSize)
            End If
        Next
        Return arrKeys
    End Function

    Public Sub SetObjectAlias(ByVal sAlias As String)
        myObjectAlias = sAlias
    End Sub

    ''' <summary>
    ''' Assigns this object's alias, then its columns', then its joined objects', then its catalog
    ''' object's, all checked against one shared list so no two aliases in the tree collide. The
    ''' list is updated in place, so the same list must be passed for a whole query.
    ''' </summary>
    Public Sub SetUniqueAliases(ByRef alUsedAliases As ArrayList)
        Dim sNewAlias As String = myObjectAlias
        ' Without a preferred alias the ID is used, e.g. ObjectID 7 gives "o7" on Informix or
        ' PostgreSQL and "O7" elsewhere; preferred aliases are lowercased on those two database
        ' types.
        If String.IsNullOrEmpty(sNewAlias) Then
            Select Case Database.DatabaseType
                Case ahUtility.DatabaseType.DB_TYPE_INFORMIX, ahUtility.DatabaseType.DB_TYPE_POSTGRESQL
                    sNewAlias = "o" & ObjectID.ToString
                Case Else
                    sNewAlias = "O" & ObjectID.ToString
            End Select
        Else
            Select Case Database.DatabaseType
                Case ahUtility.DatabaseType.DB_TYPE_INFORMIX, ahUtility.DatabaseType.DB_TYPE_POSTGRESQL
                    sNewAlias = sNewAlias.ToLower(Globalization.CultureInfo.InvariantCulture)
                Case Else
                    'Do nothing
            End Select
        End If

        ' Spaces and tabs are removed before the uniqueness check, so "My Orders" and "MyOrders"
        ' compete for the same alias.
        sNewAlias = sNewAlias.Replace(" ", "").Replace(vbTab, "")
        Dim I As Integer = 1
        Dim sBaseAlias As String = sNewAlias
        ' Each retry appends a counter to the alias chosen above. If "Orders" is taken, the next
        ' tries are "Orders_1", then "Orders_2", and so on.
        While alUsedAliases.Contains(sNewAlias)
            sNewAlias = sBaseAlias & "_" & I.ToString
            I += 1
        End While

        ' A 35-character alias on Oracle is replaced by the first free name in the series "O_1",
        ' "O_2", and so on, dropping the original text entirely.
        If Database.DatabaseType = ahUtility.DatabaseType.DB_TYPE_ORACLE And sNewAlias.Length > 30 Then
            ' Oracle Only allows 30 characters for aliases.
            sNewAlias = "O_1"
            I = 2
            While alUsedAliases.Contains(sNewAlias)
                sNewAlias = "O_" & I.ToString
                I += 1
            End While
        End If

        ' The alias is recorded before the children run, so they can never reuse it.
        myUniqueObjectAlias = sNewAlias
        alUsedAliases.Add(sNewAlias)

        ' Columns take their aliases from the same shared list and are told the database type so
        ' they can apply the same rules.
        For Each dsCol As AHDataSourceColumn In Columns
            dsCol.SetUniqueAliases(alUsedAliases, Database.DatabaseType)
        Next

        For Each dsObj As AHDataSourceObject In JoinedObjects
            dsObj.SetUniqueAliases(alUsedAliases)
        Next

        ' The catalog object's tree also draws from the shared list, because its joins are emitted
        ' into the same query for "E" objects.
        If Not IsNothing(CatalogPrimaryObject) Then
            CatalogPrimaryObject.SetUniqueAliases(alUsedAliases)
        End If
    End Sub

    ''' <summary>
    ''' Stores each column's expanded formula on the column, then repeats the expansion for every
    ''' joined object. AddJoinsToQuery reads these stored results for formula-type join columns.
    ''' </summary>
    Public Sub ResolveObjectColumnDefinitions()
        For Each dsCol As AHDataSourceColumn In Columns
            dsCol.ResolvedColumnDefinition = RecursiveResolveFormulaFromKeyToAlias(dsCol)
        Next

        For Each dsObj As AHDataSourceObject In JoinedObjects
            dsObj.ResolveObjectColumnDefinitions()
        Next
    End Sub

    ''' <summary>
    ''' Clears the changed-ID markers on this object, its columns and every descendant, after which
    ''' lookups use current keys, IDs and identifiers only.
    ''' </summary>
    Public Sub ResetOriginalObjectIDs()
        ObjectIDChanged = False
        OrigObjectKey = ""
        OrigObjectID = 0
        OrigRelationID = 0
        OrigRelationDirection = 0

        For Each dsCol As AHDataSourceColumn In Columns
            dsCol.bColumnIDChanged = False
            dsCol.OrigColumnID = 0
        Next

        For Each dsObj As AHDataSourceObject In JoinedObjects
            dsObj.ResetOriginalObjectIDs()
        Next

    End Sub

    ''' <summary>
    ''' Matches the "ID_relation_direction" identifier, using the original one after an ID change;
    ''' the search is depth-first, this node first.
    ''' </summary>
    Public Function GetSelectedObjectByOldIdentifier(ByVal sOldObjIdentifier As String) As AHDataSourceObject
        If ObjectIDChanged Then
            If GetOldOriginalObjectIdentifier = sOldObjIdentifier Then
                Return Me
            End If
        Else
            If GetOldObjectIdentifier = sOldObjIdentifier Then
                Return Me
            End If
        End If

        For Each dsObj As AHDataSourceObject In JoinedObjects
            Dim dsFoundObj As AHDataSourceObject = dsObj.GetSelectedObjectByOldIdentifier(sOldObjIdentifier)
            If Not IsNothing(dsFoundObj) Then
                Return dsFoundObj
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A column matching both ID and name is returned at once. Otherwise the last column with that
    ''' name is returned, and an ID match alone never counts.
    ''' </summary>
    Public Function GetColumnByIDThenName(ByVal ColumnID As Integer, ByVal ColumnName As String) As AHDataSourceColumn
        Dim dsSoftMatch As AHDataSourceColumn = Nothing
        For Each dsCol As AHDataSourceColumn In Columns
            If dsCol.ColumnID = ColumnID AndAlso dsCol.ColumnName = ColumnName Then
                Return dsCol
            ElseIf dsCol.ColumnName = ColumnName Then
                dsSoftMatch = dsCol
            End If
        Next
        If Not IsNothing(dsSoftMatch) Then
            Return dsSoftMatch
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches this object's columns first, then each joined subtree in order, so a key present in
    ''' several places resolves to the nearest, earliest one.
    ''' </summary>
    Public Function GetColumnByKey(ByVal sKey As String) As AHDataSourceColumn

        For Each dsCol As AHDataSourceColumn In Columns
            If dsCol.ColumnKey = sKey Then
                Return dsCol
            End If
        Next

        Dim dsChildCol As AHDataSourceColumn
        For Each dsObj As AHDataSourceObject In JoinedObjects
            dsChildCol = dsObj.GetColumnByKey(sKey)
            If Not IsNothing(dsChildCol) Then
                Return dsChildCol
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same search order as GetColumnByKey. It is used to resolve user-defined formula references,
    ''' which name columns rather than give IDs.
    ''' </summary>
    Public Function GetColumnByName(ByVal sName As String) As AHDataSourceColumn

        For Each dsCol As AHDataSourceColumn In Columns
            If dsCol.ColumnName = sName Then
                Return dsCol
            End If
        Next

        Dim dsChildCol As AHDataSourceColumn
        For Each dsObj As AHDataSourceObject In JoinedObjects
            dsChildCol = dsObj.GetColumnByName(sName)
            If Not IsNothing(dsChildCol) Then
                Return dsChildCol
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when this node and its whole subtree can be left out of the query: nothing used
    ''' and no admin parameters. Children that can be left out get IncludeInJoin False, which
    ''' AddJoinsToQuery honours when asked for used objects only.
    ''' </summary>
    Friend Function Cleanup() As Boolean
        Dim alJoinedObjsToDelete As New ArrayList


        'Re-initialize include in join flags.
        For Each dsObj As AHDataSourceObject In JoinedObjects
            dsObj.IncludeInJoin = True
        Next

        Dim blnDeleteParent As Boolean = False
        ' Every child is visited even after one is found to be needed, so all removable siblings
        ' still get marked.
        For Each dsObj As AHDataSourceObject In JoinedObjects
            If dsObj.Cleanup Then
                dsObj.IncludeInJoin = False
            Else
                blnDeleteParent = True
            End If
        Next

        If blnDeleteParent Then
            ' Then none of the children objects can be deleted, and none of the children 
            ' objects' parents as well in this tree.
            Return False
        End If

        ' A leaf with no used columns and zero admin parameters returns True; AdminParameters is
        ' expected to be set here, since its Count is read.
        If Used Then
            Return False
        ElseIf AdminParameters.Count > 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' ObjectID and ObjectKey pairs for this node and all descendants, in depth-first pre-order.
    ''' </summary>
    Public Function GetIncludedObjects() As ArrayList
        Dim alIncludedObjects As New ArrayList
        Dim lstPair As New ListPair
        lstPair.ID = ObjectID
        lstPair.Value = ObjectKey
        alIncludedObjects.Add(lstPair)
        For Each dsObj As AHDataSourceObject In JoinedObjects
            alIncludedObjects.AddRange(dsObj.GetIncludedObjects)
        Next
        Return alIncludedObjects
    End Function

    ''' <summary>
    ''' This object and all descendants as a flat list in pre-order, ignoring Hidden and Broken.
    ''' </summary>
    Public Function GetAllObjects() As ArrayList
        Dim alIncludedObjects As New ArrayList
        alIncludedObjects.Add(Me)
        For Each dsObj As AHDataSourceObject In JoinedObjects
            alIncludedObjects.AddRange(dsObj.GetAllObjects)
        Next
        Return alIncludedObjects
    End Function


    ''' <summary>
    ''' The Used argument hides the property of the same name here, while dsObj.Used is still the
    ''' child's property.
    ''' </summary>
    Public Function GetRelationIDs(ByVal Used As Boolean) As String()
        'The purpose of this function is to return an array containing
        'relationship identifiers, in order to call the getJoinFromIDs 
        'function to load all available joins.
        Dim arrKeys() As String = {RelationID}
        For Each dsObj As AHDataSourceObject In JoinedObjects
            ' With Used set, an unused child is skipped together with its whole subtree, even if
            ' deeper objects are used.
            If Used Then
                If dsObj.Used Then
                    Dim arrNewKeys() As String = dsObj.GetRelationIDs(Used)
                    If Not IsNothing(arrNewKeys) Then
                        Dim intOldArrSize As Integer = 0
                        Dim intNewKeysCount As Integer = arrNewKeys.Length
                        If intNewKeysCount > 0 Then
                            intOldArrSize = arrKeys.Length
                            ReDim Preserve arrKeys(intOldArrSize + intNewKeysCount - 1)
                            arrNewKeys.CopyTo(arrKeys, intOldArrSize)
                        End If
                    End If
                End If
            Else
                Dim arrNewKeys() As String = dsObj.GetRelationIDs(Used)
                If Not IsNothing(arrNewKeys) Then
                    Dim intOldArrSize As Integer = 0
                    Dim intNewKeysCount As Integer = arrNewKeys.Length
                    If intNewKeysCount > 0 Then
                        intOldArrSize = arrKeys.Length
                        ReDim Preserve arrKeys(intOldArrSize + intNewKeysCount - 1)
                        arrNewKeys.CopyTo(arrKeys, intOldArrSize)
                    End If
                End If
            End If
        Next
        Return arrKeys
    End Function

    ''' <summary>
    ''' Pre-order list of visible objects; a hidden object removes itself and every descendant.
    ''' </summary>
    Public Function GetAvailableObjects() As ArrayList
        Dim alObjects As New ArrayList
        If Not Hidden Then
            alObjects.Add(Me)
            For Each dsObj As AHDataSourceObject In JoinedObjects
                alObjects.AddRange(dsObj.GetAvailableObjects)
            Next
        End If
        Return alObjects
    End Function

    ''' <summary>
    ''' Returns columns of this object only. Category and ColumnType are bit masks ANDed with each
    ''' column's data category and type, and the defaults include everything. AsList picks
    ''' StringListPair entries (key, label, explanation) instead of column objects.
    ''' </summary>
    Public Function AvailableColumns(ByVal Used As Boolean, ByVal AsList As Boolean, Optional ByVal Category As ahUtility.DataCategory = ahUtility.DataCategory.All, Optional ByVal ColumnType As AHDataSourceColumn.ColumnDefinitionType = AHDataSourceColumn.ColumnDefinitionType.CT_ALL, Optional ByVal ExcludeCalcStatExplanation As Boolean = False, Optional ByVal bQualifiedLabel As Boolean = True) As ArrayList
        ' Return a list of available columns
        Dim alColumns As New ArrayList
        ' A broken object returns an empty list whatever the other arguments are.
        If Not Broken Then
            If Used Then
                For Each dsCol As AHDataSourceColumn In myColumns
                    ' In the Used branch, broken and unused columns are dropped, but restricted
                    ' columns are not checked.
                    If Not dsCol.Broken And dsCol.Used And (Category And ahUtility.GetDataCategory(dsCol.DataType)) > 0 And (dsCol.ColumnType And ColumnType) > 0 Then
                        If AsList Then
                            Dim slp As New StringListPair
                            slp.ID = dsCol.ColumnKey
                            If bQualifiedLabel Then
                                slp.Value = dsCol.QualifiedLabel
                            Else
                                slp.Value = dsCol.ColumnLabel
                            End If

                            ' For objects with a negative ObjectID the explanation can be blanked
                            ' on request.
                            If ObjectID < 0 AndAlso ExcludeCalcStatExplanation Then
                                slp.Explanation = String.Empty
                            Else
                                slp.Explanation = dsCol.ColumnExplanation
                            End If
                            alColumns.Add(slp)
                        Else
                            alColumns.Add(dsCol)
                        End If
                    End If
                Next
            Else
                For Each dsCol As AHDataSourceColumn In myColumns
                    ' In the unused branch every non-broken, non-restricted column that passes the
                    ' masks is returned, whether used or not.
                    If Not dsCol.Broken And Not dsCol.Restricted And (Category And ahUtility.GetDataCategory(dsCol.DataType)) > 0 And (dsCol.ColumnType And ColumnType) > 0 Then
                        If AsList Then
                            Dim slp As New StringListPair
                            slp.ID = dsCol.ColumnKey
                            If bQualifiedLabel Then
                                slp.Value = dsCol.QualifiedLabel
                            Else
                                slp.Value = dsCol.ColumnLabel
                            End If

                            If ObjectID < 0 AndAlso ExcludeCalcStatExplanation Then
                                slp.Explanation = String.Empty
                            Else
                                slp.Explanation = dsCol.ColumnExplanation
                            End If
                            alColumns.Add(slp)
                        Else
                            alColumns.Add(dsCol)
                        End If

                    End If
                Next
            End If
        End If
        Return alColumns
    End Function

    ''' <summary>
    ''' Clears Used and UsedInJoin on every column in the subtree and puts every object back in the
    ''' join.
    ''' </summary>
    Public Sub SetColumnsUnused()
        IncludeInJoin = True
        For Each dsCol As AHDataSourceColumn In Columns
            dsCol.Used = False
            dsCol.UsedInJoin = False
        Next
        For Each dsObj As AHDataSourceObject In JoinedObjects
            dsObj.SetColumnsUnused()
        Next
    End Sub

    ''' <summary>
    ''' For each joined object, flags both ends of every join-column pair as UsedInJoin, then
    ''' recurses into it. Columns that cannot be found are skipped.
    ''' </summary>
    Public Sub MarkJoinColumnsAsUsed(ByRef DBInfo As ahMetadata)
        Dim dsCol1, dsCol2 As AHDataSourceColumn
        For Each dsObj As AHDataSourceObject In JoinedObjects
            Dim dsTables As DataSet = DBInfo.SelectJoin(dsObj.RelationID.ToString)
            ' Relies on SelectJoin returning tables named "Relationship" and "JoinColumns".
            If Not IsNothing(dsTables.Tables("Relationship").Rows(0)) Then
                Dim dtColumns As DataTable = dsTables.Tables("JoinColumns")
                For Each drJoinOn As DataRow In dtColumns.Rows
                    ' With direction 1, ColumnID2 belongs to this parent and ColumnID1 to the
                    ' joined child; otherwise the reverse.
                    If dsObj.RelationDirection = 1 Then
                        dsCol1 = GetColumnByID(CType(drJoinOn("ColumnID2"), Integer))
                        dsCol2 = dsObj.GetColumnByID(CType(drJoinOn("ColumnID1"), Integer))
                    Else
                        dsCol1 = GetColumnByID(CType(drJoinOn("ColumnID1"), Integer))
                        dsCol2 = dsObj.GetColumnByID(CType(drJoinOn("ColumnID2"), Integer))
                    End If

                    If Not IsNothing(dsCol1) Then
                        dsCol1.UsedInJoin = True
                    End If

                    If Not IsNothing(dsCol2) Then
                        dsCol2.UsedInJoin = True
                    End If
                Next
            End If
            dsObj.MarkJoinColumnsAsUsed(DBInfo)
        Next
    End Sub

    'Note that formulas like X + MAX(Y)/MAX(Z) might return an error for ambiguous column, while this is correct.
    Public Function RecursiveResolveFormulaFromKeyToAlias(ByRef dsCol As AHDataSourceColumn, Optional ByVal bInfoNotation As Boolean = False) As String
        'This function should be called recursively. This recursivity takes care of the 
        'ordering of the joins, so that we DO NOT USE the alias before defining it. 
        'This could have been an issue.
        'First code will be only one object column definitions.
        '[O_Foo #Foo Code] + ([O_Bar_1 # Dum Bar Code] + [O_Bar_3 # A Dum Bar Code]) / [O_Bar_2 #Bar Code]

        Select Case dsCol.ColumnType
            ' Database and virtual columns end the recursion: they become "@Data.<alias>~" for
            ' stored-procedure parents or info notation, or else the bracketed qualified name.
            Case AHDataSourceColumn.ColumnDefinitionType.CT_DATABASE, AHDataSourceColumn.ColumnDefinitionType.CT_VIRTUAL
                'Virtual columns are direct mapping to informix columns unless they are part of 
                'column definition in which case their definitions are processed recursively.
                If dsCol.ParentObject.ObjectType = "SP" Or bInfoNotation Then
                    Return "@Data." & dsCol.UniqueColumnAlias & "~"
                Else
                    Return ahUtility.BracketDot(dsCol.QualifiedName)
                End If
            Case Else
                Dim sColumnDefinition As String = dsCol.ColumnDefinition
                ' Finds every «part».«part» reference. Each part needs a word character near its
                ' start and may not contain braces, angle brackets, backslashes, quotes or further
                ' delimiters.
                Dim mCollection As MatchCollection = Regex.Matches(sColumnDefinition, BRCT_OPN & "[\s-_]*\w[^{}<>\\""" & BRCT_OPN & BRCT_CLS & "]*" & BRCT_CLS & "\." & BRCT_OPN & "[\s-_]*\w[^{}<>\\""" & BRCT_OPN & BRCT_CLS & "]*" & BRCT_CLS)
                Dim sResolvedDef As String = sColumnDefinition
                Dim myMatch As Match
                ' The left part is treated as an object key and the right part as a column name or
                ' a numeric ID. Each match is replaced by the referenced column's own resolved
                ' text, so nested formulas expand fully.
                For Each myMatch In mCollection
                    Dim sData As String = myMatch.Value
                    Dim sSeparator As String = BRCT_PRD_BRCT
                    Dim sP1 As Integer = sData.IndexOf(sSeparator)
                    If sP1 < 0 Then
                        ' In case there are no enclosing brackets (inherited stored proc objects in extension)
                        sSeparator = "."
                        sP1 = sData.LastIndexOf(sSeparator)
                    End If
                    Dim strColumnKey As String = ahUtility.UnBracket(sData.Substring(0, sP1))
                    Dim strColumnName As String = ahUtility.UnBracket(sData.Substring(sP1 + sSeparator.Length))
                    Dim dsChildCol As AHDataSourceColumn
                    Dim dsFoundChildObj As AHDataSourceObject
                    Dim sNewDefinition As String = ""
                    ' References that find no column are left unchanged in the output.
                    ' String.Replace swaps every occurrence of the same reference text at once.
                    Select Case dsCol.ColumnType
                        Case AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED
                            ' User-defined formulas refer to columns by name, searched across this
                            ' object and its joined subtree.
                            dsChildCol = GetColumnByName(strColumnName)
                            If Not IsNothing(dsChildCol) Then
                                sNewDefinition = RecursiveResolveFormulaFromKeyToAlias(dsChildCol, bInfoNotation)
                                sResolvedDef = sResolvedDef.Replace(myMatch.Value, sNewDefinition)
                            End If
                        Case AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED
                            If Not IsNothing(CatalogPrimaryObject) Then
                                ' Extended formulas look up the object by key in the catalog tree
                                ' and the column by numeric ID, and resolve it in that object's
                                ' context. A non-numeric right part makes CInt throw.
                                dsFoundChildObj = CatalogPrimaryObject.GetSelectedDSObjectByKey(strColumnKey)
                                If Not IsNothing(dsFoundChildObj) Then
                                    dsChildCol = dsFoundChildObj.GetColumnByID(CInt(strColumnName))
                                    If Not IsNothing(dsChildCol) Then
                                        sNewDefinition = dsFoundChildObj.RecursiveResolveFormulaFromKeyToAlias(dsChildCol, bInfoNotation)
                                        sResolvedDef = sResolvedDef.Replace(myMatch.Value, sNewDefinition)
                                    End If
                                End If
                            End If
                        Case Else
                            ' All other formula types reference columns of this object only, by
                            ' numeric ID; a changed column is still found by its original ID.
                            dsChildCol = GetColumnByID(CInt(strColumnName))
                            If Not IsNothing(dsChildCol) Then
                                sNewDefinition = RecursiveResolveFormulaFromKeyToAlias(dsChildCol, bInfoNotation)
                                sResolvedDef = sResolvedDef.Replace(myMatch.Value, sNewDefinition)
                            End If
                    End Select
                Next
                Return sResolvedDef
        End Select

    End Function

    ''' <summary>
    ''' Clears the flag on this object and its direct children only; deeper descendants keep their
    ''' values until AddJoinsToQuery sets them again.
    ''' </summary>
    Public Sub ResetNullParameters()
        'This sub initializes the variable, which specifies whether the object can add rows without related
        'values or not, due to outer joins (left outer join to rel A, inner join to rel B, etc.). This 
        'results in ONLY the parameters of BLOCC to be used throughout filtering.
        IncludeNullsInAdminParams = False
        For Each dsObj As AHDataSourceObject In JoinedObjects
            dsObj.IncludeNullsInAdminParams = False
        Next
    End Sub

    ''' <summary>
    ''' Emits one relation per included joined object into Query, then recurses so each child's
    ''' joins follow its own. bOnlyAddUsed skips children that Cleanup excluded. alUsedObjects, when
    ''' given, collects every object joined.
    ''' </summary>
    Public Sub AddJoinsToQuery(ByRef DBInfo As ahMetadata, ByRef Query As ahSQLBuilder, ByVal bOnlyAddUsed As Boolean, ByRef alUsedObjects As ArrayList)
        'This sub takes care of adding the joins of the joined objects to the query.
        Dim strObjectSchema As String
        Dim strObjectName As String
        Dim strJoinObjectType As String
        Dim strJoinObjectAlias As String
        Dim drJoin As DataRow
        Dim arrJoins As New JoinColumns
        ' An "E" object first brings in all joins of its catalog tree, unfiltered and untracked.
        If ObjectType = "E" Then
            CatalogPrimaryObject.AddJoinsToQuery(DBInfo, Query, False, Nothing)
        End If
        Dim dtJoin As DataTable
        For Each dsObj As AHDataSourceObject In JoinedObjects
            If (Not bOnlyAddUsed) Or (bOnlyAddUsed And dsObj.IncludeInJoin) Then
                Dim dsTables As DataSet = DBInfo.SelectJoin(dsObj.RelationID)
                Dim drRelation As DataRow = dsTables.Tables("Relationship").Rows(0)
                If Not IsNothing(drRelation) Then
                    Dim sRelation As String = drRelation("Relation").ToString
                    ' Right outer with direction 0, or left outer with direction 1, keeps
                    ' unmatched rows of this parent; the opposite pairs keep those of the joined
                    ' child. Other relation types set neither flag.
                    If (sRelation = "Right Outer Join" And dsObj.RelationDirection = 0) OrElse (sRelation = "Left Outer Join" And dsObj.RelationDirection = 1) Then
                        'No reversal required
                        IncludeNullsInAdminParams = True
                    End If
                    If (sRelation = "Right Outer Join" And dsObj.RelationDirection = 1) OrElse (sRelation = "Left Outer Join" And dsObj.RelationDirection = 0) Then
                        'No reversal required
                        dsObj.IncludeNullsInAdminParams = True
                    End If
                    ' With direction 1 the stored relationship runs from child to parent, so left
                    ' and right outer joins are swapped to read from the parent's side.
                    If dsObj.RelationDirection = 1 Then
                        If sRelation = "Left Outer Join" Then
                            sRelation = "Right Outer Join"
                        ElseIf sRelation = "Right Outer Join" Then
                            sRelation = "Left Outer Join"
                        End If

                    End If
                    strObjectSchema = ""
                    strObjectName = ""
                    strJoinObjectType = ""
                    strJoinObjectAlias = ""
                    ' Join pairs and table details are reset per relationship so one relation's
                    ' columns never leak into the next.
                    arrJoins = New JoinColumns
                    dtJoin = dsTables.Tables("JoinColumns")
                    For Each drJoin In dtJoin.Rows
                        Dim jRelationOn As New JoinOn
                        Dim dsCol1, dsCol2 As AHDataSourceColumn
                        If dsObj.RelationDirection = 1 Then
                            dsCol1 = GetColumnByID(CInt(drJoin("ColumnID2")))
                            dsCol2 = dsObj.GetColumnByID(CInt(drJoin("ColumnID1")))
                        Else
                            dsCol1 = GetColumnByID(CInt(drJoin("ColumnID1")))
                            dsCol2 = dsObj.GetColumnByID(CInt(drJoin("ColumnID2")))
                        End If

                        ' Formula-type columns join on their resolved expression ("U"); everything
                        ' else joins on the qualified column name ("D"). Both columns must be
                        ' found, since their type is read without a check.
                        Select Case dsCol1.ColumnType
                            Case AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED, AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED, AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL, AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED
                                jRelationOn.Column1Type = "U"
                                jRelationOn.Column1 = dsCol1.ResolvedColumnDefinition
                            Case Else
                                jRelationOn.Column1Type = "D"
                                jRelationOn.Column1 = dsCol1.QualifiedName
                        End Select

                        Select Case dsCol2.ColumnType
                            Case AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED, AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED, AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL, AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED
                                jRelationOn.Column2Type = "U"
                                jRelationOn.Column2 = dsCol2.ResolvedColumnDefinition
                            Case Else
                                jRelationOn.Column2Type = "D"
                                jRelationOn.Column2 = dsCol2.QualifiedName
                        End Select

                        ' The joined table comes from the child column's parent. "VV" uses its
                        ' definition text, "F" its name with parameter placeholders, other types
                        ' schema and name; for "E" parents these stay empty.
                        If dsCol2.ParentObject.ObjectType <> "E" Then
                            strJoinObjectType = dsCol2.ParentObject.ObjectType
                            strJoinObjectAlias = dsCol2.ParentObject.UniqueObjectAlias
                            If strJoinObjectType = "VV" Then
                                strObjectSchema = ""
                                strObjectName = dsCol2.ParentObject.ObjectDefinition
                            ElseIf strJoinObjectType = "F" Then
                                strObjectSchema = ""
                                strObjectName = dsCol2.ParentObject.FullObjectName
                            Else
                                strObjectSchema = dsCol2.ParentObject.ObjectSchema
                                strObjectName = dsCol2.ParentObject.ObjectName
                            End If
                        End If


                        arrJoins.Add(jRelationOn)
                    Next

                    ' Every join-column row of one relationship goes into a single relation with
                    ' several ON pairs.
                    Query.AddRelation(sRelation, strObjectSchema, strObjectName, strJoinObjectType, strJoinObjectAlias, arrJoins)

                    If Not IsNothing(alUsedObjects) Then
                        alUsedObjects.Add(dsObj)
                    End If

                    ' Required filters of the joined object become query parameters, matching the
                    ' placeholders FullObjectName wrote for "F" objects.
                    If Not IsNothing(dsObj.RequiredFilters) AndAlso dsObj.RequiredFilters.Count > 0 Then
                        Query.AddSQLParameters(dsObj.RequiredFilters)
                    End If

                    dsObj.AddJoinsToQuery(DBInfo, Query, bOnlyAddUsed, alUsedObjects)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' True if this object or any descendant is broken.
    ''' </summary>
    Public Function GetBroken() As Boolean
        If Broken Then
            Return True
        Else
            For Each dsObj As AHDataSourceObject In JoinedObjects
                If dsObj.GetBroken Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' True if this object or any descendant has type "SP".
    ''' </summary>
    Public Function HasStoredProcedure() As Boolean
        If ObjectType = "SP" Then
            Return True
        Else
            For Each dsObj As AHDataSourceObject In JoinedObjects
                If dsObj.HasStoredProcedure Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' True for an "SP" object. It is also True when, at some level, a parent/child pair involves
    ''' an "E" object or two different database IDs. The parent's own "E" type is checked only
    ''' inside the loop, so an "E" object with no joined objects returns False.
    ''' </summary>
    Public Function UseInfoJoins() As Boolean
        If ObjectType = "SP" Then
            Return True
        Else
            For Each dsJoinObj As AHDataSourceObject In JoinedObjects
                If ObjectType = "E" Or dsJoinObj.ObjectType = "E" Then
                    Return True
                ElseIf dsJoinObj.Database.ID <> Database.ID Then
                    Return True
                Else
                    If dsJoinObj.UseInfoJoins Then
                        Return True
                    End If
                End If
            Next
        End If
        Return False
    End Function


#End Region

End Class
