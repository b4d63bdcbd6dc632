''' <summary>
''' Session parameters: global definitions with their default values, values per organization
''' and per user, and the external session values saved with report runs.
''' </summary>
Partial Public Class ahMetadata

    Public Function GetSessionParameters() As DataTable
        Return SetKey(GetTable("SELECT SessionParameterID, ParameterName, DefaultValue, DataTypeCategory FROM SessionParameters ORDER BY ParameterName", "SessionParameters"), "SessionParameterID")
    End Function

    ''' <summary>
    ''' The defined session parameter names, keyed by ParameterName.
    ''' </summary>
    Public Function GetSessionParametersList() As DataTable
        Dim dt As DataTable = GetTable("SELECT ParameterName, SessionParameterID, DataTypeCategory FROM SessionParameters", "SessionParameters")
        Return SetKey(dt, "ParameterName")
    End Function

    ''' <summary>
    ''' Inserts a global session parameter when ParameterID is empty (and returns the new ID in it),
    ''' else updates that parameter.
    ''' </summary>
    Public Sub SaveSessionParameter(ByRef ParameterID As String, ByVal ParameterName As String, ByVal DefaultValue As String, ByVal DataTypeCategory As Integer)
        If String.IsNullOrEmpty(ParameterID) Then
            If Not IsUnique("ParameterName", ParameterName, "SessionParameterID", -1, "SessionParameters") Then
                Throw New ArgumentException("A session parameter named '" & ParameterName & "' already exists.")
            End If
            ParameterID = InsertRow("INSERT INTO SessionParameters (ParameterName, DefaultValue, DataTypeCategory) VALUES (@Name, @Value, @Category)", "SessionParameters", "SessionParameterID",
                                    "Name", ParameterName, "Value", If(DefaultValue, ""), "Category", DataTypeCategory).ToString
        Else
            Execute("UPDATE SessionParameters SET ParameterName = @Name, DefaultValue = @Value, DataTypeCategory = @Category WHERE SessionParameterID = @ID",
                    "Name", ParameterName, "Value", If(DefaultValue, ""), "Category", DataTypeCategory, "ID", ToInt(ParameterID))
        End If
    End Sub

    ''' <summary>
    ''' Removes a global session parameter with its organization and user values.
    ''' </summary>
    Public Sub RemoveSessionParameter(ByVal ParameterID As Integer)
        Execute("DELETE FROM UserGroupSessions WHERE SessionParameterID = @ID", "ID", ParameterID)
        Execute("DELETE FROM UserSessions WHERE SessionParameterID = @ID", "ID", ParameterID)
        Execute("DELETE FROM SessionParameters WHERE SessionParameterID = @ID", "ID", ParameterID)
    End Sub

    ''' <summary>
    ''' The parameter with the organization's own value: UserGroupSessionID and
    ''' SessionParameterValue are null when the organization uses the default. Nothing for an
    ''' unknown parameter.
    ''' </summary>
    Public Function GetUserGroupSingleSessionParameter(ByVal ParameterID As Integer, ByVal GroupID As Integer) As DataRow
        Return GetRow("SELECT sp.SessionParameterID, sp.ParameterName, sp.DefaultValue, sp.DataTypeCategory, s.UserGroupSessionID, s.SessionParameterValue " &
                      "FROM SessionParameters sp LEFT JOIN UserGroupSessions s ON s.SessionParameterID = sp.SessionParameterID AND s.GroupID = @GroupID " &
                      "WHERE sp.SessionParameterID = @ID", "GroupID", GroupID, "ID", ParameterID)
    End Function

    ''' <summary>
    ''' Inserts the organization's value when GroupSessionID is empty (returning the new ID in it),
    ''' else updates that row.
    ''' </summary>
    Public Sub SaveGroupSessionParameter(ByRef GroupSessionID As String, ByVal ParameterID As String, ByVal GroupID As Integer, ByVal Value As String)
        If String.IsNullOrEmpty(GroupSessionID) Then
            GroupSessionID = InsertRow("INSERT INTO UserGroupSessions (GroupID, SessionParameterID, SessionParameterValue) VALUES (@GroupID, @ParameterID, @Value)", "UserGroupSessions", "UserGroupSessionID",
                                       "GroupID", GroupID, "ParameterID", ToInt(ParameterID), "Value", If(Value, "")).ToString
        Else
            Execute("UPDATE UserGroupSessions SET SessionParameterValue = @Value WHERE UserGroupSessionID = @ID", "Value", If(Value, ""), "ID", ToInt(GroupSessionID))
        End If
    End Sub

    Public Sub RemoveGroupSessionParameter(ByVal GroupSessionID As Integer)
        Execute("DELETE FROM UserGroupSessions WHERE UserGroupSessionID = @ID", "ID", GroupSessionID)
    End Sub

    ''' <summary>
    ''' The parameter with the user's own value: UserSessionID and SessionParameterValue are null
    ''' when the user has none. Nothing for an unknown parameter.
    ''' </summary>
    Public Function GetUserSingleSessionParameter(ByVal ParameterID As Integer, ByVal UserID As Integer) As DataRow
        Return GetRow("SELECT sp.SessionParameterID, sp.ParameterName, sp.DefaultValue, sp.DataTypeCategory, s.UserSessionID, s.SessionParameterValue " &
                      "FROM SessionParameters sp LEFT JOIN UserSessions s ON s.SessionParameterID = sp.SessionParameterID AND s.UserID = @UserID " &
                      "WHERE sp.SessionParameterID = @ID", "UserID", UserID, "ID", ParameterID)
    End Function

    Public Sub SaveUserSessionParameter(ByRef UserSessionID As String, ByVal ParameterID As String, ByVal UserID As Integer, ByVal Value As String)
        If String.IsNullOrEmpty(UserSessionID) Then
            UserSessionID = InsertRow("INSERT INTO UserSessions (UserID, SessionParameterID, SessionParameterValue) VALUES (@UserID, @ParameterID, @Value)", "UserSessions", "UserSessionID",
                                      "UserID", UserID, "ParameterID", ToInt(ParameterID), "Value", If(Value, "")).ToString
        Else
            Execute("UPDATE UserSessions SET SessionParameterValue = @Value WHERE UserSessionID = @ID", "Value", If(Value, ""), "ID", ToInt(UserSessionID))
        End If
    End Sub

    Public Sub RemoveUserSessionParameter(ByVal UserSessionID As Integer)
        Execute("DELETE FROM UserSessions WHERE UserSessionID = @ID", "ID", UserSessionID)
    End Sub

    Public Sub RemoveSessionParametersByReport(ByVal ReportID As Integer)
        Execute("DELETE FROM ReportSessionParameters WHERE ReportID = @ReportID", "ReportID", ReportID)
    End Sub

    ''' <summary>
    ''' Keeps only the report's session values whose names are in the quoted, comma-separated list
    ''' (e.g. "'Region','Year'").
    ''' </summary>
    Public Sub RemoveExcessSessionParametersByReport(ByVal ParameterList As String, ByVal ReportID As Integer)
        Dim names As New List(Of String)
        For Each s As String In ParameterList.Split(","c)
            Dim sName As String = s.Trim.Trim("'"c)
            If sName.Length > 0 Then names.Add(sName)
        Next
        Dim args As New List(Of Object) From {"ReportID", ReportID}
        Execute("DELETE FROM ReportSessionParameters WHERE ReportID = @ReportID AND ParamName NOT IN (" & InList("N", names, args) & ")", args.ToArray)
    End Sub

    ''' <summary>
    ''' The session parameters of the collection that are not defined in the metadata, i.e. values
    ''' the host application put into the session.
    ''' </summary>
    Public Function GetExternalSessionParameters(ByVal SessionParameters As ahSessionParameterCollection) As ArrayList
        Dim alExternal As New ArrayList
        If IsNothing(SessionParameters) Then Return alExternal
        Dim dtDefined As DataTable = GetSessionParametersList()
        For Each sp As ahSessionParameter In SessionParameters
            If IsNothing(dtDefined.Rows.Find(sp.Name)) Then alExternal.Add(sp)
        Next
        Return alExternal
    End Function

    ''' <summary>
    ''' Replaces the external session values stored for a report and user by the given
    ''' ahSessionParameter items.
    ''' </summary>
    Public Sub UpdateExternalSessionParameters(ByVal ReportID As Integer, ByVal UserID As Integer, ByVal alParameters As ArrayList)
        Execute("DELETE FROM ReportSessionParameters WHERE ReportID = @ReportID AND UserID = @UserID", "ReportID", ReportID, "UserID", UserID)
        For Each sp As ahSessionParameter In alParameters
            Execute("INSERT INTO ReportSessionParameters (ReportID, UserID, ParamName, ParamValue) VALUES (@ReportID, @UserID, @Name, @Value)",
                    "ReportID", ReportID, "UserID", UserID, "Name", sp.Name, "Value", sp.Value)
        Next
    End Sub

End Class
