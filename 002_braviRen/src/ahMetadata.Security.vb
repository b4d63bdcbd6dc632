Imports System.Text.RegularExpressions

''' <summary>
''' Organizations (UserGroups), users, roles, permissions and rights, with the tables that link
''' them, plus themes and user profiles.
''' </summary>
Partial Public Class ahMetadata

    Private Const UserColumns As String = "u.UserID, u.UserName, u.FirstName, u.LastName, u.Email, u.Password, u.Locked, u.GroupID, u.LastPasswordChange, u.DefaultTheme"

    ''' <summary>
    ''' True when the user holds role 1, which reaches every database and object.
    ''' </summary>
    Private Function IsSystemAdministrator(ByVal UserID As Integer) As Boolean
        Return GetInteger("SELECT COUNT(*) FROM UserRoles WHERE UserID = @UserID AND RoleID = 1", "UserID", UserID) > 0
    End Function

    ''' <summary>
    ''' True when no row of TableName other than the one whose IDColumnName is IDColumnValue has
    ''' ColumnValue in ColumnName (compared without regard to case).
    ''' </summary>
    Public Function IsUnique(ByVal ColumnName As String, ByVal ColumnValue As String, ByVal IDColumnName As String, ByVal IDColumnValue As Object, ByVal TableName As String) As Boolean
        For Each sName As String In New String() {ColumnName, IDColumnName, TableName}
            If Not Regex.IsMatch(sName, "^\w+$") Then Throw New ArgumentException("Invalid name: " & sName)
        Next
        Dim sSQL As String = "SELECT COUNT(*) FROM " & TableName & " WHERE UPPER(" & ColumnName & ") = UPPER(@Value) AND " & IDColumnName & " <> @ID"
        Return GetInteger(sSQL, "Value", ColumnValue, "ID", ToInt(IDColumnValue, -1)) = 0
    End Function

#Region "Organizations"

    ''' <summary>
    ''' Organizations ordered by name: every one when GroupID is 0, else that one. With
    ''' bWithUserCount a UserCount column tells how many users each holds.
    ''' </summary>
    Public Function GetAllGroupInfo(ByVal GroupID As Integer, ByVal bWithUserCount As Boolean) As DataTable
        Dim sSQL As String = "SELECT g.GroupID, g.GroupName, g.Description, g.DefaultTheme"
        If bWithUserCount Then sSQL &= ", (SELECT COUNT(*) FROM Users u WHERE u.GroupID = g.GroupID) AS UserCount"
        sSQL &= " FROM UserGroups g WHERE (@GroupID = 0 OR g.GroupID = @GroupID) ORDER BY g.GroupName"
        Return SetKey(GetTable(sSQL, "UserGroups", "GroupID", GroupID), "GroupID")
    End Function

    Public Function GetGroupInfo(ByVal GroupID As Integer) As DataTable
        Return GetTable("SELECT GroupID, GroupName, Description, DefaultTheme FROM UserGroups WHERE GroupID = @GroupID", "UserGroups", "GroupID", GroupID)
    End Function

    ''' <summary>
    ''' The users of an organization, ordered by user name.
    ''' </summary>
    Public Function GetUsersInfo(ByVal GroupID As Integer) As DataTable
        Return GetTable("SELECT " & UserColumns & " FROM Users u WHERE u.GroupID = @GroupID ORDER BY u.UserName", "Users", "GroupID", GroupID)
    End Function

    ''' <summary>
    ''' Organizations linked to a role (sFilter ""), not linked to it ("NOT"), or all of them
    ''' ("no_role"). A non-empty GroupIDs list (comma separated) keeps only those organizations.
    ''' </summary>
    Public Function GetUserGroups(ByVal RoleID As String, ByVal sFilter As String, ByVal GroupIDs As String) As DataTable
        Dim args As New List(Of Object)
        Dim sSQL As String = "SELECT g.GroupID, g.GroupName, g.Description, g.DefaultTheme FROM UserGroups g WHERE 1 = 1"
        Select Case sFilter.ToUpperInvariant
            Case "NO_ROLE"
            Case "NOT"
                sSQL &= " AND g.GroupID NOT IN (SELECT GroupID FROM UserGroupRoles WHERE RoleID = @RoleID)"
                args.AddRange(New Object() {"RoleID", ToInt(RoleID)})
            Case Else
                sSQL &= " AND g.GroupID IN (SELECT GroupID FROM UserGroupRoles WHERE RoleID = @RoleID)"
                args.AddRange(New Object() {"RoleID", ToInt(RoleID)})
        End Select
        If Not String.IsNullOrEmpty(GroupIDs) Then sSQL &= " AND g.GroupID IN (" & InList("G", ToIDList(GroupIDs), args) & ")"
        sSQL &= " ORDER BY g.GroupName"
        Return SetKey(GetTable(sSQL, "UserGroups", args.ToArray), "GroupID")
    End Function

    Public Function InsertUserGroup(ByVal GroupName As String, ByVal Description As String, ByVal Theme As String) As Integer
        Return InsertRow("INSERT INTO UserGroups (GroupName, Description, DefaultTheme) VALUES (@GroupName, @Description, @Theme)", "UserGroups", "GroupID",
                         "GroupName", GroupName, "Description", Description, "Theme", NullIfEmpty(Theme))
    End Function

    Public Sub UpdateUserGroup(ByVal GroupID As Integer, ByVal GroupName As String, ByVal Description As String, ByVal Theme As String)
        Execute("UPDATE UserGroups SET GroupName = @GroupName, Description = @Description, DefaultTheme = @Theme WHERE GroupID = @GroupID",
                "GroupName", GroupName, "Description", Description, "Theme", NullIfEmpty(Theme), "GroupID", GroupID)
    End Sub

    ''' <summary>
    ''' Removes an organization with its users (and their reports), its reports, folders, role
    ''' links and session values. Organization 1 (Default) is never removed: False.
    ''' </summary>
    Public Function RemoveGroup(ByVal GroupID As Integer, ByVal PhysicalPath As String, ByVal BackupPath As String, ByVal Product As String) As Boolean
        If GroupID <= 1 Then Return False
        If IsNothing(GetRow("SELECT GroupID FROM UserGroups WHERE GroupID = @GroupID", "GroupID", GroupID)) Then Return False
        For Each dr As DataRow In GetUsersInfo(GroupID).Rows
            RemoveUser(CInt(dr("UserID")), False, PhysicalPath, BackupPath, Product)
        Next
        Dim sMessage As String = ""
        For Each dr As DataRow In GetTable("SELECT ID FROM UserReport WHERE OwnerGroupID = @GroupID AND FolderType = 2", "Reports", "GroupID", GroupID).Rows
            DeleteReport(CInt(dr("ID")), PhysicalPath, False, Product, BackupPath, sMessage)
        Next
        Execute("DELETE FROM Folders WHERE GroupID = @GroupID AND FolderType = 2", "GroupID", GroupID)
        Execute("DELETE FROM UserGroupRoles WHERE GroupID = @GroupID", "GroupID", GroupID)
        Execute("DELETE FROM UserGroupSessions WHERE GroupID = @GroupID", "GroupID", GroupID)
        Return Execute("DELETE FROM UserGroups WHERE GroupID = @GroupID", "GroupID", GroupID) > 0
    End Function

    Public Function GetDefaultThemeForUserGroup(ByVal GroupID As Integer) As String
        Dim o As Object = GetScalar("SELECT DefaultTheme FROM UserGroups WHERE GroupID = @GroupID", "GroupID", GroupID)
        If IsNothing(o) Then Return Nothing
        Return o.ToString
    End Function

    ''' <summary>
    ''' The user's own theme, else the theme of the user's organization.
    ''' </summary>
    Public Function GetDefaultThemeForUser(ByVal UserName As String) As String
        Dim dr As DataRow = GetRow("SELECT u.DefaultTheme, g.DefaultTheme AS GroupTheme FROM Users u LEFT JOIN UserGroups g ON g.GroupID = u.GroupID WHERE UPPER(u.UserName) = UPPER(@UserName)", "UserName", UserName)
        If IsNothing(dr) Then Return Nothing
        If Not String.IsNullOrEmpty(dr("DefaultTheme").ToString) Then Return dr("DefaultTheme").ToString
        If IsDBNull(dr("GroupTheme")) Then Return Nothing
        Return dr("GroupTheme").ToString
    End Function

#End Region

#Region "Users"

    ''' <summary>
    ''' The ID of the user with this name (compared without regard to case), or 0 when there is none.
    ''' </summary>
    Public Function GetUserID(ByVal UserName As String) As Integer
        Return GetInteger("SELECT UserID FROM Users WHERE UPPER(UserName) = UPPER(@UserName)", "UserName", UserName)
    End Function

    ''' <summary>
    ''' One row with the user's fields and the organization name; no row for an unknown ID.
    ''' </summary>
    Public Function GetUserInfo(ByVal UserID As Integer) As DataTable
        Return GetTable("SELECT " & UserColumns & ", g.GroupName FROM Users u LEFT JOIN UserGroups g ON g.GroupID = u.GroupID WHERE u.UserID = @UserID", "Users", "UserID", UserID)
    End Function

    ''' <summary>
    ''' Users linked to a role (sFilter "") or not linked to it ("NOT"), from one organization when
    ''' GroupID is positive, else from the organizations in GroupFilter (comma separated IDs), else
    ''' from all.
    ''' </summary>
    Public Function GetUsers(ByVal RoleID As String, ByVal GroupID As Integer, ByVal GroupFilter As String, ByVal sFilter As String) As DataTable
        Dim args As New List(Of Object) From {"RoleID", ToInt(RoleID)}
        Dim sSQL As String = "SELECT " & UserColumns & ", g.GroupName FROM Users u LEFT JOIN UserGroups g ON g.GroupID = u.GroupID WHERE u.UserID " &
            If(sFilter.ToUpperInvariant = "NOT", "NOT IN", "IN") & " (SELECT UserID FROM UserRoles WHERE RoleID = @RoleID)"
        If GroupID > 0 Then
            sSQL &= " AND u.GroupID = @GroupID"
            args.AddRange(New Object() {"GroupID", GroupID})
        ElseIf Not String.IsNullOrEmpty(GroupFilter) Then
            sSQL &= " AND u.GroupID IN (" & InList("G", ToIDList(GroupFilter), args) & ")"
        End If
        sSQL &= " ORDER BY u.UserName"
        Return SetKey(GetTable(sSQL, "Users", args.ToArray), "UserID")
    End Function

    ''' <summary>
    ''' Adds a user and returns its ID, or -1 with the reason in ReturnedMessage. The password is
    ''' stored in the sGetPasswordHash100 form unless bPasswordIsHashed. bPasswordChanged False
    ''' leaves LastPasswordChange empty, which makes the user change the password at the next login.
    ''' </summary>
    Public Function InsertUser(ByVal GroupID As Integer, ByVal UserName As String, ByVal FirstName As String, ByVal LastName As String, ByVal Email As String,
                               ByVal Password As String, ByRef ReturnedMessage As String, ByVal bLocked As Boolean, ByVal bPasswordIsHashed As Boolean,
                               ByVal bCheckUnique As Boolean, ByVal bPasswordChanged As Boolean) As Integer
        If String.IsNullOrEmpty(UserName) Then
            ReturnedMessage = "User name is required."
            Return -1
        End If
        If IsNothing(GetRow("SELECT GroupID FROM UserGroups WHERE GroupID = @GroupID", "GroupID", GroupID)) Then
            ReturnedMessage = "Organization " & GroupID.ToString & " does not exist."
            Return -1
        End If
        If bCheckUnique AndAlso Not IsUnique("UserName", UserName, "UserID", -1, "Users") Then
            ReturnedMessage = "This user name already exists in the database. Please select another name."
            Return -1
        End If
        If Not bPasswordIsHashed Then Password = ahUtility.sGetPasswordHash100(If(Password, ""))
        Return InsertRow("INSERT INTO Users (UserName, FirstName, LastName, Email, Password, Locked, GroupID, LastPasswordChange) " &
                         "VALUES (@UserName, @FirstName, @LastName, @Email, @Password, @Locked, @GroupID, @LastPasswordChange)", "Users", "UserID",
                         "UserName", UserName, "FirstName", FirstName, "LastName", LastName, "Email", Email, "Password", Password,
                         "Locked", bLocked, "GroupID", GroupID, "LastPasswordChange", If(bPasswordChanged, CObj(Now), DBNull.Value))
    End Function

    ''' <summary>
    ''' Updates name, first and last name and e-mail, and the locked flag when UpdateLocked.
    ''' </summary>
    Public Sub UpdateUserInfo(ByVal UserID As Integer, ByVal UserName As String, ByVal FirstName As String, ByVal LastName As String, ByVal Email As String,
                              ByVal UpdateLocked As Boolean, ByVal Locked As Boolean)
        Execute("UPDATE Users SET UserName = @UserName, FirstName = @FirstName, LastName = @LastName, Email = @Email WHERE UserID = @UserID",
                "UserName", UserName, "FirstName", FirstName, "LastName", LastName, "Email", Email, "UserID", UserID)
        If UpdateLocked Then Execute("UPDATE Users SET Locked = @Locked WHERE UserID = @UserID", "Locked", Locked, "UserID", UserID)
    End Sub

    ''' <summary>
    ''' As the other overload, and also stores Password (hashed) when it is not Nothing and differs
    ''' from the stored one; bPasswordChanged then says whether it counts as changed by the user.
    ''' </summary>
    Public Sub UpdateUserInfo(ByVal UserID As Integer, ByVal UserName As String, ByVal FirstName As String, ByVal LastName As String, ByVal Email As String,
                              ByVal Password As String, ByVal UpdateLocked As Boolean, ByVal Locked As Boolean, Optional ByVal bPasswordChanged As Boolean = True)
        UpdateUserInfo(UserID, UserName, FirstName, LastName, Email, UpdateLocked, Locked)
        If IsNothing(Password) Then Return
        Dim oStored As Object = GetScalar("SELECT Password FROM Users WHERE UserID = @UserID", "UserID", UserID)
        If IsNothing(oStored) OrElse oStored.ToString <> ahUtility.sGetPasswordHash100(Password) Then UpdateUserPassword(UserID, Password, bPasswordChanged)
    End Sub

    ''' <summary>
    ''' Stores the new password in the sGetPasswordHash100 form. bPasswordChanged False clears
    ''' LastPasswordChange, so the user must change it at the next login.
    ''' </summary>
    Public Sub UpdateUserPassword(ByVal UserID As Integer, ByVal NewPassword As String, ByVal bPasswordChanged As Boolean)
        Execute("UPDATE Users SET Password = @Password, LastPasswordChange = @Changed WHERE UserID = @UserID",
                "Password", ahUtility.sGetPasswordHash100(If(NewPassword, "")), "Changed", If(bPasswordChanged, CObj(Now), DBNull.Value), "UserID", UserID)
    End Sub

    ''' <summary>
    ''' Removes a user with its role links, session values, profile, schedules, personal folders and
    ''' personal reports. Its shared reports are deleted too, unless DontRemoveSharedReports, when
    ''' they pass to the first system administrator. The last system administrator is never
    ''' removed.
    ''' </summary>
    Public Function RemoveUser(ByVal UserID As Integer, ByVal DontRemoveSharedReports As Boolean, ByVal PhysicalPath As String, ByVal BackupPath As String, ByVal Product As String) As Boolean
        If IsNothing(GetRow("SELECT UserID FROM Users WHERE UserID = @UserID", "UserID", UserID)) Then Return False
        Dim nAdminID As Integer = GetInteger("SELECT MIN(UserID) FROM UserRoles WHERE RoleID = 1 AND UserID <> @UserID", "UserID", UserID)
        If nAdminID = 0 AndAlso IsSystemAdministrator(UserID) Then Return False
        Dim sMessage As String = ""
        For Each dr As DataRow In GetTable("SELECT ID, FolderType FROM UserReport WHERE UserID = @UserID", "Reports", "UserID", UserID).Rows
            If CInt(dr("FolderType")) <> FileManager.FolderType.PrivateFolder AndAlso DontRemoveSharedReports AndAlso nAdminID > 0 Then
                Execute("UPDATE UserReport SET UserID = @AdminID WHERE ID = @ID", "AdminID", nAdminID, "ID", CInt(dr("ID")))
            Else
                DeleteReport(CInt(dr("ID")), PhysicalPath, False, Product, BackupPath, sMessage)
            End If
        Next
        Execute("DELETE FROM Folders WHERE UserID = @UserID AND FolderType = 1", "UserID", UserID)
        Execute("DELETE FROM ReportSchedules WHERE UserID = @UserID", "UserID", UserID)
        Execute("DELETE FROM UserRoles WHERE UserID = @UserID", "UserID", UserID)
        Execute("DELETE FROM UserSessions WHERE UserID = @UserID", "UserID", UserID)
        Execute("DELETE FROM UserProfile WHERE UserID = @UserID", "UserID", UserID)
        Return Execute("DELETE FROM Users WHERE UserID = @UserID", "UserID", UserID) > 0
    End Function

    ''' <summary>
    ''' The user's role IDs as a comma-separated list, e.g. "1,4"; "" when the user has none.
    ''' </summary>
    Public Function GetUserRoles(ByVal UserID As Integer) As String
        Dim ids As New List(Of String)
        For Each dr As DataRow In GetTable("SELECT RoleID FROM UserRoles WHERE UserID = @UserID ORDER BY RoleID", "Roles", "UserID", UserID).Rows
            ids.Add(dr("RoleID").ToString)
        Next
        Return String.Join(",", ids.ToArray)
    End Function

    ''' <summary>
    ''' The stored profile properties of a user, keyed by PropertyName.
    ''' </summary>
    Public Function GetUserProfile(ByVal UserName As String) As DataTable
        Dim dt As DataTable = GetTable("SELECT p.UserProfileID, p.UserID, p.PropertyName, p.PropertyValue FROM UserProfile p INNER JOIN Users u ON u.UserID = p.UserID WHERE UPPER(u.UserName) = UPPER(@UserName)", "UserProfile", "UserName", UserName)
        dt.PrimaryKey = New DataColumn() {dt.Columns("PropertyName")}
        Return dt
    End Function

    ''' <summary>
    ''' Writes the rows of a profile table: rows with UserProfileID -1 are inserted, the others
    ''' updated.
    ''' </summary>
    Public Sub UpdateUserProfile(ByVal UserID As Integer, ByVal Profile As DataTable)
        For Each dr As DataRow In Profile.Rows
            If dr.RowState = DataRowState.Deleted Then Continue For
            Dim oValue As Object = If(IsDBNull(dr("PropertyValue")), DBNull.Value, CObj(dr("PropertyValue").ToString))
            If ToInt(dr("UserProfileID"), -1) <= 0 Then
                dr("UserProfileID") = InsertRow("INSERT INTO UserProfile (UserID, PropertyName, PropertyValue) VALUES (@UserID, @PropertyName, @PropertyValue)", "UserProfile", "UserProfileID",
                                                "UserID", UserID, "PropertyName", dr("PropertyName").ToString, "PropertyValue", oValue)
            Else
                Execute("UPDATE UserProfile SET PropertyValue = @PropertyValue WHERE UserProfileID = @ID", "PropertyValue", oValue, "ID", CInt(dr("UserProfileID")))
            End If
        Next
        Profile.AcceptChanges()
    End Sub

