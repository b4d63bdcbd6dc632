Imports System.IO
Imports System.Xml
Imports ahUtility

Public Class ahSQLManager
    Private myGlobalSQLResource As System.Xml.XmlDocument = Nothing
    Private myLocalSQLResource As System.Xml.XmlDocument = Nothing
    Private myDbType As DatabaseType
    Private myConnType As ConnectionType
    Private Shared SLASH As String = CStr(Path.DirectorySeparatorChar)

    ' CTOR
    Public Sub New(dbType As DatabaseType, connType As ConnectionType)
        myDbType = dbType
        ' Set connection type for Oracle database
        myConnType = connType
        ' Both resources are loaded when the object is created, so a malformed embedded
        ' resource fails here, not on first lookup.
        LoadLocalAndGlobalResourceFile()
    End Sub

    ' Private method to load SQL resources form embedded resources resided in this Assembly
    Private Sub LoadLocalAndGlobalResourceFile()

        myGlobalSQLResource = New Xml.XmlDocument()
        myGlobalSQLResource.LoadXml(My.Resources.SQLResource)

        ' Only MySQL, Oracle, SQL Server over a SQL Server connection and SQL CE have a local
        ' resource. All other cases use the global resource only.
        myLocalSQLResource = New Xml.XmlDocument()
        Select Case myDbType
            Case DatabaseType.DB_TYPE_MYSQL
                myLocalSQLResource.LoadXml(My.Resources.SQLResource_MySQL)
            Case DatabaseType.DB_TYPE_ORACLE
                ' Oracle has two local resources, chosen by connection type.
                If myConnType = ConnectionType.CN_TYPE_ORACLE Then
                    myLocalSQLResource.LoadXml(My.Resources.SQLResource_OracleNet)
                Else
                    myLocalSQLResource.LoadXml(My.Resources.SQLResource_Oracle)
                End If
            Case DatabaseType.DB_TYPE_ACCESS
                myLocalSQLResource = Nothing
            Case DatabaseType.DB_TYPE_SQLSERVER
                If myConnType = ConnectionType.CN_TYPE_SQLSERVER Then
                    myLocalSQLResource.LoadXml(My.Resources.SQLResource_SQLServer)
                Else
                    myLocalSQLResource = Nothing
                End If
            Case DatabaseType.DB_TYPE_SQLCE
                myLocalSQLResource.LoadXml(My.Resources.SQLResource_SQLCE)
            Case Else
                myLocalSQLResource = Nothing
        End Select
    End Sub

    'Gets the SQL text stored under the given resource key.
    Public Function GetResourceObject(resourceKey As String) As String
        Dim sqlQuery As String = String.Empty
        Dim bFound As Boolean = False

        If Not IsNothing(myLocalSQLResource) Then
            'First look in the local filter for the object
            Dim nd As XmlNode = myLocalSQLResource.SelectSingleNode(String.Format("//SQLQuery[@Name=""{0}""]", resourceKey))
            ' A local match takes precedence, even when its text is empty.
            If Not IsNothing(nd) Then
                sqlQuery = nd.InnerText
                bFound = True
            End If
        End If

        'Only check the global filter for the object, if it is not found in the local object.
        If Not bFound And Not IsNothing(myGlobalSQLResource) Then
            'Then look in the global filter for the object
            Dim nd As XmlNode = myGlobalSQLResource.SelectSingleNode(String.Format("//SQLQuery[@Name=""{0}""]", resourceKey))
            If Not IsNothing(nd) Then
                sqlQuery = nd.InnerText
                bFound = True
            End If
        End If
        ' A key missing from both resources is an error, not an empty query.
        If Not bFound Then Throw New Exception("SQL Resource Key '" & resourceKey & "' not found in local or global resource.")
        Return sqlQuery
    End Function

End Class
