''' <summary>
''' Holds the database connections one session works with: a metadata connection, a log connection,
''' a main connection and a list of source connections. Init and WebInit load the first three groups
''' from a fresh settings object, hand the context to ahMetadata.FillSourceConnections, and set
''' IsInitialized only when that call returns True, throwing with its error text otherwise. WebInit
''' also resolves session tokens in connection strings before that call. DatabaseConnections stores
''' DatabaseConnection objects with lookup by ID and an in-place sort by label, and
''' DatabaseConnection carries one connection's string, type and options.
''' </summary>
<Serializable()> Public Class DatabaseContext
    ''' <summary>
    ''' Set to True only after FillSourceConnections succeeds; the shown code never sets it back to
    ''' False.
    ''' </summary>
    Private myIsInitialized As Boolean = False

    ''' <summary>
    ''' Init and WebInit overwrite this with the settings value, so anything assigned through
    ''' MetadataConnection before them is lost.
    ''' </summary>
    Private myMetadataConnection As DatabaseConnection

    Public ReadOnly Property IsInitialized() As Boolean
        Get
            Return myIsInitialized
        End Get
    End Property
    Public Property MetadataConnection() As DatabaseConnection
        Get
            Return myMetadataConnection
        End Get
        Set(ByVal Value As DatabaseConnection)
            myMetadataConnection = Value
        End Set
    End Property

    ''' <summary>
    ''' Also overwritten from settings by Init and WebInit.
    ''' </summary>
    Private myLogConnection As DatabaseConnection
    Public Property LogConnection() As DatabaseConnection
        Get
            Return myLogConnection
        End Get
        Set(ByVal Value As DatabaseConnection)
            myLogConnection = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until Init or WebInit runs, so GetConnectionIDList, which loops over it, needs one
    ''' of them to be called first.
    ''' </summary>
    Private mySourceConnections As DatabaseConnections
    Public ReadOnly Property SourceConnections() As DatabaseConnections
        Get
            Return mySourceConnections
        End Get
    End Property

    ''' <summary>
    ''' Neither Init nor WebInit assigns this; it holds whatever a caller sets.
    ''' </summary>
    Private myMainConnection As DatabaseConnection
    Public Property MainConnection() As DatabaseConnection
        Get
            Return myMainConnection
        End Get
        Set(ByVal Value As DatabaseConnection)
            myMainConnection = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads connections as WebInit does but leaves every connection string as stored and passes
    ''' the fixed user name "Admin", so it does not need an HTTP context.
    ''' </summary>
    Public Sub Init()
        Dim Settings As ahSettings = ahUtility.NewSettings()

        myMetadataConnection = Settings.MetadataConnection()
        myLogConnection = Settings.LogConnection()
        mySourceConnections = Settings.SourceConnections()

        Dim ErrorMessage As String = ""
        ' Whatever ErrorMessage holds after the call becomes the exception text when the call
        ' returns False.
        If ahMetadata.FillSourceConnections(Me, "Admin", ErrorMessage) = True Then
            myIsInitialized = True
        Else
            Throw New Exception(ErrorMessage)
        End If
    End Sub

    ''' <summary>
    ''' Per-user start-up for a web request: session tokens in connection strings are replaced
    ''' before FillSourceConnections runs for UserName.
    ''' </summary>
    Public Sub WebInit(ByVal UserName As String)
        Dim Settings As ahSettings = ahUtility.NewSettings()

        myMetadataConnection = Settings.MetadataConnection()
        myLogConnection = Settings.LogConnection()
        mySourceConnections = Settings.SourceConnections()

        ' The metadata string is detokenized unless its type is MySQL, Oracle or SQL Server;
        ' unlike the source loop below, a PostgreSQL metadata connection is detokenized.
        If myMetadataConnection.dbConnectionType <> ahUtility.ConnectionType.CN_TYPE_MYSQL And _
            myMetadataConnection.dbConnectionType <> ahUtility.ConnectionType.CN_TYPE_ORACLE And _
            myMetadataConnection.dbConnectionType <> ahUtility.ConnectionType.CN_TYPE_SQLSERVER Then
            ' Detokenizer reads HttpContext.Current.Session, so this path needs a live request
            ' with session state.
            myMetadataConnection.ConnectionString = Detokenizer(myMetadataConnection.ConnectionString)
        End If
        Dim myDBconnection As DatabaseConnection
        ' Rewrites ConnectionString on the DatabaseConnection objects held in mySourceConnections,
        ' so later readers see the detokenized text.
        For Each myDBconnection In mySourceConnections
            If myDBconnection.dbConnectionType <> ahUtility.ConnectionType.CN_TYPE_MYSQL And _
                myDBconnection.dbConnectionType <> ahUtility.ConnectionType.CN_TYPE_ORACLE And _
                myDBconnection.dbConnectionType <> ahUtility.ConnectionType.CN_TYPE_POSTGRESQL And _
                myDBconnection.dbConnectionType <> ahUtility.ConnectionType.CN_TYPE_SQLSERVER Then
                myDBconnection.ConnectionString = Detokenizer(myDBconnection.ConnectionString)
            End If
        Next

        Dim ErrorMessage As String = ""
        If ahMetadata.FillSourceConnections(Me, UserName, ErrorMessage) = True Then
            myIsInitialized = True
        Else
            Throw New Exception(ErrorMessage)
        End If
    End Sub

    ''' <summary>
    ''' Parses the string with Tokenizer and, for each token whose Type is "Session", looks up the
    ''' session value by the token's Name and replaces every occurrence of the token's Text with
    ''' that value. For example, if a Session token has Name "Db" and Session("Db") is "Sales", each
    ''' copy of that token's text becomes "Sales". Tokens whose session value is Nothing stay in the
    ''' string unchanged.
    ''' </summary>
    Private Function Detokenizer(ByVal StringToDetokenize As String) As String
        Dim context As System.Web.HttpContext = System.Web.HttpContext.Current
        Dim DetokenizerEngine As New Tokenizer(StringToDetokenize, 999999, False)
        For i As Integer = 0 To DetokenizerEngine.Tokens.Length - 1
            If DetokenizerEngine.Tokens(i).Type = "Session" Then
                Dim myValue As Object = context.Session(DetokenizerEngine.Tokens(i).Name)
                If IsNothing(myValue) = False Then
                    ' Replace acts on the already-updated string, so a substituted value that
                    ' happens to contain a later token's text is replaced too.
                    StringToDetokenize = StringToDetokenize.Replace(DetokenizerEngine.Tokens(i).Text, myValue.ToString())
                End If
            End If
        Next
        Return StringToDetokenize
    End Function

    ''' <summary>
    ''' Joins source connection IDs with commas in collection order: IDs "A", "B", "C" give "A,B,C",
    ''' and an empty collection gives "".
    ''' </summary>
    Public Function GetConnectionIDList() As String
        Dim ConnectionList As String = ""
        Dim DBConnection As DatabaseConnection
        For Each DBConnection In SourceConnections()
            ConnectionList &= DBConnection.ID & ","
        Next
        ' Drops the trailing comma; the guard keeps Substring from getting a length of -1 when
        ' there are no connections.
        If Not String.IsNullOrEmpty(ConnectionList) Then
            ConnectionList = ConnectionList.Substring(0, ConnectionList.Length - 1)
        End If
        Return ConnectionList
    End Function