#End Region

#Region "Roles"

    Private Const RoleColumns As String = "r.RoleID, r.RoleName, r.Description, r.ProductType"

    Public Function GetRole(ByVal RoleID As Object) As DataTable
        Return GetTable("SELECT " & RoleColumns & " FROM Role r WHERE r.RoleID = @RoleID", "Role", "RoleID", ToInt(RoleID))
    End Function

    ''' <summary>
    ''' Roles linked to an organization (all roles when GroupID is 0), narrowed to the roles of a
    ''' user when UserID is positive.
    ''' </summary>
    Public Function GetAllRoles(ByVal GroupID As Integer, ByVal UserID As Integer) As DataTable
        Dim sSQL As String = "SELECT " & RoleColumns & " FROM Role r WHERE (@GroupID = 0 OR r.RoleID IN (SELECT RoleID FROM UserGroupRoles WHERE GroupID = @GroupID))" &
                             " AND (@UserID <= 0 OR r.RoleID IN (SELECT RoleID FROM UserRoles WHERE UserID = @UserID)) ORDER BY r.RoleName"
        Return SetKey(GetTable(sSQL, "Role", "GroupID", GroupID, "UserID", UserID), "RoleID")
    End Function

    ''' <summary>
    ''' Roles of the organization GroupID that are linked to the user (sFilter "") or not ("NOT").
    ''' </summary>
    Public Function GetRoles(ByVal UserID As String, ByVal sFilter As String, ByVal GroupID As Integer) As DataTable
        Dim sSQL As String = "SELECT " & RoleColumns & " FROM Role r WHERE r.RoleID IN (SELECT RoleID FROM UserGroupRoles WHERE GroupID = @GroupID) AND r.RoleID " &
            If(sFilter.ToUpperInvariant = "NOT", "NOT IN", "IN") & " (SELECT RoleID FROM UserRoles WHERE UserID = @UserID) ORDER BY r.RoleName"
        Return SetKey(GetTable(sSQL, "Role", "GroupID", GroupID, "UserID", ToInt(UserID)), "RoleID")
    End Function

    ''' <summary>
    ''' Adds a role and returns its ID, or -1 with the reason in ReturnedMessage when the name is
    ''' taken.
    ''' </summary>
    Public Function InsertRole(ByVal RoleName As String, ByVal Description As String, ByRef ReturnedMessage As String, ByVal ProductType As String) As Integer
        If String.IsNullOrEmpty(RoleName) Then
            ReturnedMessage = "Role name is required."
            Return -1
        End If
        If Not IsUnique("RoleName", RoleName, "RoleID", -1, "Role") Then
            ReturnedMessage = "This role already exists in the database. Please select another name."
            Return -1
        End If
        Return InsertRow("INSERT INTO Role (RoleName, Description, ProductType) VALUES (@RoleName, @Description, @ProductType)", "Role", "RoleID",
                         "RoleName", RoleName, "Description", Description, "ProductType", ProductType)
    End Function

    Public Sub UpdateRoleInfo(ByVal RoleID As Integer, ByVal RoleName As String, ByVal Description As String)
        Execute("UPDATE Role SET RoleName = @RoleName, Description = @Description WHERE RoleID = @RoleID", "RoleName", RoleName, "Description", Description, "RoleID", RoleID)
    End Sub

    ''' <summary>
    ''' Removes a role with all its links. Role 1 is never removed: False.
    ''' </summary>
    Public Function RemoveRole(ByVal RoleID As Integer, ByVal ProductType As String) As Boolean
        If RoleID <= 1 Then Return False
        For Each sTable As String In New String() {"RolePermissions", "UserRoles", "UserGroupRoles", "RoleDatabases", "RoleObjects", "RoleColumns"}
            Execute("DELETE FROM " & sTable & " WHERE RoleID = @RoleID", "RoleID", RoleID)
        Next
        Return Execute("DELETE FROM Role WHERE RoleID = @RoleID", "RoleID", RoleID) > 0
    End Function

    Private Function FindID(ByVal sSQLByName As String, ByVal sName As String, ByVal sWhat As String) As Integer
        Dim n As Integer = GetInteger(sSQLByName, "Name", sName)
        If n = 0 Then Throw New ArgumentException(sWhat & " '" & sName & "' does not exist.")
        Return n
    End Function

    Private Function PermissionIDByName(ByVal PermissionName As String) As Integer
        Return FindID("SELECT PermissionID FROM Permissions WHERE UPPER(Permission) = UPPER(@Name)", PermissionName, "Permission")
    End Function

    Private Function UserIDByName(ByVal UserName As String) As Integer
        Return FindID("SELECT UserID FROM Users WHERE UPPER(UserName) = UPPER(@Name)", UserName, "User")
    End Function

    ''' <summary>
    ''' A database is named by its ID or by its description.
    ''' </summary>
    Private Function DatabaseIDByName(ByVal DatabaseName As String) As Integer
        Dim n As Integer
        If Integer.TryParse(DatabaseName, n) Then Return n
        Return FindID("SELECT DatabaseID FROM SourceDatabase WHERE UPPER(Description) = UPPER(@Name)", DatabaseName, "Database")
    End Function

    Private Function GroupIDByName(ByVal GroupName As String) As Integer
        Dim n As Integer = GetInteger("SELECT GroupID FROM UserGroups WHERE UPPER(GroupName) = UPPER(@Name)", "Name", GroupName)
        If n = 0 AndAlso Integer.TryParse(GroupName, n) Then Return n
        If n = 0 Then Throw New ArgumentException("Organization '" & GroupName & "' does not exist.")
        Return n
    End Function

    ''' <summary>
    ''' Adds a link row unless bConditional and the link already exists.
    ''' </summary>
    Private Sub LinkRole(ByVal sTable As String, ByVal sColumn As String, ByVal nID As Integer, ByVal RoleID As String, ByVal bConditional As Boolean)
        Dim nRoleID As Integer = ToInt(RoleID)
        If bConditional AndAlso GetInteger("SELECT COUNT(*) FROM " & sTable & " WHERE " & sColumn & " = @ID AND RoleID = @RoleID", "ID", nID, "RoleID", nRoleID) > 0 Then Return
        Execute("INSERT INTO " & sTable & " (" & sColumn & ", RoleID) VALUES (@ID, @RoleID)", "ID", nID, "RoleID", nRoleID)
    End Sub

    Private Sub UnlinkRole(ByVal sTable As String, ByVal sColumn As String, ByVal nID As Integer, ByVal RoleID As String, ByRef ReturnedMessage As String)
        If Execute("DELETE FROM " & sTable & " WHERE " & sColumn & " = @ID AND RoleID = @RoleID", "ID", nID, "RoleID", ToInt(RoleID)) = 0 Then
            ReturnedMessage = "The link to role " & RoleID & " did not exist."
        End If
    End Sub

    Public Sub InsertRolePermission(ByVal PermissionName As String, ByVal RoleID As String)
        LinkRole("RolePermissions", "PermissionID", PermissionIDByName(PermissionName), RoleID, False)
    End Sub

    Public Sub InsertRolePermissionConditional(ByVal PermissionName As String, ByVal RoleID As String)
        LinkRole("RolePermissions", "PermissionID", PermissionIDByName(PermissionName), RoleID, True)
    End Sub

    Public Sub RemoveRolePermission(ByVal PermissionName As String, ByVal RoleID As String, ByRef ReturnedMessage As String)
        UnlinkRole("RolePermissions", "PermissionID", PermissionIDByName(PermissionName), RoleID, ReturnedMessage)
    End Sub

    Public Sub InsertUserRole(ByVal UserName As String, ByVal RoleID As String)
        LinkRole("UserRoles", "UserID", UserIDByName(UserName), RoleID, False)
    End Sub

    Public Sub InsertUserRoleConditional(ByVal UserName As String, ByVal RoleID As String)
        LinkRole("UserRoles", "UserID", UserIDByName(UserName), RoleID, True)
    End Sub

    Public Sub InsertUserRoleConditional(ByVal UserID As Integer, ByVal RoleID As String)
        LinkRole("UserRoles", "UserID", UserID, RoleID, True)
    End Sub

    Public Sub RemoveUserRole(ByVal UserName As String, ByVal RoleID As String, ByRef ReturnedMessage As String)
        UnlinkRole("UserRoles", "UserID", UserIDByName(UserName), RoleID, ReturnedMessage)
    End Sub

    Public Sub RemoveUserRole(ByVal UserID As Integer, ByVal RoleID As String, ByRef ReturnedMessage As String)
        UnlinkRole("UserRoles", "UserID", UserID, RoleID, ReturnedMessage)
    End Sub

    Public Sub InsertDatabaseRole(ByVal DatabaseName As String, ByVal RoleID As String)
        LinkRole("RoleDatabases", "DatabaseID", DatabaseIDByName(DatabaseName), RoleID, False)
    End Sub

    Public Sub InsertDatabaseRoleConditional(ByVal DatabaseName As String, ByVal RoleID As String)
        LinkRole("RoleDatabases", "DatabaseID", DatabaseIDByName(DatabaseName), RoleID, True)
    End Sub

    Public Sub RemoveDatabaseRole(ByVal DatabaseName As String, ByVal RoleID As String, ByRef ReturnedMessage As String)
        UnlinkRole("RoleDatabases", "DatabaseID", DatabaseIDByName(DatabaseName), RoleID, ReturnedMessage)
    End Sub

    Public Sub InsertUserGroupRole(ByVal GroupName As String, ByVal RoleID As String)
        LinkRole("UserGroupRoles", "GroupID", GroupIDByName(GroupName), RoleID, False)
    End Sub

    Public Sub InsertUserGroupRoleConditional(ByVal GroupName As String, ByVal RoleID As String)
        LinkRole("UserGroupRoles", "GroupID", GroupIDByName(GroupName), RoleID, True)
    End Sub

    Public Sub RemoveUserGroupRole(ByVal GroupName As String, ByVal RoleID As String, ByRef ReturnedMessage As String)
        UnlinkRole("UserGroupRoles", "GroupID", GroupIDByName(GroupName), RoleID, ReturnedMessage)
    End Sub