End Class

''' <summary>
''' Typed wrapper over CollectionBase; List is the inner untyped list, so the casts below assume
''' only DatabaseConnection objects are added.
''' </summary>
<Serializable()> Public Class DatabaseConnections
    Inherits CollectionBase

    Public Sub Add(ByVal connection As DatabaseConnection)
        List.Add(connection)
    End Sub

    ''' <summary>
    ''' An out-of-range index is ignored rather than raising an error.
    ''' </summary>
    Public Sub Remove(ByVal index As Integer)
        ' Remove only if there is an item at the supplied index.
        If index > Count - 1 Or index < 0 Then
        Else
            List.RemoveAt(index)
        End If
    End Sub

    ''' <summary>
    ''' Unlike Remove, a bad index here is not guarded and fails in the inner list.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As DatabaseConnection
        Get
            Return DirectCast(List(index), DatabaseConnection)
        End Get
        Set(ByVal value As DatabaseConnection)
            List(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the connection whose ID equals DatabaseID; if none matches, it returns the first
    ''' connection, and for an empty collection it returns Nothing. With IDs "X" and "Y", Find("Z")
    ''' returns the "X" connection, so use Exists to tell a real match from this fallback.
    ''' </summary>
    Public Function Find(ByVal DatabaseID As String) As DatabaseConnection
        Dim Exists As Boolean = False
        Dim DBConnection As DatabaseConnection = Nothing

        ' After a loop that ends without Exit For, DBConnection holds the last item, which is why
        ' the fallback below must overwrite it.
        For Each DBConnection In List
            If DBConnection.ID = DatabaseID Then
                Exists = True
                Exit For
            End If
        Next

        If Exists = False AndAlso List.Count > 0 Then
            DBConnection = DirectCast(List(0), DatabaseConnection)
        End If

        Return DBConnection
    End Function

    ''' <summary>
    ''' Uses the same ID comparison as Find but reports only whether a match exists.
    ''' </summary>
    Public Function Exists(ByVal DatabaseID As String) As Boolean
        Dim DBConnection As DatabaseConnection
        Dim Found As Boolean = False

        For Each DBConnection In List
            If DBConnection.ID = DatabaseID Then
                Found = True
                Exit For
            End If
        Next
        Return Found
    End Function

    ''' <summary>
    ''' Sorts the list in place by Label, ascending, comparing invariant lowercase text so "b" and
    ''' "B" compare equal; equal labels may change order. An empty list calls Quicksort(0, -1),
    ''' which does nothing. Every Label must be non-Nothing, or ToLower fails.
    ''' </summary>
    Public Sub Sort()
        Quicksort(0, List.Count - 1)
    End Sub
    ''' <summary>
    ''' Hole-based partition: the pivot value is saved and List(min) is copied into the pivot's
    ''' slot, leaving a hole at i. j scans left past items at or above the pivot and moves the first
    ''' smaller item into the hole; i then scans right past smaller items and moves the first larger
    ''' one into the new hole at j. Trace for labels b,a,c with the pivot at 0: j stops at "a",
    ''' giving a,a,c; i runs to 2, meets j, and "b" goes to 1, giving a,b,c.
    ''' </summary>
    Private Sub Quicksort(ByVal min As Integer, ByVal max As Integer)
        Dim randomClass = New System.Random()
        If min < max Then
            ' The upper bound of Random.Next is exclusive, so max + 1 lets index max be chosen.
            Dim pivot As Integer = randomClass.[Next](min, max + 1)
            Dim pivotVal As DatabaseConnection = CType(List(pivot), DatabaseConnection)
            ' Swap pivot to first position
            List(pivot) = List(min)
            Dim i As Integer = min
            Dim j As Integer = max

            Do
                ' Move left while item >= pivot
                While CType(List(j), DatabaseConnection).Label.ToLower(System.Globalization.CultureInfo.InvariantCulture) >= pivotVal.Label.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                    j -= 1
                    ' Keeps j from passing the hole at i.
                    If j <= i Then
                        Exit While
                    End If
                End While
                ' Nothing smaller than the pivot is left to the right of i, so the pivot fills the
                ' hole at i, which is its final index.
                If j <= i Then
                    List(i) = pivotVal
                    Exit Do
                End If
                ' The hole is now at j, and the item copied to i is below the pivot, so i moves
                ' past it.
                List(i) = List(j)
                i += 1
                ' Move right while item < pivot
                While CType(List(i), DatabaseConnection).Label.ToLower(System.Globalization.CultureInfo.InvariantCulture) < pivotVal.Label.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                    i += 1
                    If i >= j Then
                        Exit While
                    End If
                End While
                ' The scans met; the pivot fills the hole at j, and i is set to j so the recursion
                ' below splits around the pivot's index.
                If i >= j Then
                    i = j
                    List(j) = pivotVal
                    Exit Do
                End If
                List(j) = List(i)
            Loop

            ' The pivot's index i is left out of both halves because it is already in place.
            Quicksort(min, i - 1)
            Quicksort(i + 1, max)
        End If
    End Sub
End Class

''' <summary>
''' One connection's settings. The connection type is stored as a string and exposed both as that
''' string and as an ahUtility.ConnectionType, and the database type is worked out on first read and
''' cached.
''' </summary>
<Serializable()> Public Class DatabaseConnection
    Private myID As String
    Public Property ID() As String
        Get
            Return myID
        End Get
        Set(ByVal value As String)
            myID = value
        End Set
    End Property

    Private myName As String

    Private myLabel As String
    Private myConnectionType As String
    Private myConnStr As String
    Private myAhDBType As String
    ''' <summary>
    ''' Cache for DatabaseType; Nothing means it must be worked out again.
    ''' </summary>
    Private myDatabaseType As ahUtility.DatabaseType = Nothing

    ''' <summary>
    ''' These option flags and archive values are stored as given, with no checks.
    ''' </summary>
    Private myNonSelectFlag As Boolean
    Private mySubscriptionEmail As Boolean
    Private mySchedulingFlag As Boolean
    Private myArchivalFlag As Boolean
    Private myAutoArchive As Boolean
    Private myArchivePhysicalPath As String
    Private myArchiveWebPath As String
    Private myArchiveFormat As String
    Private myCommandTimeOut As Integer
    Private myPreviewMethod As String
    Private myPreviewAttribute As String

    Public Property NonSelectFlag() As Boolean
        Get
            Return myNonSelectFlag
        End Get
        Set(ByVal value As Boolean)
            myNonSelectFlag = value
        End Set
    End Property
    Public Property SubscriptionEmail() As Boolean
        Get
            Return mySubscriptionEmail
        End Get
        Set(ByVal value As Boolean)
            mySubscriptionEmail = value
        End Set
    End Property
    Public Property SchedulingFlag() As Boolean
        Get
            Return mySchedulingFlag
        End Get
        Set(ByVal value As Boolean)
            mySchedulingFlag = value
        End Set
    End Property
    Public Property ArchivalFlag() As Boolean
        Get
            Return myArchivalFlag
        End Get
        Set(ByVal Value As Boolean)
            myArchivalFlag = Value
        End Set
    End Property
    Public Property AutoArchive() As Boolean
        Get
            Return myAutoArchive
        End Get
        Set(ByVal Value As Boolean)
            myAutoArchive = Value
        End Set
    End Property

    Private myIgnoreTime As Boolean = False
    Public Property IgnoreTime As Boolean
        Get
            Return myIgnoreTime
        End Get
        Set(value As Boolean)
            myIgnoreTime = value
        End Set
    End Property

    Private myUseANSI As Boolean = False
    Public Property UseANSI As Boolean
        Get
            Return myUseANSI
        End Get
        Set(value As Boolean)
            myUseANSI = value
        End Set
    End Property

    Public Property ArchivePhysicalPath() As String
        Get
            Return myArchivePhysicalPath
        End Get
        Set(ByVal Value As String)
            myArchivePhysicalPath = Value
        End Set
    End Property
    Public Property ArchiveWebPath() As String
        Get
            Return myArchiveWebPath
        End Get
        Set(ByVal Value As String)
            myArchiveWebPath = Value
        End Set
    End Property
    Public Property ArchiveFormat() As String
        Get
            Return myArchiveFormat
        End Get
        Set(ByVal Value As String)
            myArchiveFormat = Value
        End Set
    End Property
    Public Property PreviewMethod() As String
        Get
            Return myPreviewMethod
        End Get
        Set(ByVal value As String)
            ' Only "AltDB" and "LimitRow", matched with exact case, are kept; any other value,
            ' Nothing included, is stored as "".
            Select Case value
                Case "AltDB", "LimitRow"
                    myPreviewMethod = value
                Case Else
                    myPreviewMethod = ""
            End Select
        End Set
    End Property
    Public Property PreviewAttribute() As String
        Get
            Return myPreviewAttribute
        End Get
        Set(ByVal value As String)
            myPreviewAttribute = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to "Always"; the setter accepts any text.
    ''' </summary>
    Private myShowDataPreview As String = "Always"
    Public Property ShowDataPreviews() As String
        Get
            Return myShowDataPreview
        End Get
        Set(ByVal value As String)
            myShowDataPreview = value
        End Set
    End Property
    Public Property Label() As String
        Get
            Return myLabel
        End Get
        Set(ByVal value As String)
            myLabel = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Label, so any display that uses ToString on a connection shows its label.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return myLabel
    End Function
    ''' <summary>
    ''' A stored type name is matched case-insensitively, so "MYSQL" and "MySQL" both give
    ''' CN_TYPE_MYSQL; an unknown name gives Nothing. With no stored name, the type is derived from
    ''' the connection string. The setter writes a canonical name such as "MySQL".
    ''' </summary>
    Public Property dbConnectionType() As ahUtility.ConnectionType
        Get
            If Not String.IsNullOrEmpty(myConnectionType) Then
                Select Case myConnectionType.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                    Case "application"
                        Return ahUtility.ConnectionType.CN_TYPE_OLEDB
                    Case "sqlserverce"
                        Return ahUtility.ConnectionType.CN_TYPE_SQLCE
                    Case "mysql"
                        Return ahUtility.ConnectionType.CN_TYPE_MYSQL
                    Case "odbc"
                        Return ahUtility.ConnectionType.CN_TYPE_ODBC
                    Case "jdbc"
                        Return ahUtility.ConnectionType.CN_TYPE_JDBC
                    Case "oracle"
                        Return ahUtility.ConnectionType.CN_TYPE_ORACLE
                    Case "postgresql"
                        Return ahUtility.ConnectionType.CN_TYPE_POSTGRESQL
                    Case "sqlserver"
                        Return ahUtility.ConnectionType.CN_TYPE_SQLSERVER
                    Case Else
                        Return Nothing
                End Select
            Else
                ' Used only when the type string is Nothing or empty.
                Return ahUtility.GetConnectionType(myConnStr)
            End If
        End Get
        Set(ByVal Value As ahUtility.ConnectionType)
            Select Case Value
                Case ahUtility.ConnectionType.CN_TYPE_MYSQL
                    myConnectionType = "MySQL"
                Case ahUtility.ConnectionType.CN_TYPE_SQLCE
                    myConnectionType = "SqlServerCe"
                Case ahUtility.ConnectionType.CN_TYPE_ODBC
                    myConnectionType = "ODBC"
                Case ahUtility.ConnectionType.CN_TYPE_OLEDB
                    myConnectionType = "Application"
                Case ahUtility.ConnectionType.CN_TYPE_JDBC
                    myConnectionType = "JDBC"
                Case ahUtility.ConnectionType.CN_TYPE_ORACLE
                    myConnectionType = "ORACLE"
                Case ahUtility.ConnectionType.CN_TYPE_POSTGRESQL
                    myConnectionType = "PostgreSQL"
                Case ahUtility.ConnectionType.CN_TYPE_SQLSERVER
                    myConnectionType = "SqlServer"
                ' CN_TYPE_ADODB, like any unlisted value, leaves the stored type string unchanged.
                Case ahUtility.ConnectionType.CN_TYPE_ADODB
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Raw stored type name; dbConnectionType reads and writes the same field.
    ''' </summary>
    Public Property ConnectionTypeString() As String
        Get
            Return myConnectionType
        End Get
        Set(ByVal value As String)
            myConnectionType = value
        End Set
    End Property

    ''' <summary>
    ''' Works out the type from AdHocDBType and ConnectionString on first read and caches it. Only
    ''' the AdHocDBType setter clears the cache, so changing ConnectionString afterwards does not
    ''' change the cached result.
    ''' </summary>
    Public ReadOnly Property DatabaseType() As ahUtility.DatabaseType
        Get
            ' Whenever the cached value is Nothing, the lookup runs again, so a lookup that yields
            ' Nothing is repeated on every read.
            If IsNothing(myDatabaseType) OrElse myDatabaseType = Nothing Then
                myDatabaseType = ahUtility.GetDBType(myAhDBType, myConnStr)
            End If
            Return myDatabaseType
        End Get
    End Property
    Public Property AdHocDBType() As String
        Get
            Return myAhDBType
        End Get
        Set(ByVal Value As String)
            myAhDBType = Value

            ' force the database type to be determined again
            myDatabaseType = Nothing
        End Set
    End Property
    ''' <summary>
    ''' WebInit may replace this value in place with its detokenized form.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return myConnStr
        End Get
        Set(ByVal Value As String)
            myConnStr = Value
        End Set
    End Property
    ''' <summary>
    ''' Kept apart from ConnectionString; nothing in this class keeps the two in step.
    ''' </summary>
    Private myActualConnStr As String
    Public Property ActualConnectionString() As String
        Get
            Return myActualConnStr
        End Get
        Set(ByVal Value As String)
            myActualConnStr = Value
        End Set
    End Property
    Public Property CommandTimeOut() As Integer
        Get
            Return myCommandTimeOut
        End Get
        Set(ByVal value As Integer)
            myCommandTimeOut = value
        End Set
    End Property
    ''' <summary>
    ''' Plain flag; WebInit decides whether to detokenize by connection type, not by this value.
    ''' </summary>
    Private myIsTokenized As Boolean = False
    Public Property IsTokenized() As Boolean
        Get
            Return myIsTokenized
        End Get
        Set(ByVal value As Boolean)
            myIsTokenized = value
        End Set
    End Property
End Class