#End Region

#Region "Permissions and rights"

    Public Function GetPermissionPackages() As DataTable
        Return SetKey(GetTable("SELECT PermissionID, Permission, Description FROM Permissions ORDER BY Permission", "Permissions"), "PermissionID")
    End Function

    Public Function GetPermission(ByVal PermissionID As Integer) As DataTable
        Return GetTable("SELECT PermissionID, Permission, Description FROM Permissions WHERE PermissionID = @ID", "Permissions", "ID", PermissionID)
    End Function

    ''' <summary>
    ''' Permissions linked to a role (sFilter "") or not linked to it ("NOT").
    ''' </summary>
    Public Function GetPermissions(ByVal RoleID As String, ByVal sFilter As String) As DataTable
        Dim sSQL As String = "SELECT PermissionID, Permission, Description FROM Permissions WHERE PermissionID " &
            If(sFilter.ToUpperInvariant = "NOT", "NOT IN", "IN") & " (SELECT PermissionID FROM RolePermissions WHERE RoleID = @RoleID) ORDER BY Permission"
        Return SetKey(GetTable(sSQL, "Permissions", "RoleID", ToInt(RoleID)), "PermissionID")
    End Function

    ''' <summary>
    ''' Adds a permission and returns its ID (PermissionID when positive, else a new one), or -1
    ''' with the reason in ReturnedMessage when the name is taken and duplicates are not allowed.
    ''' </summary>
    Public Function InsertPermission(ByVal PermissionName As String, ByVal Description As String, ByRef ReturnedMessage As String,
                                     ByVal bAllowDuplicateName As Boolean, ByVal PermissionID As Integer) As Integer
        If String.IsNullOrEmpty(PermissionName) Then
            ReturnedMessage = "Permission name is required."
            Return -1
        End If
        If Not bAllowDuplicateName AndAlso Not IsUnique("Permission", PermissionName, "PermissionID", -1, "Permissions") Then
            ReturnedMessage = "This permission already exists in the database. Please select another name."
            Return -1
        End If
        If PermissionID > 0 Then
            Execute("INSERT INTO Permissions (PermissionID, Permission, Description) VALUES (@ID, @Permission, @Description)",
                    "ID", PermissionID, "Permission", PermissionName, "Description", Description)
            Return PermissionID
        End If
        Return InsertRow("INSERT INTO Permissions (Permission, Description) VALUES (@Permission, @Description)", "Permissions", "PermissionID",
                         "Permission", PermissionName, "Description", Description)
    End Function

    Public Sub UpdatePermission(ByVal PermissionID As Integer, ByVal PermissionName As String, ByVal Description As String)
        Execute("UPDATE Permissions SET Permission = @Permission, Description = @Description WHERE PermissionID = @ID",
                "Permission", PermissionName, "Description", Description, "ID", PermissionID)
    End Sub

    ''' <summary>
    ''' Removes a permission and its links. Permission 1 (all rights) is never removed: False.
    ''' </summary>
    Public Function RemovePermission(ByVal PermissionID As Integer) As Boolean
        If PermissionID <= 1 Then Return False
        Execute("DELETE FROM PermissionRights WHERE PermissionID = @ID", "ID", PermissionID)
        Execute("DELETE FROM RolePermissions WHERE PermissionID = @ID", "ID", PermissionID)
        Return Execute("DELETE FROM Permissions WHERE PermissionID = @ID", "ID", PermissionID) > 0
    End Function

    ''' <summary>
    ''' Links a right, named by RightName or by its ID, to a permission (once).
    ''' </summary>
    Public Sub InsertPermissionRight(ByVal RightName As String, ByVal PermissionID As Integer)
        Dim nRightID As Integer
        If Integer.TryParse(RightName, nRightID) Then
            InsertPermissionRight(nRightID, PermissionID)
            Return
        End If
        InsertPermissionRight(FindID("SELECT RightID FROM Rights WHERE UPPER(RightName) = UPPER(@Name)", RightName, "Right"), PermissionID)
    End Sub

    Public Sub InsertPermissionRight(ByVal RightID As Integer, ByVal PermissionID As Integer)
        If GetInteger("SELECT COUNT(*) FROM PermissionRights WHERE PermissionID = @PermissionID AND RightID = @RightID", "PermissionID", PermissionID, "RightID", RightID) > 0 Then Return
        Execute("INSERT INTO PermissionRights (PermissionID, RightID) VALUES (@PermissionID, @RightID)", "PermissionID", PermissionID, "RightID", RightID)
    End Sub

    Public Sub RemovePermissionRight(ByVal RightID As Integer, ByVal PermissionID As Integer)
        Execute("DELETE FROM PermissionRights WHERE PermissionID = @PermissionID AND RightID = @RightID", "PermissionID", PermissionID, "RightID", RightID)
    End Sub

    ''' <summary>
    ''' Rights linked to a permission (sFilter "") or not linked to it ("NOT").
    ''' </summary>
    Public Function GetRights(ByVal PermissionID As String, ByVal sFilter As String) As DataTable
        Dim sSQL As String = "SELECT RightID, RightName, Description FROM Rights WHERE RightID " &
            If(sFilter.ToUpperInvariant = "NOT", "NOT IN", "IN") & " (SELECT RightID FROM PermissionRights WHERE PermissionID = @ID) ORDER BY RightName"
        Return SetKey(GetTable(sSQL, "Rights", "ID", ToInt(PermissionID)), "RightID")
    End Function

    ''' <summary>
    ''' Permission 1 must hold every right. The rights it lacks are added to alRights as ListPairs
    ''' (RightID, RightName); True when there are none.
    ''' </summary>
    Public Function IsRightUpToDate(ByVal alRights As ArrayList) As Boolean
        For Each dr As DataRow In GetRights("1", "NOT").Rows
            Dim pair As New ListPair
            pair.ID = CInt(dr("RightID"))
            pair.Value = dr("RightName").ToString
            alRights.Add(pair)
        Next
        Return alRights.Count = 0
    End Function

    ''' <summary>
    ''' Gives permission 1 the rights whose IDs are listed.
    ''' </summary>
    Public Sub UpdateDBRights(ByVal alRightIDs As ArrayList)
        For Each oID As Object In alRightIDs
            InsertPermissionRight(ToInt(oID), 1)
        Next
    End Sub

#End Region

End Class
