Option Strict Off
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports System.IO
Imports System.Math
Imports System.Xml
Imports braviRen
Imports braviRen.ahUtility

''' <summary>
''' This class is an entry point over ahMetadata and the service classes, using the connections set
''' up in the constructor. Most readers catch every exception and return Nothing or an empty value,
''' so callers must check the result instead of catching.
''' </summary>
Public Class ahInterface
    Dim myMetaData As braviRen.ahMetadata
    Dim myAdHocPath As String
    Dim myDBContext As New DatabaseContext

    ''' <summary>
    ''' Create apare ahInterface
    ''' </summary>
    ''' <param name="AdHocPath">The fully qualified physical path to Ad Hoc Reporting instance</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal AdHocPath As String)

        ' Only one trailing backslash is removed; for example, "C:\AH\" becomes "C:\AH", but
        ' "C:\AH\\" keeps one.
        If AdHocPath.EndsWith("\") Then
            AdHocPath = AdHocPath.Remove(AdHocPath.Length - 1, 1)
        End If
        myAdHocPath = AdHocPath
        ' This is set before Init runs, and it gets the same trimmed path as myAdHocPath.
        InstancePhysicalPath = AdHocPath

        myDBContext.Init()

        ' This must follow Init, because it uses the metadata connection Init prepares.
        myMetaData = New braviRen.ahMetadata(myDBContext.MetadataConnection)
    End Sub

#Region "Organizations"

    ''' <summary>
    ''' Gets organizations 
    ''' </summary>
    ''' <returns>DataTable with Organizations details</returns>
    ''' <remarks></remarks>
    <Obsolete("GetGroups has been deprecated. Use GetOrganizations instead.", False)>
    Public Function GetGroups() As DataTable
        Return GetOrganizations()
    End Function

    ''' <summary>
    ''' Gets organizations 
    ''' </summary>
    ''' <returns>DataTable with Organizations details</returns>
    ''' <remarks></remarks>
    Public Function GetOrganizations() As DataTable
        Dim dtGrp As DataTable = Nothing
        Try
            ' Any failure leaves dtGrp as Nothing, which the caller receives.
            dtGrp = myMetaData.GetAllGroupInfo(0, False)
        Catch
        End Try
        Return dtGrp
    End Function

    ''' <summary>
    ''' Gets Organization details for a particular Organization ID
    ''' </summary>
    ''' <param name="GroupID">Organization ID</param>
    ''' <returns>DataRow with Organization details</returns>
    ''' <remarks></remarks>
    <Obsolete("GetGroupInfo has been deprecated. Use GetOrganizationInfo instead.", False)>
    Public Function GetGroupInfo(ByVal GroupID As Integer) As DataRow
        Return GetOrganizationInfo(GroupID)
    End Function

    ''' <summary>
    ''' Gets Organization details for a particular Organization ID
    ''' </summary>
    ''' <param name="nID">Organization ID</param>
    ''' <returns>DataRow with Organization details</returns>
    ''' <remarks></remarks>
    Public Function GetOrganizationInfo(ByVal nID As Integer) As DataRow
        Dim drGrp As DataRow
        Dim dtGrp As DataTable

        Try
            dtGrp = myMetaData.GetGroupInfo(nID)
            ' With no matching row, or on an exception, drGrp is never assigned and Nothing is
            ' returned.
            If dtGrp.Rows.Count > 0 Then
                drGrp = dtGrp.Rows(0)
            End If
        Catch
        End Try
        Return drGrp
    End Function

    ''' <summary>
    ''' Gets Users of a given organization
    ''' </summary>
    ''' <param name="GroupID">Organization ID</param>
    ''' <returns>DataTable with User details</returns>
    ''' <remarks></remarks>
    <Obsolete("GetGroupUsers has been deprecated. Use GetOrganizationUsers instead.", False)>
    Public Function GetGroupUsers(ByVal GroupID As Integer) As DataTable
        Return GetOrganizationUsers(GroupID)
    End Function

    ''' <summary>
    ''' Gets Users of a given organization
    ''' </summary>
    ''' <param name="nID">Organization ID</param>
    ''' <returns>DataTable with User details</returns>
    ''' <remarks></remarks>
    Public Function GetOrganizationUsers(ByVal nID As Integer) As DataTable
        Dim dtUsers As DataTable
        Try
            dtUsers = myMetaData.GetUsersInfo(nID)
        Catch
        End Try
        Return dtUsers
    End Function

    ''' <summary>
    ''' Creates a new Organization
    ''' </summary>
    ''' <param name="GroupName">Organization Name</param>
    ''' <param name="Description">Organization Description</param>
    ''' <param name="sTheme">Organization Theme</param>
    ''' <param name="ReturnedMessage">Contains any errors (if any)</param>
    ''' <returns>Organization ID</returns>
    ''' <remarks></remarks>
    <Obsolete("CreateGroup has been deprecated. Use CreateOrganization instead.", False)>
    Public Function CreateGroup(ByVal GroupName As String, ByVal Description As String, ByVal sTheme As String, ByRef ReturnedMessage As String) As Integer
        Return CreateOrganization(GroupName, Description, sTheme, ReturnedMessage)
    End Function

    ''' <summary>
    ''' Creates a new Organization
    ''' </summary>
    ''' <param name="Name">Organization Name</param>
    ''' <param name="Description">Organization Description</param>
    ''' <param name="sTheme">Organization Theme</param>
    ''' <param name="ReturnedMessage">Contains any errors (if any)</param>
    ''' <returns>Organization ID</returns>
    ''' <remarks></remarks>
    Public Function CreateOrganization(ByVal Name As String, ByVal Description As String, ByVal sTheme As String, ByRef ReturnedMessage As String) As Integer
        ' -1 as the ID means no existing row is excluded from the name check, as suits a record
        ' not yet created.
        If myMetaData.IsUnique("GroupName", Name, "GroupID", -1, "UserGroups") Then
            Return myMetaData.InsertUserGroup(Name, Description, sTheme)
        Else
            ReturnedMessage = "This user group already exists in the database. Please select another name."
            ' 0 tells the caller the name was taken, with the reason in ReturnedMessage. On
            ' success ReturnedMessage is left unchanged.
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Updates Organization details
    ''' </summary>
    ''' <param name="GroupID">Organization ID</param>
    ''' <param name="GroupName">Organization Name</param>
    ''' <param name="Description">Organization Description</param>
    ''' <param name="sTheme">Organization Theme</param>
    ''' <param name="ReturnedMessage">Contains any errors (if any)</param>
    ''' <returns>True if successful else False</returns>
    ''' <remarks></remarks>
    <Obsolete("UpdateGroup has been deprecated. Use UpdateOrganization instead.", False)>
    Public Function UpdateGroup(ByVal GroupID As Integer, ByVal GroupName As String, ByVal Description As String, ByVal sTheme As String, ByRef ReturnedMessage As String) As Boolean
        Return UpdateOrganization(GroupID, GroupName, Description, sTheme, ReturnedMessage)
    End Function

    ''' <summary>
    ''' Updates Organization details
    ''' </summary>
    ''' <param name="nID">Organization ID</param>
    ''' <param name="Name">Organization Name</param>
    ''' <param name="Description">Organization Description</param>
    ''' <param name="sTheme">Organization Theme</param>
    ''' <param name="ReturnedMessage">Contains any errors (if any)</param>
    ''' <returns>True if successful else False</returns>
    ''' <remarks></remarks>
    Public Function UpdateOrganization(ByVal nID As Integer, ByVal Name As String, ByVal Description As String, ByVal sTheme As String, ByRef ReturnedMessage As String) As Boolean
        ' The organization's own ID is passed so that its current name does not count as a clash.
        If myMetaData.IsUnique("GroupName", Name, "GroupID", nID, "UserGroups") Then
            myMetaData.UpdateUserGroup(nID, Name, Description, sTheme)
            Return True
        Else
            ReturnedMessage = "This organization already exists in the database. Please select another name."
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deletes an Organization
    ''' </summary>
    ''' <param name="GroupID">Organization ID</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    <Obsolete("RemoveGroup has been deprecated. Use RemoveOrganization instead.", False)>
    Public Function RemoveGroup(ByVal GroupID As Integer) As Boolean
        Return RemoveOrganization(GroupID)
    End Function

    ''' <summary>
    ''' Deletes an Organization
    ''' </summary>
    ''' <param name="nID">Organization ID</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function RemoveOrganization(ByVal nID As Integer) As Boolean
        Return myMetaData.RemoveGroup(nID, myAdHocPath, "", "AH")
    End Function

#End Region

#Region "Permissions"

    ''' <summary>
    ''' Gets all permissions available in the repository
    ''' </summary>
    ''' <returns>DataTable with Permissions details</returns>
    ''' <remarks></remarks>
    Public Function GetPermissions() As DataTable
        Dim dtPerm As DataTable = Nothing
        Try
            dtPerm = myMetaData.GetPermissionPackages()
        Catch
        End Try
        Return dtPerm
    End Function

    ''' <summary>
    ''' Gets information about a particular permission
    ''' </summary>
    ''' <param name="PermissionID">Permission ID</param>
    ''' <returns>DataRow with Permission details</returns>
    ''' <remarks></remarks>
    Public Function GetPermissionInfo(ByVal PermissionID As Integer) As DataRow
        Dim drPerm As DataRow
        Dim dtPerm As DataTable

        Try
            dtPerm = myMetaData.GetPermission(PermissionID)
            If dtPerm.Rows.Count > 0 Then
                drPerm = dtPerm.Rows(0)
            End If
        Catch
        End Try
        Return drPerm
    End Function

#End Region

#Region "Roles"

    ''' <summary>
    ''' Gets Role details for a particular Role ID
    ''' </summary>
    ''' <param name="RoleID">Role ID</param>
    ''' <returns>DataRow with Role Details</returns>
    ''' <remarks></remarks>
    Public Function GetRoleInfo(ByVal RoleID As Integer) As DataRow
        Dim drRole As DataRow
        Dim dtRole As DataTable

        Try
            dtRole = myMetaData.GetRole(RoleID)
            If dtRole.Rows.Count > 0 Then
                drRole = dtRole.Rows(0)
            End If
        Catch
        End Try
        Return drRole
    End Function

    ''' <summary>
    ''' Gets Roles of a given organization
    ''' </summary>
    ''' <param name="GroupID">Organization ID</param>
    ''' <returns>DataTable with Role Details</returns>
    ''' <remarks></remarks>
    <Obsolete("GetGroupRoles has been deprecated. Use GetOrganizationRoles instead.", False)>
    Public Function GetGroupRoles(ByVal GroupID As Integer) As DataTable
        Return GetOrganizationRoles(GroupID)
    End Function

    ''' <summary>
    ''' Gets Roles of a given organization
    ''' </summary>
    ''' <param name="nID">Organization ID</param>
    ''' <returns>DataTable with Role Details</returns>
    ''' <remarks></remarks>
    Public Function GetOrganizationRoles(ByVal nID As Integer) As DataTable
        Dim dtRole As DataTable
        Try
            dtRole = myMetaData.GetAllRoles(nID, 0)
        Catch
        End Try
        Return dtRole
    End Function

    ''' <summary>
    ''' Creates a new Role
    ''' </summary>
    ''' <param name="RoleName">Role Name</param>
    ''' <param name="Description">Role Description</param>
    ''' <param name="AddPermissions">List of Permissions to be assigned to this Role</param>
    ''' <param name="AddUsers">List of Users to be assigned to this Role</param>
    ''' <param name="AddDatabases">List of Databases to be assigned to this Role</param>
    ''' <param name="AddOrganizations">List of Organizations to be assigned to this Role</param>
    ''' <param name="ReturnedMessage">Any error messages or internal processing messages generated in Ad Hoc Reporting metadata app for this package</param>
    ''' <returns>Role ID</returns>
    ''' <remarks></remarks>
    Public Function CreateRole(ByVal RoleName As String, ByVal Description As String, ByVal AddPermissions() As String, ByVal AddUsers() As String, ByVal AddDatabases() As String, ByVal AddOrganizations() As String, ByRef ReturnedMessage As String) As Integer
        Dim iID As Integer = -1

        ' A role is never created without at least one organization. With an empty
        ' AddOrganizations, -1 is returned and ReturnedMessage is left unchanged. A Nothing array
        ' raises here, outside the Try.
        If AddOrganizations.Length > 0 Then
            Try
                iID = myMetaData.InsertRole(RoleName, Description, ReturnedMessage, ProductType(myAdHocPath))
                ' Links are added only when ReturnedMessage is empty after InsertRole, so the
                ' caller should pass it in empty.
                If ReturnedMessage = "" Then
                    Dim roleID As String = iID.ToString

                    ' Permissions, users, databases and organizations are linked in that order. An
                    ' exception partway leaves the role and the links made so far, puts the text
                    ' in ReturnedMessage, and still returns iID.
                    For Each permissionName As String In AddPermissions
                        myMetaData.InsertRolePermission(permissionName, roleID)
                    Next

                    For Each userName As String In AddUsers
                        myMetaData.InsertUserRole(userName, roleID)
                    Next

                    For Each dbName As String In AddDatabases
                        myMetaData.InsertDatabaseRole(dbName, roleID)
                    Next

                    For Each ugName As String In AddOrganizations
                        myMetaData.InsertUserGroupRole(ugName, roleID)
                    Next

                End If
            Catch ex As Exception
                ReturnedMessage = ex.Message
            End Try
        End If
        CreateRole = iID
    End Function

    ''' <summary>
    ''' Updates Role details
    ''' </summary>
    ''' <param name="RoleID">Role ID</param>
    ''' <param name="RoleName">Role Name</param>
    ''' <param name="Description">Role Description</param>
    ''' <param name="RemovePermissions">List of permissions to be removed from this role</param>
    ''' <param name="AddPermissions">List of permissions to be added to this role</param>
    ''' <param name="RemoveUsers">List of users to be removed from this role</param>
    ''' <param name="AddUsers">List of users to be added to this role</param>
    ''' <param name="RemoveDatabases">List of databases to be removed from this role</param>
    ''' <param name="AddDatabases">List of databases to be added to this role</param>
    ''' <param name="RemoveOrganizations">List of organizations to be removed from this role</param>
    ''' <param name="AddOrganizations">List of organizations to be added to this role</param>
    ''' <remarks></remarks>
    Public Sub UpdateRole(ByVal RoleID As Integer, ByVal RoleName As String, ByVal Description As String,
                          ByVal RemovePermissions() As String, ByVal AddPermissions() As String,
                          ByVal RemoveUsers() As String, ByVal AddUsers() As String,
                          ByVal RemoveDatabases() As String, ByVal AddDatabases() As String,
                          ByVal RemoveOrganizations() As String, ByVal AddOrganizations() As String)
        Try
            ' An unknown RoleID changes nothing and reports nothing. Any exception below stops the
            ' remaining steps but leaves the earlier ones applied.
            Dim dtRole As DataTable = myMetaData.GetRole(RoleID.ToString)

            If dtRole.Rows.Count > 0 Then
                ' Role 1 keeps its name and description. Only its links below are changed.
                If Not RoleID = 1 Then
                    myMetaData.UpdateRoleInfo(RoleID, RoleName, Description)
                End If

                Dim roleID_Str As String = RoleID.ToString
                Dim strDummy As String

                ' strDummy collects messages from the Remove calls. Those messages are then
                ' discarded.
                strDummy = String.Empty

                ' Names, not IDs, identify permissions, users, databases and organizations here.
                ' Within each kind, removals run before additions, so a name given in both lists
                ' is linked after the pass.
                For Each permissionName As String In RemovePermissions
                    myMetaData.RemoveRolePermission(permissionName, roleID_Str, strDummy)
                Next

                For Each permissionName As String In AddPermissions
                    myMetaData.InsertRolePermissionConditional(permissionName, roleID_Str)
                Next

                For Each userName As String In RemoveUsers
                    myMetaData.RemoveUserRole(userName, roleID_Str, strDummy)
                Next

                For Each userName As String In AddUsers
                    myMetaData.InsertUserRoleConditional(userName, roleID_Str)
                Next

                For Each dbName As String In RemoveDatabases
                    myMetaData.RemoveDatabaseRole(dbName, roleID_Str, strDummy)
                Next

                For Each dbName As String In AddDatabases
                    myMetaData.InsertDatabaseRoleConditional(dbName, roleID_Str)
                Next

                For Each ugName As String In RemoveOrganizations
                    myMetaData.RemoveUserGroupRole(ugName, roleID_Str, strDummy)
                Next

                For Each ugName As String In AddOrganizations
                    myMetaData.InsertUserGroupRoleConditional(ugName, roleID_Str)
                Next
            End If

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Deletes a Role
    ''' </summary>
    ''' <param name="RoleID">Role ID</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function RemoveRole(ByVal RoleID As Integer) As Boolean
        Return myMetaData.RemoveRole(RoleID, ProductType(myAdHocPath))
    End Function

#End Region

#Region "Users"

    ''' <summary>
    ''' Gets the User ID for a particular User Name
    ''' </summary>
    ''' <param name="UserName">User Name</param>
    ''' <returns>User ID</returns>
    ''' <remarks></remarks>
    Public Function GetUserID(ByVal UserName As String) As Integer
        Return myMetaData.GetUserID(UserName)
    End Function

    ''' <summary>
    ''' Gets all User details for a particular User ID
    ''' </summary>
    ''' <param name="UserID">User ID</param>
    ''' <returns>DataRow with User details</returns>
    ''' <remarks></remarks>
    Public Function GetUserInfo(ByVal UserID As Integer) As DataRow
        Dim drUser As DataRow
        Dim dtUser As DataTable

        Try
            dtUser = myMetaData.GetUserInfo(UserID)
            If dtUser.Rows.Count > 0 Then
                drUser = dtUser.Rows(0)
            End If
        Catch
        End Try
        Return drUser
    End Function

    ''' <summary>
    ''' Add new User to the AdHoc Metadata repository
    ''' </summary>
    ''' <param name="GroupID">Organization ID</param>
    ''' <param name="UserName">User Name</param>
    ''' <param name="FirstName">User's First Name</param>
    ''' <param name="LastName">User's Last Name</param>
    ''' <param name="Email">User's Email Address</param>
    ''' <param name="Password">User's Password in plain text</param>
    ''' <param name="AddRoles">Roles to be linked to this user</param>
    ''' <param name="Locked">True to lock the user from login, False to not lock the user</param>
    ''' <param name="bForcePasswordChange">True to force the user to change the password upon the next login.</param>
    ''' <param name="sReturnedMessage">Contains any errors(if any)</param>
    ''' <returns>User ID of the inserted user</returns>
    ''' <remarks></remarks>
    Public Function CreateUser(ByVal GroupID As Integer, ByVal UserName As String, ByVal FirstName As String, ByVal LastName As String,
                               ByVal Email As String, ByVal Password As String, ByVal AddRoles() As String, Optional ByVal Locked As Boolean = False, Optional ByVal bForcePasswordChange As Boolean = False, Optional ByRef sReturnedMessage As String = "") As Integer
        Dim iID As Integer = -1
        ' A user must get at least one role. With an empty AddRoles nothing is inserted, -1 is
        ' returned, and a message explains why.
        If AddRoles.Length > 0 Then
            Try
                ' InsertUser receives the negation of bForcePasswordChange. UpdateUserPassword
                ' uses the same inverted flag.
                iID = myMetaData.InsertUser(GroupID, UserName, FirstName, LastName, Email, Password, sReturnedMessage,
                                            False, False, True, Not(bForcePasswordChange))
                If iID > 0 Then
                    ' Locking is applied by a second UpdateUserInfo call, and only after the
                    ' insert returned a positive ID.
                    If Locked Then
                        myMetaData.UpdateUserInfo(iID, UserName, FirstName, LastName, Email, Password, True, True, True)
                    End If
                    ' An exception while linking roles leaves the user in place. iID is still
                    ' returned, and sReturnedMessage holds the exception text.
                    For Each roleID As String In AddRoles
                        myMetaData.InsertUserRoleConditional(iID, roleID)
                    Next
                End If
            Catch ex As Exception
                sReturnedMessage = ex.Message
            End Try
        Else
            sReturnedMessage = "At least one role must be defined for this user."
        End If
        Return iID
    End Function

    ''' <summary>
    ''' Change password for user by user ID and the old password in an Ad Hoc Reporting metadata repository
    ''' </summary>
    ''' <param name="UserID">User ID</param>
    ''' <param name="OldPassword">Old password</param>
    ''' <param name="NewPassword">New password</param>
    ''' <param name="ErrorMessage">Contains any errors(if any)</param>
    ''' <param name="bForcePasswordChange">When True, user will be forced to change the password on the next login.</param>
    ''' <returns>True if successful else False</returns>
    ''' <remarks>This function is used to update the password for a user based upon their current password</remarks>
    Public Function UpdateUserPassword(ByVal UserID As Integer, ByVal OldPassword As String, ByVal NewPassword As String, ByRef ErrorMessage As String, Optional ByVal bForcePasswordChange As Boolean = False) As Boolean
        Dim UserRow As DataRow
        Dim success As Boolean = False
        Dim sDBPassword As String
        Dim sOldPasswordEncrypt As String
        Dim sOldPasswordEncrypt83 As String

        ' ErrorMessage is cleared first, so an empty value on return always means success.
        ErrorMessage = ""

        UserRow = Me.GetUserInfo(UserID)
        ' GetUserInfo returns Nothing both for a missing row and for a failed read. Either way
        ' this reports that the user does not exist.
        If IsNothing(UserRow) Then
            ErrorMessage = "This user doesn't exist in the database."
        Else
            sDBPassword = UserRow.Item("Password").ToString
            ' Encrypt the Old Password provided by the user and compare it with what is there in the db for this user.
            sOldPasswordEncrypt = sGetPasswordHash100(OldPassword)
            sOldPasswordEncrypt83 = sGetPasswordHash(OldPassword)
            If sDBPassword = sOldPasswordEncrypt Or sDBPassword = OldPassword Or sDBPassword = sOldPasswordEncrypt83 Then
                ' The new password is passed on as given. Hashing, if any, is left to
                ' UpdateUserPassword in ahMetadata.
                Call myMetaData.UpdateUserPassword(UserID, NewPassword, Not(bForcePasswordChange))
                success = True
            Else
                ErrorMessage = "The entered old password does not match the one in the database"
            End If
        End If

        Return success

    End Function

    ''' <summary>
    ''' Change password for user by user name and old password in an Ad Hoc Reporting metadata repository
    ''' </summary>
    ''' <param name="UserName">User Name</param>
    ''' <param name="OldPassword">Old password</param>
    ''' <param name="NewPassword">New password</param>
    ''' <param name="ErrorMessage">Contains any errors (if any)</param>
    ''' <param name="bForcePasswordChange">When True, user will be forced to change the password on the next login.</param>
    ''' <returns>True if successful else False</returns>
    ''' <remarks>This function is used to update the password for a user based upon their current password</remarks>
    Public Function UpdateUserPassword(ByVal UserName As String, ByVal OldPassword As String, ByVal NewPassword As String, ByRef ErrorMessage As String, Optional ByVal bForcePasswordChange As Boolean = False) As Boolean
        Dim uID As Integer

        ' The name is resolved first. If that ID has no user row, the ID overload reports the user
        ' as missing.
        uID = Me.GetUserID(UserName)
        Return UpdateUserPassword(uID, OldPassword, NewPassword, ErrorMessage, bForcePasswordChange)

    End Function

    ''' <summary>
    ''' Updates User details
    ''' </summary>
    ''' <param name="UserID">User ID</param>
    ''' <param name="UserName">User Name</param>
    ''' <param name="FirstName">User's First Name</param>
    ''' <param name="LastName">User's Last Name</param>
    ''' <param name="Email">User's Email Address</param>
    ''' <param name="Password">User's Password</param>
    ''' <param name="UpdateLocked">True to update the locked status</param>
    ''' <param name="Locked">True to lock the user from login, False to not lock the user</param>
    ''' <param name="bForcePasswordChange">True to force the user to change the password upon the next login.</param>
    ''' <param name="RemoveRoles">List of Roles to be unlinked from this user</param>
    ''' <param name="AddRoles">List of Roles to be linked to this User</param>
    ''' <remarks></remarks>
    Public Sub UpdateUser(ByVal UserID As Integer, ByVal FirstName As String, ByVal LastName As String, ByVal Email As String,
                          ByVal RemoveRoles() As String, ByVal AddRoles() As String,
                          Optional ByVal Password As String = Nothing, Optional ByVal UpdateLocked As Boolean = False,
                          Optional ByVal Locked As Boolean = False, Optional UserName As String = Nothing, Optional ByVal bForcePasswordChange As Boolean = False)
        Dim drUser As DataRow
        Dim dtUser As DataTable

        Try
            dtUser = myMetaData.GetUserInfo(UserID)
            If dtUser.Rows.Count > 0 Then
                drUser = dtUser.Rows(0)

                ' The stored user name is the default, so passing Nothing for UserName leaves it
                ' unchanged. An empty string is not Nothing and is written.
                Dim tmpUserName As String = CStr(drUser("Username"))
                Dim strDummy As String
                Dim RoleID As String

                ' Check if we need to update the username
                If Not IsNothing(UserName) Then
                    tmpUserName = UserName
                End If

                ' Check if we need to update the password
                If Not IsNothing(Password) Then
                    myMetaData.UpdateUserPassword(UserID, Password, Not(bForcePasswordChange))
                End If

                ' FirstName, LastName and Email are always written, so callers must pass the
                ' current values to keep them.
                myMetaData.UpdateUserInfo(UserID, tmpUserName, FirstName, LastName, Email, UpdateLocked, Locked)

                strDummy = String.Empty
                ' Roles are removed before they are added, so a role ID present in both lists is
                ' linked afterwards. Here roles are given by ID, unlike UpdateRole, which links by
                ' name.
                For Each RoleID In RemoveRoles
                    myMetaData.RemoveUserRole(UserID, RoleID, strDummy)
                Next
                For Each RoleID In AddRoles
                    myMetaData.InsertUserRoleConditional(UserID, RoleID)
                Next

            End If
        Catch
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the User from the AdHoc Reporting metadata repository
    ''' </summary>
    ''' <param name="UserID">User ID</param>
    ''' <param name="DontRemoveSharedReports">True to prevent removal of Shared reports</param>
    ''' <returns>True if deletion was successful else False</returns>
    ''' <remarks></remarks>
    Public Function RemoveUser(ByVal UserID As Integer, ByVal DontRemoveSharedReports As Boolean) As Boolean
        Dim blnStatus As Boolean

        Try
            ' Any exception leaves blnStatus at False.
            blnStatus = myMetaData.RemoveUser(UserID, DontRemoveSharedReports, myAdHocPath, "", "AH")
        Catch
        End Try

        Return blnStatus
    End Function

#End Region

#Region "Permission Packages"

    ''' <summary>
    ''' Adds a Permission to the AdHoc Reporting metadata repository
    ''' </summary>
    ''' <param name="PermissionName">Permission Name</param>
    ''' <param name="Description">Permission Description</param>
    ''' <param name="AddRights">List of rights to be assigned to this permission</param>
    ''' <param name="sReturnedMessage">Contains any error messages</param>
    ''' <returns>Permission ID</returns>
    ''' <remarks></remarks>
    Public Function CreatePermission(ByVal PermissionName As String, ByVal Description As String, ByVal AddRights() As String, Optional ByRef sReturnedMessage As String = "") As Integer

        Dim iID As Integer = -1
        ' A permission needs at least one right. With none, -1 is returned with a message and
        ' nothing is inserted.
        If AddRights.Length > 0 Then
            Try
                iID = myMetaData.InsertPermission(PermissionName, Description, sReturnedMessage, False, -1)
                ' Rights are added only when the insert returned a positive ID. An exception after
                ' the insert leaves the permission in place.
                If iID > 0 Then
                    For Each strRight As String In AddRights
                        myMetaData.InsertPermissionRight(strRight, iID)
                    Next
                End If
            Catch
            End Try
        Else
            sReturnedMessage = "At least one right must be defined for this permission."
        End If
        Return iID
    End Function

    ''' <summary>
    ''' Updates permission details
    ''' </summary>
    ''' <param name="PermissionID">Permission ID</param>
    ''' <param name="PermissionName">Permission Name</param>
    ''' <param name="Description">Permission Description</param>
    ''' <param name="RemoveRights">List of Rights to be unlinked from this permission</param>
    ''' <param name="AddRights">List of Rights to be re-linked with this permission</param>
    ''' <remarks></remarks>
    Public Sub UpdatePermission(ByVal PermissionID As Integer, ByVal PermissionName As String, ByVal Description As String,
                                ByVal RemoveRights() As String, ByVal AddRights() As String)
        Dim drPerm As DataRow
        Dim dtPerm As DataTable
        Dim strPermission As String
        Dim RightID As String

        Try
            dtPerm = myMetaData.GetPermission(PermissionID)
            If dtPerm.Rows.Count > 0 Then
                drPerm = dtPerm.Rows(0)
                strPermission = CStr(drPerm("Permission"))

                ' Nothing keeps the stored name. An empty string is not Nothing and is written as
                ' the new name.
                If Not IsNothing(PermissionName) Then
                    strPermission = PermissionName
                End If

                ' Description is always written, so a caller must pass the current text to keep
                ' it. Only the name falls back to the stored value.
                myMetaData.UpdatePermission(PermissionID, strPermission, Description)

                ' Permission 1 can be renamed and re-described, but its rights are never changed
                ' here. Compare role 1 in UpdateRole, which is the opposite way round.
                If PermissionID > 1 Then
                    For Each RightID In RemoveRights
                        ' Each right ID must convert with CInt. A non-numeric entry raises, and
                        ' the catch ends the pass, leaving earlier removals and additions applied.
                        myMetaData.RemovePermissionRight(CInt(RightID), PermissionID)
                    Next
                    For Each RightID In AddRights
                        myMetaData.InsertPermissionRight(CInt(RightID), PermissionID)
                    Next
                End If
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Deletes Permission from the AdHoc Reporting metadata repository
    ''' </summary>
    ''' <param name="PermissionID">Permission ID</param>
    ''' <returns>True if deletion was successful else False</returns>
    ''' <remarks></remarks>
    Public Function RemovePermission(ByVal PermissionID As Integer) As Boolean
        Dim blnStatus As Boolean
        Try
            blnStatus = myMetaData.RemovePermission(PermissionID)
        Catch

        End Try
        Return blnStatus
    End Function


#End Region

#Region "Role Permissions and Rights"

    ''' <summary>
    ''' Gets a list of Roles not linked to a User
    ''' </summary>
    ''' <param name="GroupID">Group ID</param>
    ''' <param name="UserID">User ID</param>
    ''' <returns>DataTable with list of Roles</returns>
    ''' <remarks></remarks>
    Public Function GetAvailableRolesForUser(ByVal GroupID As Integer, ByVal UserID As Integer) As DataTable
        Dim dtAvailableRoles As DataTable
        Dim strUserID As String

        strUserID = UserID.ToString
        Try
            ' This is the same call as GetAssignedRolesForUser except for the "NOT" filter.
            dtAvailableRoles = myMetaData.GetRoles(strUserID, "NOT", GroupID)
        Catch
        End Try
        Return dtAvailableRoles
    End Function

    ''' <summary>
    ''' Gets a list of Roles linked to a User
    ''' </summary>
    ''' <param name="GroupID">Group ID</param>
    ''' <param name="UserID">User ID</param>
    ''' <returns>DataTable with list of Roles</returns>
    ''' <remarks></remarks>
    Public Function GetAssignedRolesForUser(ByVal GroupID As Integer, ByVal UserID As Integer) As DataTable
        Dim dtAssignedRoles As DataTable
        Dim strUserID As String

        strUserID = UserID.ToString
        Try
            dtAssignedRoles = myMetaData.GetRoles(strUserID, "", GroupID)
        Catch
        End Try
        Return dtAssignedRoles
    End Function

    ''' <summary>
    ''' Gets a list of permissions not added to a Role
    ''' </summary>
    ''' <param name="RoleID">Role ID</param>
    ''' <returns>DataTable with list of Permissions</returns>
    ''' <remarks></remarks>
    Public Function GetAvailablePermissionsForRole(ByVal RoleID As Integer) As DataTable
        Dim dtAvailablePermissions As DataTable
        Dim strRoleID As String

        strRoleID = RoleID.ToString
        Try
            dtAvailablePermissions = myMetaData.GetPermissions(strRoleID, "NOT")
        Catch
        End Try
        Return dtAvailablePermissions
    End Function

    ''' <summary>
    ''' Gets a list of permissions added to a Role
    ''' </summary>
    ''' <param name="RoleID">Role ID</param>
    ''' <returns>DataTable with list of Permissions</returns>
    ''' <remarks></remarks>
    Public Function GetAssignedPermissionsForRole(ByVal RoleID As Integer) As DataTable
        Dim dtAssignedPermissions As DataTable
        Dim strRoleID As String

        strRoleID = RoleID.ToString
        Try
            dtAssignedPermissions = myMetaData.GetPermissions(strRoleID, "")
        Catch
        End Try
        Return dtAssignedPermissions
    End Function

    ''' <summary>
    ''' Gets a list of Organizations not linked to the Role
    ''' </summary>
    ''' <param name="RoleID">Role ID</param>
    ''' <returns>DataTable with list of Organizations</returns>
    ''' <remarks></remarks>
    <Obsolete("GetAvailableGroupsForRole has been deprecated. Use GetAvailableOrganizationsForRole instead.", False)>
    Public Function GetAvailableGroupsForRole(ByVal RoleID As Integer) As DataTable
        Return GetAvailableOrganizationsForRole(RoleID)
    End Function

    ''' <summary>
    ''' Gets a list of Organizations not linked to the Role
    ''' </summary>
    ''' <param name="RoleID">Role ID</param>
    ''' <returns>DataTable with list of Organizations</returns>
    ''' <remarks></remarks>
    Public Function GetAvailableOrganizationsForRole(ByVal RoleID As Integer) As DataTable
        Dim dtAvailableOrganizations As DataTable
        Dim strRoleID As String

        strRoleID = RoleID.ToString
        Try
            dtAvailableOrganizations = myMetaData.GetUserGroups(strRoleID, "NOT", "")
        Catch
        End Try
        Return dtAvailableOrganizations
    End Function

    ''' <summary>
    ''' Gets a list of Organizations linked to the Role
    ''' </summary>
    ''' <param name="RoleID">Role ID</param>
    ''' <returns>DataTable with list of Organizations</returns>
    ''' <remarks></remarks>
    <Obsolete("GetAssignedGroupsForRole has been deprecated. Use GetAssignedOrganizationsForRole instead.", False)>
    Public Function GetAssignedGroupsForRole(ByVal RoleID As Integer) As DataTable
        Return GetAssignedOrganizationsForRole(RoleID)
    End Function

    ''' <summary>
    ''' Gets a list of Organizations linked to the Role
    ''' </summary>
    ''' <param name="RoleID">Role ID</param>
    ''' <returns>DataTable with list of Organizations</returns>
    ''' <remarks></remarks>
    Public Function GetAssignedOrganizationsForRole(ByVal RoleID As Integer) As DataTable
        Dim dtAssignedOrganizations As DataTable
        Dim strRoleID As String

        strRoleID = RoleID.ToString
        Try
            dtAssignedOrganizations = myMetaData.GetUserGroups(strRoleID, "", "")
        Catch
        End Try
        Return dtAssignedOrganizations
    End Function

    ''' <summary>
    ''' Gets a list of Databases not linked to the Role
    ''' </summary>
    ''' <param name="RoleID">Role ID</param>
    ''' <returns>DataTable with list of Databases</returns>
    ''' <remarks></remarks>
    Public Function GetAvailableDatabasesForRole(ByVal RoleID As Integer) As DataTable
        Dim dtAvailableDatabases As DataTable
        Dim strRoleID As String

        strRoleID = RoleID.ToString
        Try
            dtAvailableDatabases = myMetaData.GetDatabases(strRoleID, "NOT", "")
        Catch
        End Try
        Return dtAvailableDatabases
    End Function

    ''' <summary>
    ''' Gets a list of Databases linked to the Role
    ''' </summary>
    ''' <param name="RoleID">Role ID</param>
    ''' <returns>DataTable with list of Databases</returns>
    ''' <remarks></remarks>
    Public Function GetAssignedDatabasesForRole(ByVal RoleID As Integer) As DataTable
        Dim dtAssignedDatabases As DataTable
        Dim strRoleID As String

        strRoleID = RoleID.ToString
        Try
            dtAssignedDatabases = myMetaData.GetDatabases(strRoleID, "", "")
        Catch
        End Try
        Return dtAssignedDatabases
    End Function

    ''' <summary>
    ''' Gets a list of Users not linked to the Role
    ''' </summary>
    ''' <param name="RoleID">Role ID</param>
    ''' <param name="Organizations">Organizations, which the Users need to belong to</param>
    ''' <returns>DataTable with list of Users</returns>
    ''' <remarks></remarks>
    Public Function GetAvailableUsersForRole(ByVal RoleID As Integer, ByRef Organizations() As String) As DataTable
        Dim dtAvailableUsers As DataTable
        Dim strRoleID As String
        Dim iUserGroupID As Integer = 0
        Dim sUserGroupFilter As String

        strRoleID = RoleID.ToString
        ' The organization IDs are joined with commas; for example, {"3","7"} becomes "3,7", and
        ' an empty array gives "". The array is never changed despite ByRef.
        sUserGroupFilter = String.Join(",", Organizations)
        Try
            dtAvailableUsers = myMetaData.GetUsers(strRoleID, iUserGroupID, sUserGroupFilter, "NOT")
        Catch
        End Try
        Return dtAvailableUsers
    End Function

    ''' <summary>
    ''' Gets a list of Users linked to the Role
    ''' </summary>
    ''' <param name="RoleID">Role ID</param>
    ''' <param name="Organizations">Organizations, which the Users need to belong to</param>
    ''' <returns>DataTable with list of Users</returns>
    ''' <remarks></remarks>
    Public Function GetAssignedUsersForRole(ByVal RoleID As Integer, ByRef Organizations() As String) As DataTable
        Dim dtAssignedUsers As DataTable
        Dim strRoleID As String
        Dim iUserGroupID As Integer = 0
        Dim sUserGroupFilter As String

        strRoleID = RoleID.ToString
        ' The same joining as in GetAvailableUsersForRole is used, only without the "NOT" filter.
        sUserGroupFilter = String.Join(",", Organizations)
        Try
            dtAssignedUsers = myMetaData.GetUsers(strRoleID, iUserGroupID, sUserGroupFilter, "")
        Catch
        End Try
        Return dtAssignedUsers
    End Function

    ''' <summary>
    ''' Gets a list of Rights not linked to a Permission
    ''' </summary>
    ''' <param name="PermissionID">Permission ID</param>
    ''' <returns>DataTable with list of Rights</returns>
    ''' <remarks></remarks>
    Public Function GetAvailableRightsForPermission(ByVal PermissionID As Integer) As DataTable
        Dim dtAvailableRights As DataTable
        Dim strPermissionID As String

        strPermissionID = PermissionID.ToString
        Try
            dtAvailableRights = myMetaData.GetRights(strPermissionID, "NOT")
        Catch
        End Try
        Return dtAvailableRights
    End Function


    ''' <summary>
    ''' Gets a list of Rights linked to a Permission
    ''' </summary>
    ''' <param name="PermissionID">Permission ID</param>
    ''' <returns>DataTable with list of Rights</returns>
    ''' <remarks></remarks>
    Public Function GetAssignedRightsForPermission(ByVal PermissionID As Integer) As DataTable
        Dim dtAssignedRights As DataTable
        Dim strPermissionID As String

        strPermissionID = PermissionID.ToString
        Try
            dtAssignedRights = myMetaData.GetRights(strPermissionID, "")
        Catch
        End Try
        Return dtAssignedRights
    End Function

#End Region

#Region "Utility Functions"

    ''' <summary>
    ''' Is this instance Ad Hoc or Intelligence?
    ''' </summary>
    ''' <param name="sPath">Ad Hoc Reporting physical path</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function IsAdHocApp(sPath As String) As Boolean
        Return braviRen.ahUtility.IsAdHocApp(sPath)
    End Function

    ''' <summary>
    ''' Is the value for this column unique?
    ''' </summary>
    ''' <param name="ColumnName">Column name</param>
    ''' <param name="ColumnValue">Column value</param>
    ''' <param name="IDColumnName">ID Column name</param>
    ''' <param name="IDColumnValue">ID Column value</param>
    ''' <param name="TableName">Table name</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function IsUnique(ByVal ColumnName As String, ByVal ColumnValue As String, ByVal IDColumnName As String, ByVal IDColumnValue As Integer, ByVal TableName As String) As Boolean
        Return myMetaData.IsUnique(ColumnName, ColumnValue, IDColumnName, IDColumnValue, TableName)
    End Function

#End Region

#Region "Database Metadata"

    ''' <summary>
    ''' This returns the database list from the metadata store, or Nothing if the read fails.
    ''' </summary>
    Public Function GetDatabaseList() As DataTable
        Dim dtrconDatabases As DataTable = Nothing

        Try
            dtrconDatabases = myMetaData.GetDatabases("", "no_role", "")
        Catch

        End Try

        Return dtrconDatabases

    End Function

    ''' <summary>
    ''' Given the Database ID, gets the details of all the Data Objects.
    ''' </summary>
    ''' <param name="DatabaseID">Connection ID of the database.</param>
    ''' <returns>Data Table containing all the Data Objects of the Connection ID.</returns>
    ''' <remarks></remarks>
    Public Function GetObjects(ByVal DatabaseID As Integer) As DataTable
        Dim dtrObjects As DataTable = Nothing

        Try
            dtrObjects = myMetaData.GetObjects(DatabaseID)
        Catch ex As Exception

        End Try

        Return dtrObjects

    End Function

    ''' <summary>
    ''' Given the Object ID, gets the details of a Data Object.
    ''' </summary>
    ''' <param name="ObjectID">Object ID of an object in the database.</param>
    ''' <returns>Data Row containing the details of Data Object.</returns>
    ''' <remarks></remarks>
    Public Function GetObjectDetails(ByVal ObjectID As Integer) As DataRow
        Dim dtrObject As DataRow = Nothing

        Try
            dtrObject = myMetaData.GetObjectDetailsRow(ObjectID)
        Catch ex As Exception

        End Try

        Return dtrObject

    End Function

    ''' <summary>
    ''' Given the Object ID, gets the details of Column in the Object.
    ''' </summary>
    ''' <param name="ObjectID">Object ID of an object in the database.</param>
    ''' <returns>Data Table containing the Column details.</returns>
    ''' <remarks></remarks>
    Public Function GetObjectColumns(ByVal ObjectID As Integer) As DataTable
        Dim dtrColumn As DataTable = Nothing

        Try
            dtrColumn = myMetaData.GetObjectColumns(ObjectID, True)
        Catch ex As Exception

        End Try

        Return dtrColumn

    End Function


    ''' <summary>
    ''' Given the Column ID, gets the details of a Column.
    ''' </summary>
    ''' <param name="ColumnID">Column ID of a column in the object.</param>
    ''' <returns>Data Row containing the details of a Column.</returns>
    ''' <remarks></remarks>
    Public Function GetColumnDetails(ByVal ColumnID As Integer) As DataRow
        Dim drColumn As DataRow = Nothing

        Try
            drColumn = myMetaData.GetColumn(ColumnID)
        Catch ex As Exception

        End Try

        Return drColumn

    End Function

    ''' <summary>
    ''' Given the Object ID, gets the reports which use the object.
    ''' </summary>
    ''' <param name="ObjectID">Object ID of an object in the database.</param>
    ''' <returns>Data Table containing the reports which use the Object.</returns>
    ''' <remarks></remarks>
    Public Function GetReportsUsingThisObject(ByVal ObjectID As Integer) As DataTable
        Dim dtrRpts As DataTable = Nothing

        Try
            dtrRpts = myMetaData.GetReportsUsingThisObject(ObjectID)
        Catch ex As Exception

        End Try

        Return dtrRpts

    End Function

    ''' <summary>
    ''' Given the Column ID, gets the reports which use the Column.
    ''' </summary>
    ''' <param name="ColumnID">Column ID of an Column in the object.</param>
    ''' <returns>Data Table containing the reports which use the Column.</returns>
    ''' <remarks></remarks>
    Public Function GetReportsUsingThisColumn(ByVal ColumnID As Integer) As DataTable
        Dim dtrRpts As DataTable = Nothing

        Try
            dtrRpts = myMetaData.GetReportsUsingThisColumn(ColumnID)
        Catch ex As Exception

        End Try

        Return dtrRpts

    End Function

    ''' <summary>
    ''' Checks if an Alias provided by the user is valid or not.
    ''' </summary>
    ''' <param name="sAlias"></param>
    ''' <param name="bObject"></param>
    ''' <param name="DatabaseID"></param>
    ''' <param name="ID"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function IsAliasValid(ByVal sAlias As String, ByVal bObject As Boolean, ByVal DatabaseID As Integer, Optional ByVal ID As Integer = -1) As Boolean
        Dim nDatabaseType As Integer = 0
        Dim myConnection As DatabaseConnection
        Dim sValidAlias As String

        ' DatabaseID must exist among the source connections, because the result is used directly
        ' below.
        myConnection = myDBContext.SourceConnections.Find(DatabaseID)
        ' Access and SQL Server share alias code 1, and Oracle has code 2. Every
        ' other connection type passes 0.
        If myConnection.DatabaseType = DatabaseType.DB_TYPE_ACCESS Or myConnection.DatabaseType = DatabaseType.DB_TYPE_SQLSERVER Then
            nDatabaseType = 1
        ElseIf myConnection.DatabaseType = DatabaseType.DB_TYPE_ORACLE Then
            nDatabaseType = 2
        End If
        sValidAlias = myMetaData.EnsureValidAlias(sAlias, bObject, ID, nDatabaseType, DatabaseID, "")

        ' An alias counts as valid only when EnsureValidAlias returns it unchanged. Any adjustment
        ' it makes means invalid.
        If sValidAlias = sAlias Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns a valid alias.
    ''' </summary>
    ''' <param name="sStartAlias"></param>
    ''' <param name="bObject"></param>
    ''' <param name="DatabaseID"></param>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    ''' <remarks>Use this function when Alias needs to be autogenerated.</remarks>
    Public Function GetValidAlias(ByVal sStartAlias As String, ByVal bObject As Boolean, ByVal DatabaseID As Integer, Optional ByVal ID As Integer = -1) As String
        Dim nDatabaseType As Integer = 0
        Dim myConnection As DatabaseConnection

        myConnection = myDBContext.SourceConnections.Find(DatabaseID)
        If myConnection.DatabaseType = DatabaseType.DB_TYPE_ACCESS Or myConnection.DatabaseType = DatabaseType.DB_TYPE_SQLSERVER Then
            nDatabaseType = 1
        ElseIf myConnection.DatabaseType = DatabaseType.DB_TYPE_ORACLE Then
            nDatabaseType = 2
        End If

        ' An empty start alias becomes "o" for objects or "c" for columns, followed by the ID when
        ' it is positive. For example, column 42 starts from "c42", and a new object with ID -1
        ' starts from "o".
        If String.IsNullOrEmpty(sStartAlias) Then
            If bObject Then
                sStartAlias = "o"
            Else
                sStartAlias = "c"
            End If
            If ID > 0 Then
                sStartAlias += ID.ToString
            End If
        End If

        Return myMetaData.EnsureValidAlias(sStartAlias, bObject, ID, nDatabaseType, DatabaseID, "")
    End Function

#End Region

#Region "Tables and Views"

    ''' <summary>
    ''' Inserts a Table or View object into the ad hoc database.
    ''' </summary>
    ''' <param name="ObjectName">Name of the Table or View</param>
    ''' <param name="ObjectLabel">Label for the Table or View shown in the UI.</param>
    ''' <param name="ObjectType">Type of the Table or View(U for Tables and V for Views).</param>
    ''' <param name="ObjectAlias">Alias of the Table or View(optional).</param>
    ''' <param name="DatabaseID">Connection ID of the Database.</param>
    ''' <param name="ObjectSchema">Schema of the Table or View (optional).</param>
    ''' <param name="ObjectDescription">Description of the Table or View(optional).</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <returns>Returns ObjectID if successful or -1 in case of errors.</returns>
    ''' <remarks></remarks>
    Public Function InsertObject(ByVal ObjectName As String, ByVal ObjectLabel As String, ByVal ObjectType As String, ByVal ObjectAlias As String,
                                  ByVal DatabaseID As Integer, ByVal ObjectSchema As String, ByVal ObjectDescription As String, ByRef sReturnedMessage As String) As Integer
        Dim iObjectID As Integer

        ' Only tables (U) and views (V) are accepted here. Virtual views and catalogs have their
        ' own insert methods.
        If Not ObjectType = "U" And Not ObjectType = "V" Then
            sReturnedMessage = "Object type should be set to either 'U' or 'V'."
            Return -1
        Else
            iObjectID = InsertDataObject(ObjectName, ObjectLabel, ObjectType, ObjectAlias, DatabaseID, ObjectSchema, ObjectDescription, "", sReturnedMessage)
            Return iObjectID
        End If
    End Function

    ''' <summary>
    ''' Inserts a Column into a Table or View Object.
    ''' </summary>
    ''' <param name="colNode">Column details in XmlElement format.</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <returns>Returns ColumnID if successful or -1 in case of errors.</returns>
    ''' <remarks></remarks>
    Public Function InsertColumn(ByVal colNode As XmlElement, ByRef sReturnedMessage As String) As Integer
        ' This overrides type and definition on the caller's element, marking it as a plain
        ' database column.
        colNode.SetAttribute("ColumnType", "D")
        colNode.SetAttribute("Definition", "")
        Return InsertDataObjectColumn(colNode, sReturnedMessage)
    End Function

    ''' <summary>
    ''' Common function to insert database objects
    ''' </summary>
    ''' <param name="ObjectName">Name of the Object</param>
    ''' <param name="ObjectLabel">Object Label shown in the UI.</param>
    ''' <param name="ObjectType">Type of the Object</param>
    ''' <param name="ObjectAlias">Object Alias</param>
    ''' <param name="DatabaseID">Connection ID of the Database.</param>
    ''' <param name="ObjectSchema">Schema of the Object.</param>
    ''' <param name="ObjectDescription">Object Description</param>
    ''' <param name="sDefinition">Object Definition</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <returns>Returns ObjectID if successful or -1 in case of errors.</returns>
    ''' <remarks></remarks>
    Private Function InsertDataObject(ByVal ObjectName As String, ByVal ObjectLabel As String, ByVal ObjectType As String, ByVal ObjectAlias As String,
                                  ByVal DatabaseID As Integer, ByVal ObjectSchema As String, ByVal ObjectDescription As String,
                                      ByVal sDefinition As String, ByRef sReturnedMessage As String) As Integer
        Dim nDBType As Integer = 0
        Dim oElem As XmlElement
        Dim Doc As XmlDocument

        ' Checks run in order and stop at the first failure, which returns -1 with one message.
        If String.IsNullOrEmpty(ObjectName) Then
            sReturnedMessage = "Object name is required."
            Return -1
        ElseIf DatabaseID <= 0 Then
            sReturnedMessage = "DatabaseID should be a valid ID greater than 0."
            Return -1
        End If

        ' The schema and name pair is checked within this connection before any alias work. A
        ' clash returns -1 without looking at the alias.
        If Not myMetaData.IsObjectNameValid(ObjectSchema, ObjectName, DatabaseID, 0) Then
            sReturnedMessage = "This object name already exists in the database."
            Return -1
        End If

        If Not String.IsNullOrEmpty(ObjectAlias) Then
            Dim sValidAlias As String
            Dim myConnection As DatabaseConnection

            myConnection = myDBContext.SourceConnections.Find(DatabaseID)
            If myConnection.DatabaseType = DatabaseType.DB_TYPE_ACCESS Or myConnection.DatabaseType = DatabaseType.DB_TYPE_SQLSERVER Then
                nDBType = 1
            ElseIf myConnection.DatabaseType = DatabaseType.DB_TYPE_ORACLE Then
                nDBType = 2
            End If
            ' -1 is passed as the ID because the object does not exist yet, so there is no row
            ' whose alias should be excluded.
            sValidAlias = myMetaData.EnsureValidAlias(ObjectAlias, True, -1, nDBType, DatabaseID, "")
            If Not sValidAlias = ObjectAlias Then
                sReturnedMessage = "Object alias should be unique and may not contain any characters except numbers, alphabets and underscore(_)."
                Return -1
            End If
        End If

        ' The label defaults to the name. A supplied label must pass IsFriendlyNameValid, but the
        ' name itself is not run through that check.
        If String.IsNullOrEmpty(ObjectLabel) Then
            ObjectLabel = ObjectName
        Else
            If Not ahMetadata.IsFriendlyNameValid(ObjectLabel) Then
                sReturnedMessage = "Object Friendly Name contains some special characters not allowed in the application."
                Return -1
            End If
        End If

        Doc = New XmlDocument
        oElem = Doc.CreateElement("Object")
        oElem.SetAttribute("ObjectSchema", ObjectSchema)
        oElem.SetAttribute("ObjectName", ObjectName)
        oElem.SetAttribute("ObjectAlias", ObjectAlias)
        ' The UI label is sent as Description, and the caller's ObjectDescription as Explanation.
        ' UpdateDataObject uses the same mapping.
        oElem.SetAttribute("Description", ObjectLabel)
        oElem.SetAttribute("ObjectType", ObjectType)
        ' With Option Strict Off, the Integer is converted to its string form for the attribute.
        oElem.SetAttribute("DatabaseID", DatabaseID)
        oElem.SetAttribute("Definition", sDefinition)
        ' New objects are always created visible.
        oElem.SetAttribute("HideObject", "0")
        oElem.SetAttribute("Explanation", ObjectDescription)

        Return myMetaData.InsertObject(oElem, sReturnedMessage, False)

    End Function

    ''' <summary>
    ''' Common function to insert a column into a Table, View, Virtual View or Catalog object.
    ''' </summary>
    ''' <param name="colNode">Column details in XmlElement format.</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <returns>Returns ColumnID if successful or -1 in case of errors.</returns>
    ''' <remarks></remarks>
    Private Function InsertDataObjectColumn(ByVal colNode As XmlElement, ByRef sReturnedMessage As String) As Integer
        Dim nObjectID As Integer

        If String.IsNullOrEmpty(colNode.GetAttribute("ColumnName")) Then
            sReturnedMessage = "Column name is required."
            Return -1
        End If

        ' ObjectID must be present and parse as an Integer; for example, "12" passes and "12a" is
        ' rejected.
        If String.IsNullOrEmpty(colNode.GetAttribute("ObjectID")) OrElse Not Integer.TryParse(colNode.GetAttribute("ObjectID"), nObjectID) Then
            sReturnedMessage = "ObjectID is required."
            Return -1
        Else
            nObjectID = colNode.GetAttribute("ObjectID")
        End If

        ' Column names must be unique within the object. -1 means no existing column is excluded
        ' from the check.
        If Not myMetaData.IsColumnNameUnique(colNode.GetAttribute("ColumnName"), -1, CInt(colNode.GetAttribute("ObjectID"))) Then
            sReturnedMessage = "Column name already exists for this object."
            Return -1
        End If

        If Not IsNothing(colNode.Attributes("ColumnAlias")) AndAlso Not String.IsNullOrEmpty(colNode.GetAttribute("ColumnAlias")) Then
            Try
                Dim iDatabaseID As Integer
                Dim myConnection As DatabaseConnection
                Dim drObject As DataRow
                Dim nDBType As Integer
                Dim sColumnAlias As String = colNode.GetAttribute("ColumnAlias")
                Dim sValidAlias As String

                ' The alias rules follow the connection of the parent object. Any failure in this
                ' chain is caught below and reported as -1.
                drObject = myMetaData.GetObjectDetailsRow(nObjectID)
                iDatabaseID = CInt(drObject("DatabaseID"))
                nDBType = 0
                myConnection = myDBContext.SourceConnections.Find(iDatabaseID)
                If myConnection.DatabaseType = DatabaseType.DB_TYPE_ACCESS Or myConnection.DatabaseType = DatabaseType.DB_TYPE_SQLSERVER Then
                    nDBType = 1
                ElseIf myConnection.DatabaseType = DatabaseType.DB_TYPE_ORACLE Then
                    nDBType = 2
                End If
                sValidAlias = myMetaData.EnsureValidAlias(sColumnAlias, False, -1, nDBType, iDatabaseID, "")
                If Not sValidAlias = sColumnAlias Then
                    sReturnedMessage = "Column alias should be unique and may not contain any characters except numbers, alphabets and underscore(_)."
                    Return -1
                End If

            Catch ex As Exception
                sReturnedMessage = "There was an error in verifying the validity of column alias. The error was: " + ex.Message
                Return -1
            End Try
        End If

        ' An empty Description defaults to ColumnName. A supplied one must pass
        ' IsFriendlyNameValid.
        If String.IsNullOrEmpty(colNode.GetAttribute("Description")) Then
            colNode.SetAttribute("Description", colNode.GetAttribute("ColumnName"))
        ElseIf Not ahMetadata.IsFriendlyNameValid(colNode.GetAttribute("Description")) Then
            sReturnedMessage = "Column Friendly Name contains some special characters not allowed in the application."
            Return -1
        End If

        ' InsertColumn always receives a ColumnAlias attribute, empty when the caller gave none.
        If IsNothing(colNode.Attributes("ColumnAlias")) Then
            colNode.SetAttribute("ColumnAlias", "")
        End If

        Return myMetaData.InsertColumn(colNode, sReturnedMessage)
    End Function

    ''' <summary>
    ''' Common function to update Tables or Verify Objects.
    ''' </summary>
    ''' <param name="ObjectID">Object ID</param>
    ''' <param name="ObjectLabel">Object Label shown in the UI.</param>
    ''' <param name="ObjectAlias">Object Alias</param>
    ''' <param name="ObjectDescription">Object Description</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Public Sub UpdateObject(ByVal ObjectID As Integer, ByVal ObjectLabel As String, ByVal ObjectAlias As String, ByVal ObjectDescription As String, ByRef sReturnedMessage As String)
        ' An empty definition is passed, and UpdateDataObject sends Definition only when it is
        ' non-empty.
        UpdateDataObject(ObjectID, ObjectLabel, ObjectAlias, ObjectDescription, "", sReturnedMessage)
    End Sub

    ''' <summary>
    ''' Updates Table or View column.
    ''' </summary>
    ''' <param name="colNode">Column details in XmlElement format.</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Public Sub UpdateColumn(ByVal colNode As XmlElement, ByRef sReturnedMessage As String)
        ' ColumnName and Definition are stripped, so a plain column cannot be renamed or redefined
        ' through this call.
        colNode.RemoveAttribute("ColumnName")
        colNode.RemoveAttribute("Definition")
        UpdateDataColumn(colNode, sReturnedMessage)
    End Sub

    ''' <summary>
    ''' Common function to update database objects.
    ''' </summary>
    ''' <param name="ObjectID">Object ID</param>
    ''' <param name="ObjectLabel">Object Label shown in the UI.</param>
    ''' <param name="ObjectAlias">Object Alias</param>
    ''' <param name="ObjectDescription">Object Description</param>
    ''' <param name="sDefinition">Object Definition</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Private Sub UpdateDataObject(ByVal ObjectID As Integer, ByVal ObjectLabel As String, ByVal ObjectAlias As String,
                                 ByVal ObjectDescription As String, ByVal sDefinition As String, ByRef sReturnedMessage As String)
        Dim oElem As XmlElement
        Dim Doc As XmlDocument

        If ObjectID <= 0 Then
            sReturnedMessage = "ObjectID should be a valid integer greater than 0."
            Return
        End If

        ' The label is required on update, unlike insert, where it defaults to the object name.
        If String.IsNullOrEmpty(ObjectLabel) Then
            sReturnedMessage = "Object Label cannot be set to null."
            Return
        ElseIf Not ahMetadata.IsFriendlyNameValid(ObjectLabel) Then
            sReturnedMessage = "Object Friendly Name contains some special characters not allowed in the application."
            Return
        End If

        If Not String.IsNullOrEmpty(ObjectAlias) Then
            Try
                Dim nDBType As Integer = 0
                Dim sValidAlias As String
                Dim drObject As DataRow
                Dim myConnection As DatabaseConnection
                Dim iDatabaseID As Integer

                drObject = myMetaData.GetObjectDetailsRow(ObjectID)
                iDatabaseID = drObject("DatabaseID")
                nDBType = 0
                myConnection = myDBContext.SourceConnections.Find(iDatabaseID)
                If myConnection.DatabaseType = DatabaseType.DB_TYPE_ACCESS Or myConnection.DatabaseType = DatabaseType.DB_TYPE_SQLSERVER Then
                    nDBType = 1
                ElseIf myConnection.DatabaseType = DatabaseType.DB_TYPE_ORACLE Then
                    nDBType = 2
                End If
                ' The object's own ID is passed so that its current alias does not count as a
                ' clash.
                sValidAlias = myMetaData.EnsureValidAlias(ObjectAlias, True, ObjectID, nDBType, iDatabaseID, "")
                If Not sValidAlias = ObjectAlias Then
                    sReturnedMessage = "Object alias should be a unique and may not contain any characters except numbers, alphabets and underscore(_)."
                    Return
                End If

            Catch ex As Exception
                sReturnedMessage = "There was an error in verifying the validity of object alias. The error was: " + ex.Message
                Return
            End Try
        End If

        Doc = New XmlDocument
        oElem = Doc.CreateElement("Object")
        ' ObjectAlias, Description and Explanation are always sent, even when empty. Definition is
        ' added only when non-empty.
        oElem.SetAttribute("ObjectAlias", ObjectAlias)
        oElem.SetAttribute("Description", ObjectLabel)
        oElem.SetAttribute("Explanation", ObjectDescription)
        If Not String.IsNullOrEmpty(sDefinition) Then
            oElem.SetAttribute("Definition", sDefinition)
        End If
        oElem.SetAttribute("ObjectID", ObjectID)

        myMetaData.UpdateObject(oElem, sReturnedMessage)
    End Sub

    ''' <summary>
    ''' Common function to update Table or View column or Virtual View column or Catalog field.
    ''' </summary>
    ''' <param name="colNode">Column details in XmlElement format.</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Private Sub UpdateDataColumn(ByVal colNode As XmlElement, ByRef sReturnedMessage As String)
        Dim nColumnID As Integer

        ' ColumnID must be present and parse as an Integer, or nothing is updated.
        If String.IsNullOrEmpty(colNode.GetAttribute("ColumnID")) OrElse Not Integer.TryParse(colNode.GetAttribute("ColumnID"), nColumnID) Then
            sReturnedMessage = "ColumnID is required."
            Return
        Else
            nColumnID = colNode.GetAttribute("ColumnID")
        End If

        If Not colNode.Attributes("ColumnAlias") Is Nothing AndAlso Not String.IsNullOrEmpty(colNode.GetAttribute("ColumnAlias")) Then
            Try
                Dim nDBType As Integer = 0
                Dim sValidAlias As String
                Dim iDatabaseID As Integer
                Dim sColumnAlias As String
                Dim drObject As DataRow
                Dim drColumn As DataRow
                Dim myConnection As DatabaseConnection

                sColumnAlias = colNode.GetAttribute("ColumnAlias")

                ' The database is found through column, then object, then connection, so the alias
                ' rules match the column's source.
                drColumn = myMetaData.GetColumn(nColumnID)
                drObject = myMetaData.GetObjectDetailsRow(CInt(drColumn("ObjectID")))
                iDatabaseID = drObject("DatabaseID")

                nDBType = 0
                myConnection = myDBContext.SourceConnections.Find(iDatabaseID)

                If myConnection.DatabaseType = DatabaseType.DB_TYPE_ACCESS Or myConnection.DatabaseType = DatabaseType.DB_TYPE_SQLSERVER Then
                    nDBType = 1
                ElseIf myConnection.DatabaseType = DatabaseType.DB_TYPE_ORACLE Then
                    nDBType = 2
                End If
                ' The column's own ID is passed so that its current alias does not count as a
                ' clash.
                sValidAlias = myMetaData.EnsureValidAlias(sColumnAlias, False, nColumnID, nDBType, iDatabaseID, "")
                If Not sValidAlias = sColumnAlias Then
                    sReturnedMessage = "Column alias should be unique and may not contain any characters except numbers, alphabets and underscore(_)."
                    Return
                End If

            Catch ex As Exception
                sReturnedMessage = "There was an error in verifying the validity of column alias. The error was: " + ex.Message
                Return
            End Try
        End If

        ' An empty Description is removed rather than sent, so it cannot blank the label. A
        ' missing attribute stays missing.
        If Not colNode.Attributes("Description") Is Nothing Then
            If String.IsNullOrEmpty(colNode.Attributes("Description").Value) Then
                colNode.RemoveAttribute("Description")
            ElseIf Not ahMetadata.IsFriendlyNameValid(colNode.Attributes("Description").Value) Then
                sReturnedMessage = "Column Friendly Name contains some special characters not allowed in the application."
                Return
            End If
        End If

        ' ColumnType is always removed, so a column's kind cannot change through an update.
        colNode.RemoveAttribute("ColumnType")

        myMetaData.UpdateColumn(colNode, sReturnedMessage)
    End Sub

    ''' <summary>
    ''' Removes the Table or View Object from the database.
    ''' </summary>
    ''' <param name="ObjectID">Object ID</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Public Sub RemoveObject(ByVal ObjectID As Integer, ByRef sReturnedMessage As String)
        RemoveDataObject(ObjectID, sReturnedMessage)
    End Sub

    ''' <summary>
    ''' Removes the Table or View Column from the database.
    ''' </summary>
    ''' <param name="ColumnID">Column ID</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Public Sub RemoveColumn(ByVal ColumnID As Integer, ByRef sReturnedMessage As String)
        RemoveDataColumn(ColumnID, sReturnedMessage)
    End Sub

    ''' <summary>
    ''' Common function to remove Table, View or Virtual View database object.
    ''' </summary>
    ''' <param name="ObjectID"></param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Private Sub RemoveDataObject(ByVal ObjectID As Integer, ByRef sReturnedMessage As String)
        myMetaData.RemoveObject(ObjectID, sReturnedMessage)
    End Sub

    ''' <summary>
    ''' Common function to remove column from Table, View or Virtual View.
    ''' </summary>
    ''' <param name="ColumnID">Column ID</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Private Sub RemoveDataColumn(ByVal ColumnID As Integer, ByRef sReturnedMessage As String)
        myMetaData.RemoveColumn(ColumnID, sReturnedMessage)
    End Sub

    ''' <summary>
    ''' Removes the connection from metadata database.
    ''' </summary>
    ''' <param name="ConnID">Connection ID</param>
    ''' <param name="sReturnedMessage">Any errors that occur while of types of connections are returned here.</param>
    ''' <remarks></remarks>
    Public Sub RemoveDBConnection(ByVal ConnID As Integer, ByRef sReturnedMessage As String)
        myMetaData.RemoveDatabase(ConnID, "", sReturnedMessage)
    End Sub

#End Region

#Region "Manage Object or Column Permissions"

    ''' <summary>
    ''' Returns string value which specifies the access type(Full) for an object or column
    ''' </summary>
    ''' <param name="ObjectID">Object ID</param>
    ''' <param name="RoleID">Role ID</param>
    ''' <returns>String with value Full</returns>
    ''' <remarks></remarks>
    Public Function GetObjectAccess(ByVal ObjectID As Integer, ByVal RoleID As Integer) As String
        Dim sAccessType As String = ""

        Try
            ' 0 maps to "None", 1 to "Limited", and any other value to "Full". "" is returned only
            ' when the lookup throws.
            Select Case myMetaData.GetObjectAccessRight(ObjectID, RoleID)
                Case 0
                    Return "None"
                Case 1
                    Return "Limited"
                Case Else
                    Return "Full"
            End Select
        Catch ex As Exception
        End Try

        Return sAccessType
    End Function

    ''' <summary>
    ''' Returns string value which specifies the access type(Full) for a column
    ''' </summary>
    ''' <param name="ColumnID">Column ID</param>
    ''' <param name="RoleID">Role ID</param>
    ''' <returns>String with value Full</returns>
    ''' <remarks></remarks>
    Public Function GetColumnAccess(ByVal ColumnID As Integer, ByVal RoleID As Integer) As String
        Dim sAccessType As String = ""

        Try
            ' Columns have no Limited level, so any nonzero value reads as "Full".
            Dim nAccess As Integer = myMetaData.GetColumnAccessRight(ColumnID, RoleID)
            If nAccess = 0 Then
                Return "None"
            Else
                Return "Full"
            End If
        Catch ex As Exception

        End Try

        Return sAccessType
    End Function

    ''' <summary>
    ''' Adds access permission for a role to an object.
    ''' </summary>
    ''' <param name="ObjectID">Object ID</param>
    ''' <param name="RoleID">Role ID</param>
    ''' <remarks></remarks>
    Public Sub AddObjectAccess(ByVal ObjectID As Integer, ByVal RoleID As Integer)
        Try
            ' RoleID comes first in this call. RemoveObjectAccess passes 0, 0 in the last two
            ' places.
            Call myMetaData.UpdateObjectColumnPermission(RoleID, ObjectID, 2, 1)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Removes access permission for a role to an object.
    ''' </summary>
    ''' <param name="ObjectID">Object ID</param>
    ''' <param name="RoleID">Role ID</param>
    ''' <remarks></remarks>
    Public Sub RemoveObjectAccess(ByVal ObjectID As Integer, ByVal RoleID As Integer)
        Try
            Call myMetaData.UpdateObjectColumnPermission(RoleID, ObjectID, 0, 0)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sets full access permission for a role to a column.
    ''' </summary>
    ''' <param name="ColumnID">Column ID</param>
    ''' <param name="RoleID">Role ID</param>
    ''' <remarks></remarks>
    Public Sub AddColumnAccess(ByVal ColumnID As Integer, ByVal RoleID As Integer)
        Try
            'This function adds entry in UserRoleColumnPermissions
            myMetaData.UpdateRoleColumnsPermissionInfo(RoleID, ColumnID, 1)
            ' The refresh runs after the column write so that it sees the new value; keep this
            ' order.
            myMetaData.RefreshObjectPermissionsForColumn(RoleID, ColumnID)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Removes access permission for a role to a column.
    ''' </summary>
    ''' <param name="ColumnID">Column ID</param>
    ''' <param name="RoleID">Role ID</param>
    ''' <remarks></remarks>
    Public Sub RemoveColumnAccess(ByVal ColumnID As Integer, ByVal RoleID As Integer)
        Try
            'This function adds entry in UserRoleColumnPermissions
            myMetaData.UpdateRoleColumnsPermissionInfo(RoleID, ColumnID, 0)
            ' As in AddColumnAccess, the refresh must follow the write.
            myMetaData.RefreshObjectPermissionsForColumn(RoleID, ColumnID)
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Virtual Views"

    ''' <summary>
    ''' Inserts a Virtual View object into the ad hoc database.
    ''' </summary>
    ''' <param name="Name">Name of the Virtual View</param>
    ''' <param name="Label">Label for the Virtual View shown in the UI.</param>
    ''' <param name="sAlias">Alias of the Virtual View(optional).</param>
    ''' <param name="DatabaseID">Connection ID of the Database.</param>
    ''' <param name="Description">Description of the Virtual View(optional).</param>
    ''' <param name="Definition">A valid Sql Select query for the Virtual View.</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <returns>Returns ObjectID if successful or -1 in case of errors.</returns>
    ''' <remarks></remarks>
    Public Function InsertVirtualView(ByVal Name As String, ByVal Label As String, ByVal sAlias As String, ByVal DatabaseID As Integer,
                                      ByVal Description As String, ByVal Definition As String, ByRef sReturnedMessage As String) As Integer
        Dim iObjectID As Integer

        ' Only emptiness is checked here. TestVirtualViewQuery is the separate check that asks
        ' IsQueryValid about the SQL.
        If String.IsNullOrEmpty(Definition) Then
            sReturnedMessage = "A valid SQL Select query is required for a virtual view."
            Return -1
        End If

        ' Virtual views use type "VV" with no schema.
        iObjectID = InsertDataObject(Name, Label, "VV", sAlias, DatabaseID, "", Description, Definition, sReturnedMessage)
        Return iObjectID
    End Function

    ''' <summary>
    ''' Inserts a Column into a Virtual View object.
    ''' </summary>
    ''' <param name="colNode">Column details in XmlElement format.</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <returns>Returns ColumnID if successful or -1 in case of errors.</returns>
    ''' <remarks></remarks>
    Public Function InsertVirtualViewColumn(ByVal colNode As XmlElement, ByRef sReturnedMessage As String) As Integer
        colNode.SetAttribute("ColumnType", "V")
        ' A virtual view column's Definition is its own ColumnName; for example, column "Total"
        ' gets Definition "Total".
        colNode.SetAttribute("Definition", colNode.GetAttribute("ColumnName"))
        Return InsertDataObjectColumn(colNode, sReturnedMessage)
    End Function

    ''' <summary>
    ''' Updates Virtual View object.
    ''' </summary>
    ''' <param name="ObjectID">Object ID</param>
    ''' <param name="Label">Object Label shown in the UI.</param>
    ''' <param name="sAlias">Object Alias</param>
    ''' <param name="Description">Object Description</param>
    ''' <param name="Definition">Object Definition</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Public Sub UpdateVirtualView(ByVal ObjectID As Integer, ByVal Label As String, ByVal sAlias As String, ByVal Description As String, ByVal Definition As String, ByRef sReturnedMessage As String)
        UpdateDataObject(ObjectID, Label, sAlias, Description, Definition, sReturnedMessage)
    End Sub

    ''' <summary>
    ''' Updates Virtual View column.
    ''' </summary>
    ''' <param name="colNode">Column details in XmlElement format.</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Public Sub UpdateVirtualViewColumn(ByVal colNode As XmlElement, ByRef sReturnedMessage As String)
        ' Unlike UpdateColumn, ColumnName is left in, so a rename is passed through. Definition is
        ' removed and is not updated to match.
        colNode.RemoveAttribute("Definition")
        UpdateDataColumn(colNode, sReturnedMessage)
    End Sub

    ''' <summary>
    ''' Removes the Virtual View Object from the database.
    ''' </summary>
    ''' <param name="ObjectID">Object ID</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Public Sub RemoveVirtualView(ByVal ObjectID As Integer, ByRef sReturnedMessage As String)
        RemoveDataObject(ObjectID, sReturnedMessage)
    End Sub

    ''' <summary>
    ''' Removes the Virtual View Column from the database.
    ''' </summary>
    ''' <param name="ColumnID">Column ID</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Public Sub RemoveVirtualViewColumn(ByVal ColumnID As Integer, ByRef sReturnedMessage As String)
        RemoveDataColumn(ColumnID, sReturnedMessage)
    End Sub

    ''' <summary>
    ''' If the given Sql Select query is correct, returns True, else False.
    ''' </summary>
    ''' <param name="sQuery">Sql Select query.</param>
    ''' <param name="DatabaseID">Database Connection ID</param>
    ''' <param name="sMessage">Any errors are returned here.</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function TestVirtualViewQuery(ByVal sQuery As String, ByVal DatabaseID As Integer, ByRef sMessage As String) As Boolean
        If Not myMetaData.IsQueryValid(myDBContext.SourceConnections.Find(DatabaseID), sQuery, sMessage) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns a list of columns for a Sql Select query.
    ''' </summary>
    ''' <param name="sQuery">Sql Select query.</param>
    ''' <param name="DatabaseID">Database Connection ID</param>
    ''' <param name="sMessage">Any errors are returned here.</param>
    ''' <param name="ObjectID">Object ID of the Virtual View object. Used when called from Edit Virtual View UI.</param>
    ''' <returns>Data Table containing a list of columns.</returns>
    ''' <remarks></remarks>
    Public Function GetVirtualViewColumns(ByVal sQuery As String, ByVal DatabaseID As Integer, ByRef sMessage As String, Optional ByVal ObjectID As Integer = 0) As DataTable
        Dim dtColumns As DataTable = Nothing

        Try
            ' ObjectID 0, the default, is used when no saved virtual view exists yet.
            dtColumns = myMetaData.SelectVirtualColumns(ObjectID, myDBContext.SourceConnections.Find(DatabaseID), sQuery, Nothing, sMessage)

            'Check if some columns exist in the table - we will filter those out
            'since they will almost never be used from here.

            If dtColumns.Columns.Contains("ExplanationID") Then dtColumns.Columns.Remove("ExplanationID")
            If dtColumns.Columns.Contains("LinkRptID") Then dtColumns.Columns.Remove("LinkRptID")
            If dtColumns.Columns.Contains("LinkURL") Then dtColumns.Columns.Remove("LinkURL")
            If dtColumns.Columns.Contains("FrameID") Then dtColumns.Columns.Remove("FrameID")
            If dtColumns.Columns.Contains("HideColumn") Then dtColumns.Columns.Remove("HideColumn")
            If dtColumns.Columns.Contains("ReportName") Then dtColumns.Columns.Remove("ReportName")
            If dtColumns.Columns.Contains("ObjColName") Then dtColumns.Columns.Remove("ObjColName")
            If dtColumns.Columns.Contains("ObjectName") Then dtColumns.Columns.Remove("ObjectName")
            If dtColumns.Columns.Contains("ObjColDescription") Then dtColumns.Columns.Remove("ObjColDescription")
            If dtColumns.Columns.Contains("Modified") Then dtColumns.Columns.Remove("Modified")

        Catch ex As Exception
            ' On any failure, including a Nothing table from SelectVirtualColumns, the caller gets
            ' Nothing and the exception text.
            sMessage = ex.Message
            Return Nothing
        End Try

        Return dtColumns
    End Function

#End Region

#Region "Catalogs"

    ''' <summary>
    ''' Returns a list of columns for a catalog object.
    ''' </summary>
    ''' <param name="ObjectID">Object ID of the catalog object.</param>
    ''' <returns>Data Table containing a list of columns.</returns>
    ''' <remarks></remarks>
    Public Function GetCatalogColumns(ByVal ObjectID As Integer) As DataTable
        Dim dtColumns As DataTable = Nothing

        Try
            dtColumns = myMetaData.GetObjectColumns(ObjectID, True)
            ' The two added columns exist only in this returned copy; nothing is written back.
            dtColumns.Columns.Add("ObjectKey", GetType(String))
            dtColumns.Columns.Add("UnderlyingColumnID", GetType(Integer))
            ' A Definition without a dot makes Substring throw. The catch then ends the loop,
            ' later rows keep DBNull in the two added columns, and the table is still returned.
            For Each drow As DataRow In dtColumns.Rows
                ' A catalog column Definition names an object key and a column ID separated by the
                ' first dot. For example, if UnBracket yields "5.12", ObjectKey is "5" and
                ' UnderlyingColumnID is 12.
                Dim sReference As String = drow.Item("Definition").ToString
                If Not String.IsNullOrEmpty(sReference) Then
                    Dim sParsedValue As String
                    sParsedValue = ahUtility.UnBracket(sReference)
                    drow.Item("ObjectKey") = sParsedValue.Substring(0, sParsedValue.IndexOf("."))
                    drow.Item("UnderlyingColumnID") = CInt(sParsedValue.Substring(sParsedValue.IndexOf(".") + 1))
                Else
                    ' Columns with an empty Definition get "" and 0, so every row has values in
                    ' both added columns.
                    drow.Item("ObjectKey") = ""
                    drow.Item("UnderlyingColumnID") = 0
                End If
            Next
        Catch ex As Exception

        End Try

        Return dtColumns
    End Function

    ''' <summary>
    ''' Inserts a Catalog object into the Ad Hoc Reporting database.
    ''' </summary>
    ''' <param name="Name">Name of the catalog.</param>
    ''' <param name="Label">Label for the catalog shown in the UI.</param>
    ''' <param name="DatabaseID">Connection ID of the Database.</param>
    ''' <param name="Description">Description of the catalog(optional).</param>
    ''' <param name="Definition">A valid XML definition for this catalog.</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <returns>Returns ObjectID if successful or -1 in case of errors.</returns>
    ''' <remarks></remarks>
    Public Function InsertCatalog(ByVal Name As String, ByVal Label As String, ByVal DatabaseID As Integer,
                                  ByVal Description As String, ByVal Definition As String, ByRef sReturnedMessage As String) As Integer
        Dim iObjectID As Integer

        If String.IsNullOrEmpty(Definition) Then
            sReturnedMessage = "A valid XML Definition is required for a catalog."
            Return -1
        End If

        ' Catalogs use type "E" with no alias and no schema. Only emptiness of Definition is
        ' checked here; VerifyCatalogDefinition is the structural check, and it is not called
        ' here.
        iObjectID = InsertDataObject(Name, Label, "E", "", DatabaseID, "", Description, Definition, sReturnedMessage)
        Return iObjectID
    End Function

    ''' <summary>
    ''' Inserts a Column into a Catalog object.
    ''' </summary>
    ''' <param name="colNode">Column details in XmlElement format.</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <returns>Returns ColumnID if successful or -1 in case of errors.</returns>
    ''' <remarks></remarks>
    Public Function InsertCatalogColumn(ByVal colNode As XmlElement, ByRef sReturnedMessage As String) As Integer
        ' This overrides any ColumnType on the caller's element, and it happens before validation,
        ' so the element is changed even when the insert is rejected.
        colNode.SetAttribute("ColumnType", "E")

        If String.IsNullOrEmpty(colNode.GetAttribute("Definition")) Then
            sReturnedMessage = "Definition is required for a catalog column."
            Return -1
        End If

        Dim drColumn As DataRow
        Dim nColumnID As Integer = 0
        Dim sDefinition As String

        sDefinition = colNode.GetAttribute("Definition")
        ' Only the column ID part is used here. The object key in the Definition is not checked
        ' against the catalog's own definition.
        If Not VerifyCatalogColumnDefinition(sDefinition, sReturnedMessage, nColumnID) Then
            Return -1
        End If

        drColumn = myMetaData.GetColumn(nColumnID)
        If IsNothing(drColumn) Then
            sReturnedMessage = "Column with ColumnID '" + nColumnID.ToString() + "' does not exists."
            Return -1
        End If

        ' Type and size come from the underlying column and override anything the caller set.
        ' DataType is stored as the OleDbType name; for example, 3 becomes "Integer".
        colNode.SetAttribute("DataType", System.Enum.GetName(GetType(OleDbType), CType(drColumn("DataType"), OleDbType)))
        ' CStr of a DBNull in any of these fields raises here, outside any Try.
        colNode.SetAttribute("CharacterMaxLen", CStr(drColumn("CharacterMaxLen")))
        colNode.SetAttribute("NumericPrecision", CStr(drColumn("NumericPrecision")))
        colNode.SetAttribute("NumericScale", CStr(drColumn("NumericScale")))

        Return InsertDataObjectColumn(colNode, sReturnedMessage)
    End Function

    ''' <summary>
    ''' Updates Catalog object.
    ''' </summary>
    ''' <param name="ObjectID">Object ID</param>
    ''' <param name="Label">Object Label shown in the UI.</param>
    ''' <param name="Description">Object Description</param>
    ''' <param name="Definition">Object Definition</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Public Sub UpdateCatalog(ByVal ObjectID As Integer, ByVal Label As String,
                             ByVal Description As String, ByVal Definition As String, ByRef sReturnedMessage As String)
        ' Catalogs take no alias, so "" is passed. UpdateDataObject then always sends an empty
        ' ObjectAlias.
        UpdateDataObject(ObjectID, Label, "", Description, Definition, sReturnedMessage)
    End Sub

    ''' <summary>
    ''' Updates Catalog column.
    ''' </summary>
    ''' <param name="colNode">Column details in XmlElement format.</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Public Sub UpdateCatalogColumn(ByVal colNode As XmlElement, ByRef sReturnedMessage As String)
        ' An empty Definition is removed rather than sent, so the stored one is not blanked. A
        ' non-empty one must parse before anything is updated.
        If String.IsNullOrEmpty(colNode.GetAttribute("Definition")) Then
            colNode.RemoveAttribute("Definition")
        End If

        If Not colNode.Attributes("Definition") Is Nothing Then
            Dim sDefinition As String
            Dim nColumnID As Integer

            sDefinition = colNode.GetAttribute("Definition")
            nColumnID = 0
            If Not VerifyCatalogColumnDefinition(sDefinition, sReturnedMessage, nColumnID) Then
                Return
            End If
        End If

        UpdateDataColumn(colNode, sReturnedMessage)
    End Sub

    ''' <summary>
    ''' Removes the Catalog Object from the database.
    ''' </summary>
    ''' <param name="ObjectID">Object ID</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Public Sub RemoveCatalog(ByVal ObjectID As Integer, ByRef sReturnedMessage As String)
        RemoveDataObject(ObjectID, sReturnedMessage)
    End Sub

    ''' <summary>
    ''' Removes the Catalog Column from the database.
    ''' </summary>
    ''' <param name="ColumnID">Column ID</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks></remarks>
    Public Sub RemoveCatalogColumn(ByVal ColumnID As Integer, ByRef sReturnedMessage As String)
        RemoveDataColumn(ColumnID, sReturnedMessage)
    End Sub


    ''' <summary>
    ''' Given the Object ID, gets the list of objects directly joined to the given object
    ''' through a relationship.
    ''' </summary>
    ''' <param name="ObjectID">Object ID of an object in the database.</param>
    ''' <returns>Data Table containing list of Object details.</returns>
    ''' <remarks></remarks>
    Public Function GetObjectsWithRelationships(ByVal ObjectID As Integer) As DataTable
        Dim dt As New DataTable("Objects"), drData As DataRow
        Dim drowAHJoin As DataRow

        dt.Columns.Add("ObjectID", GetType(Integer))
        dt.Columns.Add("ObjectName", GetType(String))
        dt.Columns.Add("JoinRelationID", GetType(Integer))
        dt.Columns.Add("ReverseRelation", GetType(Boolean))
        Dim dtRels As DataTable
        ' Relations are read in both directions, so an object joined both ways appears once per
        ' relation row.
        dtRels = myMetaData.GetObjectRelationsWithReverse(ObjectID)
        For Each drowAHJoin In dtRels.Rows
            drData = dt.NewRow
            drData.Item("JoinRelationID") = drowAHJoin.Item("JoinRelationID")
            ' The row reports whichever side is not ObjectID, and the IDs are compared as text.
            ' For ObjectID 5, a join 5→9 gives 9 with ReverseRelation False, and a join 9→5 gives
            ' 9 with ReverseRelation True.
            If ObjectID.ToString <> drowAHJoin.Item("ObjectID2").ToString Then
                drData.Item("ObjectID") = drowAHJoin.Item("ObjectID2")
                drData.Item("ObjectName") = drowAHJoin.Item("QUALIFIEDOBJECT2")
                drData.Item("ReverseRelation") = False
            Else
                drData.Item("ObjectID") = drowAHJoin.Item("ObjectID1")
                drData.Item("ObjectName") = drowAHJoin.Item("QUALIFIEDOBJECT1")
                drData.Item("ReverseRelation") = True
            End If

            dt.Rows.Add(drData)
        Next drowAHJoin

        Return dt

    End Function

    ''' <summary>
    ''' Verifies that a Catalog XML definition is valid.
    ''' </summary>
    ''' <param name="sDefinition">Catalog definition.</param>
    ''' <param name="DatabaseID">Database Connection ID</param>
    ''' <param name="sMessage">Any errors are returned here.</param>
    ''' <returns>Returns True if catalog definition is valid else False</returns>
    ''' <remarks></remarks>
    Public Function VerifyCatalogDefinition(ByVal sDefinition As String, ByVal DatabaseID As Integer, ByRef sMessage As String) As Boolean
        Dim eleDS As XmlElement
        Dim Doc As New XmlDocument

        Try
            ' Any parse failure is replaced by a fixed message, and the parser's own text is not
            ' returned.
            Doc.LoadXml(sDefinition)
        Catch ex As Exception
            sMessage = "Definition must be valid XML."
            Return False
        End Try

        ' The document root must itself be a DataSource element. A DataSource nested under another
        ' root is not found here.
        eleDS = Doc.SelectSingleNode("DataSource")
        If IsNothing(eleDS) Then
            sMessage = "DataSource element was not found in the XML Definition."
            Return False
        End If

        ' The root is checked as primary, with no parent key and parent ObjectID 0. Those values
        ' are never read for the primary node.
        Return VerifyCatalogDefinitionObject(eleDS, DatabaseID, sMessage, "", 0, True)
    End Function

    ''' <summary>
    ''' Verifies that a DataSource element of the Catalog XML definition is valid.
    ''' </summary>
    ''' <param name="eleDS">Data Source element.</param>
    ''' <param name="DatabaseID">Database Connection ID</param>
    ''' <param name="sMessage">Any errors are returned here.</param>
    ''' <param name="sParentKey">Key of the parent DataSource element.</param>
    ''' <param name="iParentObjectID">Object ID of the parent DataSource element.</param>
    ''' <param name="bPrimary">True if the DataSource element is the root element of the Catalog XML definition.</param>
    ''' <returns>True if catalog definition is valid else False</returns>
    ''' <remarks></remarks>
    Private Function VerifyCatalogDefinitionObject(ByVal eleDS As XmlElement, ByVal DatabaseID As Integer, ByRef sMessage As String,
                                                   ByVal sParentKey As String, ByVal iParentObjectID As Integer, ByVal bPrimary As Boolean) As Boolean
        Dim drObject As DataRow
        Dim eleDSChild As XmlElement
        Dim nObjectID As Integer = 0
        Dim nRelationID As Integer = 0
        Dim nRelationDirection As Integer = 0
        Dim sObjectKey As String

        ' ObjectID and ObjectKey are required on every DataSource. RelationID and
        ' RelationDirection are required only below the root.
        If IsNothing(eleDS.Attributes("ObjectID")) Then
            sMessage = "Attribute ObjectID is missing on DataSource element."
            Return False
        Else
            If Not Integer.TryParse(eleDS.GetAttribute("ObjectID"), nObjectID) Then
                sMessage = "ObjectID must be a valid integer."
                Return False
            End If
        End If

        If IsNothing(eleDS.Attributes("ObjectKey")) Then
            sMessage = "Attribute ObjectKey is missing on DataSource element."
            Return False
        End If

        If Not bPrimary Then
            If IsNothing(eleDS.Attributes("RelationID")) Then
                sMessage = "Attribute RelationID is missing on DataSource element."
                Return False
            Else
                If Not Integer.TryParse(eleDS.GetAttribute("RelationID"), nRelationID) Then
                    sMessage = "RelationID must be a valid integer."
                    Return False
                End If
            End If

            If IsNothing(eleDS.Attributes("RelationDirection")) Then
                sMessage = "Attribute RelationDirection is missing on DataSource element."
                Return False
            Else
                If Not Integer.TryParse(eleDS.GetAttribute("RelationDirection"), nRelationDirection) Then
                    sMessage = "RelationDirection must be a valid integer."
                    Return False
                End If

                ' Any integer other than 0 or 1 is rejected here, before any lookup, even though
                ' it parsed.
                If Not (nRelationDirection = 0 Or nRelationDirection = 1) Then
                    sMessage = "RelationDirection must be set to either 0 or 1."
                    Return False
                End If
            End If
        End If

        ' The object must exist, belong to the same connection, and be a table (U), view (V) or
        ' virtual view (VV). Catalogs cannot nest catalogs.
        drObject = myMetaData.GetObjectDetailsRow(nObjectID)
        If IsNothing(drObject) Then
            sMessage = "Object with ObjectID '" + (nObjectID.ToString()) + "' does not exists."
            Return False
        End If

        ' With Option Strict Off, the row value is converted for this comparison with the Integer
        ' DatabaseID.
        If drObject.Item("DatabaseID") <> DatabaseID Then
            sMessage = "Object with ObjectID '" + (nObjectID.ToString()) + "' does not belong to this database."
            Return False
        End If

        If drObject.Item("Type") <> "U" AndAlso drObject.Item("Type") <> "V" _
            AndAlso drObject.Item("Type") <> "VV" Then
            sMessage = "Only Tables, Views and Virtual Views can be used in a catalog. Please remove any Stored Procedures, Catalogs and Functions."
            Return False
        End If

        If Not bPrimary Then
            Dim drJoin As DataRow
            Dim sLhsObjectID As String
            Dim sRhsObjectID As String

            drJoin = myMetaData.GetJoin(nRelationID)

            If IsNothing(drJoin) Then
                sMessage = "A relationship with ID '" + (nRelationID.ToString() + "' does not exists.")
                Return False
            End If

            sLhsObjectID = ""
            sRhsObjectID = ""

            ' Direction 1 makes this DataSource the left side (ObjectID1) of the join and its
            ' parent the right side. Direction 0 is the reverse. For example, with parent 5, child
            ' 9 and a stored join 5→9, direction 0 passes and direction 1 gets the "incorrect"
            ' message.
            If nRelationDirection = 1 Then
                sLhsObjectID = nObjectID.ToString()
                sRhsObjectID = iParentObjectID.ToString()
            Else
                sLhsObjectID = iParentObjectID.ToString()
                sRhsObjectID = nObjectID.ToString()
            End If

            ' The swapped-sides case is tested before the general mismatch. A join that links the
            ' right two objects but in the other direction therefore gets the more specific
            ' message.
            If drJoin.Item("ObjectID1") = sRhsObjectID And drJoin.Item("ObjectID2") = sLhsObjectID Then
                sMessage = "Value given for RelationDirection is incorrect for DataSource with RelationID '" + nRelationID.ToString() + "'."
                Return False
            End If

            ' Both sides must match exactly. A relation between other objects fails here, even
            ' when one of the two objects is right.
            If drJoin.Item("ObjectID1") <> sLhsObjectID Or drJoin.Item("ObjectID2") <> sRhsObjectID Then
                sMessage = "The objects defined in the relationship with ID '" + nRelationID.ToString() + "' do not match the objects defined in the catalog."
                Return False
            End If
        End If

        ' The root key is just its ObjectID as text, for example "5". Each child key is built by
        ' GetObjectKey from the parent key, the relation, the object and the direction, so keys
        ' depend on the path from the root.
        If bPrimary Then
            sObjectKey = nObjectID.ToString()
        Else
            sObjectKey = braviRen.ahMetadata.GetObjectKey(sParentKey, nRelationID.ToString(), nObjectID.ToString(), nRelationDirection.ToString())
        End If

        ' The ObjectKey supplied in the XML must equal the computed key character for character.
        ' The message tells the caller which value was expected.
        If eleDS.GetAttribute("ObjectKey") <> sObjectKey Then
            sMessage = "ObjectKey '" + eleDS.GetAttribute("ObjectKey") + "' is not a valid key for this object. It should be '" + sObjectKey + "'."
            Return False
        End If

        ' Only direct DataSource children are visited at each level, depth first. The first
        ' failing node stops the whole check, and its message is the one returned.
        For Each eleDSChild In eleDS.SelectNodes("DataSource")
            If Not VerifyCatalogDefinitionObject(eleDSChild, DatabaseID, sMessage, sObjectKey, nObjectID, False) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Verifies that a Column element of the Catalog XML definition is valid.
    ''' </summary>
    ''' <param name="sDefinition">Column definition.</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <param name="iColumnID">Input/Output parameter. ColumnID is returned in this parameter if column definition is valid.</param>
    ''' <returns>True if column definition is valid else False</returns>
    ''' <remarks></remarks>
    Private Function VerifyCatalogColumnDefinition(ByVal sDefinition As String, ByRef sReturnedMessage As String, ByRef iColumnID As Integer) As Boolean
        ' iColumnID is assigned only when parsing succeeds. On any failure the caller's value is
        ' left as it was.
        If Not String.IsNullOrEmpty(sDefinition) Then
            Dim sObjKey As String

            Try
                sDefinition = ahUtility.UnBracket(sDefinition)
                ' A missing dot makes Substring(0, -1) throw, and a non-numeric tail makes CInt
                ' throw. Both are reported through sReturnedMessage.
                sObjKey = sDefinition.Substring(0, sDefinition.IndexOf("."))
                iColumnID = CInt(sDefinition.Substring(sDefinition.IndexOf(".") + 1))
            Catch ex As Exception
                sReturnedMessage = "Unable to parse column definition. Error: " + ex.Message
                Return False
            End Try
        Else
            sReturnedMessage = "Definition cannot be empty."
            Return False
        End If

        Return True
    End Function

#End Region

#Region "Relationships"

    ''' <summary>
    ''' Returns a list of relationships defined in the metadata database,
    ''' </summary>
    ''' <returns>DataTable containing relationship details.</returns>
    ''' <remarks></remarks>
    Public Function GetRelationships(ByVal DatabaseID As Integer) As DataTable
        Dim dtRelationships As DataTable = Nothing

        Try
            dtRelationships = myMetaData.GetRelations(DatabaseID)
        Catch ex As Exception

        End Try

        Return dtRelationships
    End Function

    ''' <summary>
    ''' Gets the details of a relationship.
    ''' </summary>
    ''' <param name="RelationID">Relationship ID</param>
    ''' <returns>DataRow containing relationship details.</returns>
    ''' <remarks></remarks>
    Public Function GetRelationshipDetails(ByVal RelationID As Integer) As DataRow
        Dim drRelationship As DataRow = Nothing

        Try
            drRelationship = myMetaData.GetJoin(RelationID)
        Catch ex As Exception

        End Try

        Return drRelationship
    End Function

    ''' <summary>
    ''' Gets the related columns of a relationship.
    ''' </summary>
    ''' <param name="RelationID">Relationship ID</param>
    ''' <returns>DataTable containing columns in the relationship.</returns>
    ''' <remarks></remarks>
    Public Function GetRelationshipColumns(ByVal RelationID As Integer) As DataTable
        Dim dtColumns As DataTable = Nothing

        Try
            dtColumns = myMetaData.GetRelationsGroup(RelationID)
        Catch ex As Exception

        End Try

        Return dtColumns
    End Function

    ''' <summary>
    ''' Given the Relationship ID, gets the reports which use the relationship.
    ''' </summary>
    ''' <param name="RelationID">Relationship ID</param>
    ''' <returns>Data Table containing the reports which use the relationship.</returns>
    ''' <remarks></remarks>
    Public Function GetReportsUsingThisRelationship(ByVal RelationID As Integer) As DataTable
        Dim dtrRpts As DataTable = Nothing

        Try
            dtrRpts = myMetaData.GetReportsUsingThisRelationship(RelationID)
        Catch ex As Exception

        End Try

        Return dtrRpts

    End Function

    ''' <summary>
    ''' Inserts a new relationship into the metadata database.
    ''' </summary>
    ''' <param name="sRelationName">Relationship Name</param>
    ''' <param name="MainObjectID">Primary Object ID</param>
    ''' <param name="sRelation">Relation - inner/left/right/full</param>
    ''' <param name="JoinedObjectID">Joined Object ID</param>
    ''' <param name="DatabaseID">Database Connection ID</param>
    ''' <param name="AutoReverse">True if Auto Reverse should be set.</param>
    ''' <param name="ObjectLabel1">Name of the primary object shown in the UI.</param>
    ''' <param name="ObjectLabel2">Name of the secondary object shown in the UI.</param>
    ''' <param name="MainColumns">Array containing ColumnIDs of primary columns.</param>
    ''' <param name="JoinedColumns">Array containing ColumnIDs of joined columns</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <returns>Returns RelationID if successful else Returns -1.</returns>
    ''' <remarks>The order of relationships in MainColumns and JoinedColumns arrays
    ''' must match.</remarks>
    Public Function InsertRelationship(ByVal sRelationName As String, ByVal MainObjectID As Integer, ByVal sRelation As String, ByVal JoinedObjectID As Integer,
                                       ByVal DatabaseID As Integer, ByVal AutoReverse As Boolean, ByVal ObjectLabel1 As String, ByVal ObjectLabel2 As String,
                        ByVal MainColumns() As String, ByVal JoinedColumns() As String, ByRef sReturnedMessage As String) As Integer
        Dim bValid As Boolean
        Dim nLoop As Integer
        Dim nMainColumnID As Integer
        Dim nJoinedColumnID As Integer
        Dim nAutoReverse As Integer
        Dim sKeyList As String
        Dim nJoinRelationID As Integer = -1
        Dim nJoinRelationDetailsID As Integer

        ' Pairs are matched by index. For example, Main {"10","11"} with Joined {"20","21"} joins
        ' 10=20 and 11=21. At least one pair is required, and both arrays must be the same length.
        If MainColumns.Length < 1 Then
            sReturnedMessage = "At least one set of Main and Joined columns is required."
            Return -1
        End If

        If Not MainColumns.Length = JoinedColumns.Length Then
            sReturnedMessage = "Number of Main columns should match the number of Joined Columns."
            Return -1
        End If

        bValid = False
        sKeyList = ""
        ' The loop stops at the first pair that IsRelationshipUnique reports as unique. Only when
        ' no pair is unique does IsRelationshipEqual decide, from the key list it gathered,
        ' whether the whole set repeats an existing relationship.
        For nLoop = 0 To MainColumns.Length - 1
            ' Each entry must convert with CInt. A non-numeric column ID raises here, outside any
            ' Try, so the exception reaches the caller.
            nMainColumnID = CInt(MainColumns(nLoop))
            nJoinedColumnID = CInt(JoinedColumns(nLoop))
            ' -1 is passed as the relation ID because no stored relation exists yet to exclude
            ' from the check.
            If myMetaData.IsRelationshipUnique(sRelation, MainObjectID, nMainColumnID, JoinedObjectID, nJoinedColumnID, nJoinRelationID, sKeyList) Then
                bValid = True
                Exit For
            End If
        Next

        If Not bValid AndAlso myMetaData.IsRelationshipEqual(sKeyList, MainColumns.Length) Then
            sReturnedMessage = "A similar relationship already exists."
            Return -1
        End If

        nAutoReverse = 1
        If Not AutoReverse Then
            nAutoReverse = 0
        End If

        nJoinRelationID = myMetaData.InsertRelation(DatabaseID, MainObjectID, JoinedObjectID, sRelation, sRelationName, ObjectLabel1, ObjectLabel2, nAutoReverse, 0)
        ' Details are saved only when InsertRelation returned a positive ID. -1 as the detail ID
        ' asks for a new row. A detail that fails to save leaves the relation and the earlier
        ' details in place.
        If nJoinRelationID > 0 Then
            nJoinRelationDetailsID = -1
            For nLoop = 0 To MainColumns.Length - 1
                nMainColumnID = CInt(MainColumns(nLoop))
                nJoinedColumnID = CInt(JoinedColumns(nLoop))
                nJoinRelationDetailsID = myMetaData.SaveRelationDetail(-1, nJoinRelationID, nMainColumnID, nJoinedColumnID)
            Next
        End If

        Return nJoinRelationID

    End Function

    ''' <summary>
    ''' Updates a relationship.
    ''' </summary>
    ''' <param name="RelationID">Relationship ID</param>
    ''' <param name="sRelationName">Relationship Name</param>
    ''' <param name="MainObjectID">Primary Object ID</param>
    ''' <param name="sRelation">Relation - inner/left/right/full</param>
    ''' <param name="JoinedObjectID">Joined Object ID</param>
    ''' <param name="DatabaseID">Database Connection ID</param>
    ''' <param name="AutoReverse">True if Auto Reverse should be set.</param>
    ''' <param name="ObjectLabel1">Name of the primary object shown in the UI.</param>
    ''' <param name="ObjectLabel2">Name of the secondary object shown in the UI.</param>
    ''' <param name="MainColumns">Array containing ColumnIDs of primary columns.</param>
    ''' <param name="JoinedColumns">Array containing ColumnIDs of joined columns</param>
    ''' <param name="sReturnedMessage">Any errors are returned here.</param>
    ''' <remarks>The order of relationships in MainColumns and JoinedColumns arrays
    ''' must match.</remarks>
    Public Sub UpdateRelationship(ByVal RelationID As Integer, ByVal sRelationName As String, ByVal MainObjectID As Integer, ByVal sRelation As String, ByVal JoinedObjectID As Integer,
                                       ByVal DatabaseID As Integer, ByVal AutoReverse As Boolean, ByVal ObjectLabel1 As String, ByVal ObjectLabel2 As String,
                        ByVal MainColumns() As String, ByVal JoinedColumns() As String, ByRef sReturnedMessage As String)
        Dim bValid As Boolean
        Dim bInvalidateReports As Boolean
        Dim bInvalidateCatalogs As Boolean
        Dim nLoop As Integer
        Dim nMainColumnID As Integer
        Dim nJoinedColumnID As Integer
        Dim nAutoReverse As Integer
        Dim sKeyList As String
        Dim drDetail As DataRow
        Dim drRelation As DataRow
        Dim dtRows As DataTable
        Dim dr As DataRow
        Dim nJoinRelationDetailsID As Integer
        Dim dtData As DataTable
        Dim drAHData As DataRow
        Dim sMessage As String
        Dim sDeleteList As String

        If MainColumns.Length < 1 Then
            sReturnedMessage = "At least one set of Main and Joined columns is required."
            Return
        End If

        If Not MainColumns.Length = JoinedColumns.Length Then
            sReturnedMessage = "Number of Main columns should match the number of Joined Columns."
            Return
        End If

        bValid = False
        sKeyList = ""
        For nLoop = 0 To MainColumns.Length - 1
            nMainColumnID = CInt(MainColumns(nLoop))
            nJoinedColumnID = CInt(JoinedColumns(nLoop))
            ' The relation's own ID is passed so that its current definition does not count as a
            ' duplicate of itself.
            If myMetaData.IsRelationshipUnique(sRelation, MainObjectID, nMainColumnID, JoinedObjectID, nJoinedColumnID, RelationID, sKeyList) Then
                bValid = True
                Exit For
            End If
        Next

        If Not bValid AndAlso myMetaData.IsRelationshipEqual(sKeyList, MainColumns.Length) Then
            sReturnedMessage = "A similar relationship already exists."
            Return
        End If

        bInvalidateReports = False
        bInvalidateCatalogs = False

        drRelation = myMetaData.GetJoin(RelationID)
        ' Changing either object or the join type flags reports. A change to the name or labels
        ' alone does not.
        If Not MainObjectID = drRelation.Item("ObjectID1") _
           Or Not JoinedObjectID = drRelation.Item("ObjectID2") _
           Or Not sRelation = drRelation.Item("Relation").ToString() Then
            'Object(s) and/or relation changed, must invalidate reports
            bInvalidateReports = True
        End If

        nAutoReverse = 1
        If Not AutoReverse Then
            nAutoReverse = 0
        End If

        ' Only switching AutoReverse from 1 to 0 flags catalogs. Turning it on, or leaving it
        ' unchanged, invalidates nothing.
        If nAutoReverse = 0 Then
            'AutoReverse is turned off, must invalidate catalogs
            If drRelation.Item("AutoReverse") = 1 Then
                bInvalidateCatalogs = True
            End If
        End If

        ' dtRows is read before any change, so the positions used for deletion and reuse below
        ' match the stored order.
        dtRows = myMetaData.GetRelationsGroup(RelationID)
        ' Detail rows are compared as a set of (ColumnID1, ColumnID2) pairs. A different count, or
        ' any new pair not among the stored ones, flags the reports. The same pairs in another
        ' order flag nothing.
        If dtRows.Rows.Count <> MainColumns.Length Then
            bInvalidateReports = True
        Else
            'Main details row changed, check if details row changed
            'It can also be the same row but column changed. In that case, comparing
            'uniqueness of data may not work
            Dim bData As Boolean
            For nLoop = 0 To MainColumns.Length - 1
                nMainColumnID = CInt(MainColumns(nLoop))
                nJoinedColumnID = CInt(JoinedColumns(nLoop))
                bData = False
                For Each dr In dtRows.Rows
                    If dr.Item("ColumnID1") = nMainColumnID And dr.Item("ColumnID2") = nJoinedColumnID Then
                        bData = True
                        Exit For
                    End If
                Next dr
                If bData = False Then
                    bInvalidateReports = True
                    Exit For
                End If
            Next nLoop
        End If

        sMessage = ""
        ' Reports are marked broken when either flag is set. A report that fails to mark is
        ' skipped, and the others are still processed.
        If bInvalidateReports Or bInvalidateCatalogs Then
            'Mark the reports as broken
            dtData = myMetaData.GetReportsUsingThisRelationship(RelationID)
            For Each drAHData In dtData.Rows
                Try
                    myMetaData.MarkBrokenReport(CInt(drAHData.Item("ID")), ahUtility.BreakType.Invalid, ahUtility.BreakReasonType.ReportBuilderChange, "")
                Catch

                End Try
            Next
        End If

        If bInvalidateReports Or bInvalidateCatalogs Then
            'Delete the catalogs using the relationship
            If Not bInvalidateReports And bInvalidateCatalogs Then
                dtData = myMetaData.GetCatalogsUsingThisRelationship(RelationID.ToString(), True)
            Else
                dtData = myMetaData.GetCatalogsUsingThisRelationship(RelationID.ToString, False)
            End If
            For Each drAHData In dtData.Rows
                Try
                    ' Removal messages go to the local sMessage and are not returned to the
                    ' caller.
                    myMetaData.RemoveObject(drAHData.Item("ObjectID").ToString(), sMessage)
                Catch

                End Try
            Next
        End If

        'Update relationship
        myMetaData.UpdateRelation(RelationID, DatabaseID, MainObjectID, JoinedObjectID, sRelation, sRelationName, ObjectLabel1, ObjectLabel2, nAutoReverse, 0)
        'If there are two (or more) details rows and we just use one, remove the rest of the details.
        If dtRows.Rows.Count > MainColumns.Length Then
            ' Surplus detail rows are the ones past index MainColumns.Length, in the order
            ' GetRelationsGroup returned them. For example, IDs 7 and 8 build ",,7,8", and after
            ' Substring(1) the list passed is ",7,8".
            sDeleteList = ","
            For nLoop = MainColumns.Length To dtRows.Rows.Count - 1
                drDetail = dtRows.Rows(nLoop)
                sDeleteList = sDeleteList & "," & drDetail.Item("JoinRelationDetailsID")
            Next nLoop
            sDeleteList = sDeleteList.Substring(1)
            myMetaData.RemoveRelationDetail(sDeleteList)
        End If
        nJoinRelationDetailsID = -1
        For nLoop = 0 To MainColumns.Length - 1
            ' Stored detail rows are reused by position and overwritten with the new pairs. Pairs
            ' beyond the stored count get -1 and are saved as new rows.
            If nLoop < dtRows.Rows.Count Then
                drDetail = dtRows.Rows(nLoop)
                nJoinRelationDetailsID = drDetail.Item("JoinRelationDetailsID")
            Else
                nJoinRelationDetailsID = -1
            End If
            nMainColumnID = CInt(MainColumns(nLoop))
            nJoinedColumnID = CInt(JoinedColumns(nLoop))
            myMetaData.SaveRelationDetail(nJoinRelationDetailsID, RelationID, nMainColumnID, nJoinedColumnID)
        Next nLoop

    End Sub

    ''' <summary>
    ''' Remove a relationship from the database.
    ''' </summary>
    ''' <param name="nRelationID">Relationship ID</param>
    ''' <param name="sReturnedMessage">Any errors are returned here</param>
    ''' <returns>True if remove is successful else False.</returns>
    ''' <remarks></remarks>
    Public Function RemoveRelationship(ByVal nRelationID As Integer, ByRef sReturnedMessage As String) As Boolean
        Dim bResult As Boolean
        Dim drData As DataRow
        Dim dtData As DataTable

        'Mark the reports as broken
        dtData = myMetaData.GetReportsUsingThisRelationship(nRelationID)
        For Each drData In dtData.Rows
            Try
                myMetaData.MarkBrokenReport(CInt(drData.Item("ID")), ahUtility.BreakType.Invalid, ahUtility.BreakReasonType.ReportBuilderChange, "")
            Catch

            End Try
        Next

        'Delete the catalogs using the relationship
        dtData = myMetaData.GetCatalogsUsingThisRelationship(nRelationID, False)
        For Each drData In dtData.Rows
            Try
                ' Each RemoveObject may overwrite sReturnedMessage. RemoveRelation below sets its
                ' own message last.
                myMetaData.RemoveObject(drData.Item("ObjectID").ToString(), sReturnedMessage)
            Catch

            End Try
        Next

        'Remove relation
        bResult = myMetaData.RemoveRelation(nRelationID, sReturnedMessage)

        Return bResult

    End Function

#End Region

#Region "Synchronization Packages"

    ''' <summary>
    ''' Create a synchronization package
    ''' </summary>
    ''' <param name="xmlTemplate">Package XML in XmlDocument format</param>
    ''' <param name="nConnectionID">Connection ID</param>
    ''' <param name="nOrganizationID">Organization ID</param>
    ''' <param name="sMessage">Any error messages</param>
    ''' <returns>XmlDocument</returns>
    ''' <remarks></remarks>
    Public Function CreateSynchronizationPackage(ByRef xmlTemplate As XmlDocument, ByVal nConnectionID As Integer, ByVal nOrganizationID As Integer, ByRef sMessage As String) As XmlDocument
        Dim ele As XmlElement
        ' The template must have SynchronizationPackage as its root, or Nothing is returned with a
        ' message.
        ele = xmlTemplate.SelectSingleNode("SynchronizationPackage")

        If IsNothing(ele) Then
            sMessage = "This is not a valid synchronization package XML."
            Return Nothing
        End If

        Dim hs As New braviRen.ahSynchronizationPackage(nConnectionID, nOrganizationID)

        'Generating a Simple View of the SynchPackaeXML will add deleted items to the
        'synchronization package and we don't want to do that here. Instead, generate
        'the XML below without the Simple View.
        hs.IsSimpleView = False

        ' On failure Nothing is returned, and GenerateSynchPackageXMLFromAPI leaves its reason in
        ' sMessage.
        If hs.GenerateSynchPackageXMLFromAPI(xmlTemplate, sMessage) Then
            Return hs.SynchronizationXML
        End If


        Return Nothing
    End Function

    ''' <summary>
    ''' Runs a Synchronization package
    ''' </summary>
    ''' <param name="xmlPkg">Synchronization package XML</param>
    ''' <param name="sMessage">Any error messages</param>
    ''' <param name="Options">Synchronization options</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function RunSynchronizationPackage(ByRef xmlPkg As XmlDocument, ByRef sMessage As String, ParamArray Options() As String) As Boolean

        Dim ele As XmlElement
        Dim eleDestAttribVal As XmlElement
        ele = xmlPkg.SelectSingleNode("SynchronizationPackage")
        If IsNothing(ele) Then
            sMessage = "This is not a valid synchronization package XML."
            Return False
        End If

        ' DestinationAttributeValue is created when missing, so the caller's document is changed
        ' by this call.
        eleDestAttribVal = xmlPkg.SelectSingleNode("SynchronizationPackage/DestinationAttributeValue")
        If IsNothing(eleDestAttribVal) Then
            eleDestAttribVal = xmlPkg.CreateElement("DestinationAttributeValue")
            ele.AppendChild(eleDestAttribVal)
        End If

        ' Options are positional: 0 DatabaseID, 1 GroupID, 2 OverwriteConnection, 3
        ' OverwriteOrganization, 4 BaseURL. Trailing ones may be left out; for example, ("4","2")
        ' sets only the first two.
        If Options.Length > 0 Then
            ' A value that CInt cannot convert raises here, outside any Try.
            eleDestAttribVal.SetAttribute("DatabaseID", CInt(Options(0)))
        End If

        If Options.Length > 1 Then
            eleDestAttribVal.SetAttribute("GroupID", CInt(Options(1)))
        End If

        If Options.Length > 2 Then
            ' CBool accepts "True"/"False" or a number, and nonzero means True. The attribute text
            ' becomes "True" or "False".
            eleDestAttribVal.SetAttribute("OverwriteConnection", CBool(Options(2)))
        End If

        If Options.Length > 3 Then
            eleDestAttribVal.SetAttribute("OverwriteOrganization", CBool(Options(3)))
        End If

        If Options.Length > 4 Then
            eleDestAttribVal.SetAttribute("BaseURL", Options(4))
        End If

        Dim hs As New braviRen.ahSynchronizationPackage

        Return hs.RunPackageFromAPI(xmlPkg, sMessage)

    End Function

#End Region

#Region "Reports"

    ''' <summary>
    ''' Gets all the folders and reports accessible to an Ad Hoc user
    ''' </summary>
    ''' <param name="UserID">Ad Hoc User ID</param>
    ''' <returns>Dataset with two levels of Datatables - Top level tables (FolderID>0, UserID = 0) and Sub level tables (FolderID and UserID align to UserID)</returns>
    ''' <remarks></remarks>
    Public Function GetReportsAndFolders(ByVal UserID As Integer) As DataSet
        Dim dtsFolders As DataSet = Nothing

        Try
            dtsFolders = myMetaData.GetAllFoldersAndReportsForUser(UserID)
        Catch ex As Exception

        End Try

        Return dtsFolders
    End Function

    ''' <summary>
    ''' Rebuilds a broken report
    ''' </summary>
    ''' <param name="ReportID">Report ID</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function RebuildReport(ByVal ReportID As Integer, ByRef sMessage As String) As Boolean

        Try
            ' Exceptions are turned into False, with the text in sMessage.
            Return myMetaData.RebuildReport(ReportID, myAdHocPath, sMessage)
        Catch ex As Exception
            sMessage = ex.Message
            Return False
        End Try

    End Function

#End Region

#Region "Upgrade Metadata and Rights"

    ''' <summary>
    ''' Upgrades the metadata database and existing rights to latest version
    ''' </summary>
    ''' <param name="sMessage">Any error messages.</param>
    ''' <remarks></remarks>
    Public Sub UpgradeMetadataAndRights(ByRef sMessage As String)
        Dim eStatus As braviRen.ahUpgradeJAVA.E_MetaDBStatus

        Dim ahUpgrade As braviRen.ahUpgradeJAVA
        Dim alRights As ArrayList
        Dim pair As braviRen.ListPair
        Dim alStrings As ArrayList

        Try
            ahUpgrade = New braviRen.ahUpgradeJAVA

            'Upgrade the database if needed
            eStatus = ahUpgrade.IsDBUpToDate("", -1, -1)
            ' sMessage is cleared after the first status read, so only text from the upgrade step
            ' can survive to the check below.
            sMessage = ""
            If eStatus = braviRen.ahUpgradeJAVA.E_MetaDBStatus.EM_Old Then
                Call ahUpgrade.UpgradeMetadataDatabase(myDBContext.MetadataConnection.DatabaseType, sMessage)
            End If

            ' The status is read again after the upgrade, so settings and rights are touched only
            ' when the schema is current.
            eStatus = ahUpgrade.IsDBUpToDate("", -1, -1)

            If eStatus = braviRen.ahUpgradeJAVA.E_MetaDBStatus.EM_New OrElse eStatus = braviRen.ahUpgradeJAVA.E_MetaDBStatus.EM_UpToDate Then
                ' Settings are upgraded before rights are compared.
                Call ahUpgrade.UpgradeSettings()
                alRights = New ArrayList
                If Not myMetaData.IsRightUpToDate(alRights) Then
                    alStrings = New ArrayList
                    ' The out-of-date rights come back as pairs, and only their IDs are passed on,
                    ' as strings.
                    For Each pair In alRights
                        alStrings.Add(pair.ID.ToString)
                    Next

                    Call myMetaData.UpdateDBRights(alStrings)
                End If
            Else
                ' Text left by the upgrade takes precedence over the generic status text.
                If String.IsNullOrEmpty(sMessage) Then

                    Select Case eStatus
                        Case braviRen.ahUpgradeJAVA.E_MetaDBStatus.EM_Empty
                            sMessage = "Metadata database is empty."
                        Case braviRen.ahUpgradeJAVA.E_MetaDBStatus.EM_NonAdHoc
                            sMessage = "Non Ad Hoc database."
                        Case braviRen.ahUpgradeJAVA.E_MetaDBStatus.EM_UpToDate
                            sMessage = "Metadata database is up-to-date."
                        Case braviRen.ahUpgradeJAVA.E_MetaDBStatus.EM_New
                            sMessage = "Metadata database is brand new and up-to-date."
                        Case braviRen.ahUpgradeJAVA.E_MetaDBStatus.EM_NoDB
                            sMessage = "Metadata database not found."
                        Case braviRen.ahUpgradeJAVA.E_MetaDBStatus.EM_Old
                            sMessage = "Metadata database needs to be updated."
                    End Select
                End If
            End If

        Catch ex As Exception
            sMessage = ex.Message

        End Try

    End Sub

    ''' <summary>
    ''' Upgrades all the reports in the ad hoc repository to latest version
    ''' </summary>
    ''' <param name="sMessage">Any error messages</param>
    ''' <remarks></remarks>
    Public Sub UpgradeReports(ByRef sMessage As String, Optional alReportIDs As ArrayList = Nothing)
        Dim dtReports As DataTable
        Dim ahUpgrade As braviRen.ahUpgradeJAVA
        Dim bUpToDate As Boolean
        Dim sMessageFinished As String
        Dim dr As DataRow
        Dim dtRequested As DataTable

        Try
            ahUpgrade = New braviRen.ahUpgradeJAVA
            ' With no list, IsReportUpToDate fills dtReports with the reports that need upgrading.
            ' With a list, every named report is upgraded, whatever its state.
            If IsNothing(alReportIDs) Then
                bUpToDate = True
                dtReports = New DataTable
                sMessageFinished = ""
                bUpToDate = ahUpgrade.IsReportUpToDate(sMessageFinished, dtReports)
            Else
                dtReports = myMetaData.GetAdHocReports(False, False)
                ' Clone copies only the schema, so dtRequested starts empty.
                dtRequested = dtReports.Clone
                For Each dr In dtReports.Rows
                    ' Contains uses Equals, so the list must hold values of the ReportID column's
                    ' type. Integer 12 against Long 12 does not match.
                    If alReportIDs.Contains(dr.Item("ReportID")) Then
                        dtRequested.ImportRow(dr)
                    End If
                Next
                dtReports = dtRequested
            End If

            If dtReports.Rows.Count > 0 Then
                Call ahUpgrade.LoopThruReports(dtReports)
            Else
                ' This message is also set when none of the requested IDs matched a report.
                sMessage = "None of the Reports require an upgrade."
            End If
        Catch ex As Exception
            sMessage = ex.Message
        End Try

    End Sub

#End Region

#Region "Session Parameters"

    ''' <summary>
    ''' Returns the global session parameters and secondary entity security settings
    ''' </summary>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetGlobalSessionParameters() As DataTable
        Dim dtSessionParams As DataTable = Nothing

        Try
            dtSessionParams = myMetaData.GetSessionParameters()
        Catch ex As Exception

        End Try

        Return dtSessionParams
    End Function

    ''' <summary>
    ''' Create a global session parameter (includes secondary entity security)
    ''' </summary>
    ''' <param name="sParamName">Parameter Name</param>
    ''' <param name="sDefaultValue">Default Value</param>
    ''' <param name="nDataType">Parameter Data Type</param>
    ''' <param name="sMessage">Any error messages</param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Public Function InsertGlobalSessionParameter(ByVal sParamName As String, ByVal sDefaultValue As String, ByVal nDataType As Integer, ByRef sMessage As String) As Integer
        Dim nNewID As Integer
        Dim sNewID As String

        If String.IsNullOrEmpty(sParamName) Then
            sMessage = "Parameter Name cannot be an empty string."
            Return -1
        End If

        ' Only these five data types are accepted. Anything else returns -1 before the store is
        ' touched.
        Select Case nDataType
            Case braviRen.ahUtility.DataCategory.Numeric, braviRen.ahUtility.DataCategory.NumericList, braviRen.ahUtility.DataCategory.Text, braviRen.ahUtility.DataCategory.TextList, braviRen.ahUtility.DataCategory.DateTime
            Case Else
                sMessage = "Parameter Data Type must be either Numeric(1), Text(2), DateTime(4), NumericList(1024) or TextList(2048)."
                Return -1
        End Select

        nNewID = -1
        sNewID = ""

        Try
            ' An empty ID asks for a new row, and the new ID comes back in sNewID. -1 is returned
            ' when it stays empty or the save throws.
            Call myMetaData.SaveSessionParameter(sNewID, sParamName, sDefaultValue, nDataType)

            If Not String.IsNullOrEmpty(sNewID) Then
                nNewID = CInt(sNewID)
            End If
        Catch ex As Exception
            sMessage = ex.Message
        End Try

        Return nNewID

    End Function

    ''' <summary>
    ''' Updates a global session parameter (includes secondary entity security)
    ''' </summary>
    ''' <param name="ParameterID">Parameter ID</param>
    ''' <param name="sParamName">Parameter Name</param>
    ''' <param name="sDefaultValue">Default Value</param>
    ''' <param name="nDataType">Parameter Data Type</param>
    ''' <param name="sMessage">Any error messages</param>
    ''' <remarks></remarks>
    Public Sub UpdateGlobalSessionParameter(ByVal ParameterID As Integer, ByVal sParamName As String, ByVal sDefaultValue As String, ByVal nDataType As Integer, ByRef sMessage As String)
        If String.IsNullOrEmpty(sParamName) Then
            sMessage = "Parameter Name cannot be an empty string."
            Return
        End If

        Select Case nDataType
            Case braviRen.ahUtility.DataCategory.Numeric, braviRen.ahUtility.DataCategory.NumericList, braviRen.ahUtility.DataCategory.Text, braviRen.ahUtility.DataCategory.TextList, braviRen.ahUtility.DataCategory.DateTime
            Case Else
                sMessage = "Parameter Data Type must be either Numeric(1), Text(2), DateTime(4), NumericList(1024) or TextList(2048)."
                Return
        End Select

        Try
            Dim sNewID As String
            sNewID = ParameterID.ToString()
            ' Passing the existing ID makes SaveSessionParameter update that row instead of
            ' inserting.
            Call myMetaData.SaveSessionParameter(sNewID, sParamName, sDefaultValue, nDataType)
        Catch ex As Exception
            sMessage = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Deletes a global session parameter
    ''' </summary>
    ''' <param name="ParameterID">Parameter ID</param>
    ''' <param name="sMessage">Any error messages</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function RemoveGlobalSessionParameter(ByVal ParameterID As Integer, ByRef sMessage As String) As Boolean
        Try
            ' Any exception returns False, with its text in sMessage.
            Call myMetaData.RemoveSessionParameter(ParameterID)
        Catch ex As Exception
            sMessage = ex.Message
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Gets the value of a global session parameter for an organization session parameter
    ''' </summary>
    ''' <param name="nOrganizationID">Organization ID</param>
    ''' <param name="nParameterID">Parameter ID</param>
    ''' <param name="bUsesDefault">True if the parameter uses the default value, else False</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function GetOrganizationSessionParameter(ByVal nOrganizationID As Integer, ByVal nParameterID As Integer, ByRef bUsesDefault As Boolean) As String
        Dim drGroupSessionParameter As DataRow

        Try
            drGroupSessionParameter = myMetaData.GetUserGroupSingleSessionParameter(nParameterID, nOrganizationID)
            If Not IsNothing(drGroupSessionParameter) Then
                ' A row with a null UserGroupSessionID means the organization has no value of its
                ' own and the global default applies. With no row, or on an exception,
                ' bUsesDefault is left unchanged.
                If Not IsDBNull(drGroupSessionParameter.Item("UserGroupSessionID")) Then
                    bUsesDefault = False
                    Return drGroupSessionParameter.Item("SessionParameterValue")
                Else
                    bUsesDefault = True
                    Return ""
                End If
            End If
        Catch ex As Exception

        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Sets the value of a global session parameter for an organization session parameter
    ''' </summary>
    ''' <param name="nOrganizationID">Organization ID</param>
    ''' <param name="nParameterID">Parameter ID</param>
    ''' <param name="bUseDefault">True if the parameter should use the default value</param>
    ''' <param name="sValue">Value to be assigned to this parameter if bUseDefault is false</param>
    ''' <remarks></remarks>
    Public Sub SetOrganizationSessionParameter(ByVal nOrganizationID As Integer, ByVal nParameterID As Integer,
                                               ByVal bUseDefault As Boolean, ByVal sValue As String)
        Dim drGroupSessionParameter As DataRow
        Dim sGroupSessionID As String

        Try
            sGroupSessionID = ""
            drGroupSessionParameter = myMetaData.GetUserGroupSingleSessionParameter(nParameterID, nOrganizationID)
            If Not IsNothing(drGroupSessionParameter) Then
                ' An empty sGroupSessionID makes SaveGroupSessionParameter insert. An existing ID
                ' updates that row.
                If Not IsDBNull(drGroupSessionParameter.Item("UserGroupSessionID")) AndAlso
                    Not String.IsNullOrEmpty(drGroupSessionParameter.Item("UserGroupSessionID").ToString()) Then
                    sGroupSessionID = drGroupSessionParameter.Item("UserGroupSessionID")
                Else
                    'Parameter is not defined for this organization
                    sGroupSessionID = ""
                End If
            Else
                'Parameter is not defined for this organization
                sGroupSessionID = ""
            End If

            If bUseDefault Then
                'Value for this parameter will come from global scope, never from organization scope
                If Not String.IsNullOrEmpty(sGroupSessionID) Then
                    ' Only an existing organization value is removed. With none, choosing the
                    ' default changes nothing.
                    Call myMetaData.RemoveGroupSessionParameter(CInt(sGroupSessionID))
                End If
            Else
                Call myMetaData.SaveGroupSessionParameter(sGroupSessionID, nParameterID.ToString(), nOrganizationID, sValue)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Gets the value of a global session parameter for an user session parameter
    ''' </summary>
    ''' <param name="nUserID">User ID</param>
    ''' <param name="nParameterID">Parameter ID</param>
    ''' <param name="bUsesDefault">True if the parameter uses the default value, else False</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function GetUserSessionParameter(ByVal nUserID As Integer, ByVal nParameterID As Integer, ByRef bUsesDefault As Boolean) As String
        Dim drUserSessionParameter As DataRow

        Try
            drUserSessionParameter = myMetaData.GetUserSingleSessionParameter(nParameterID, nUserID)
            If Not IsNothing(drUserSessionParameter) Then
                ' A row with a null UserSessionID means the user has no value of their own. With
                ' no row, or on an exception, bUsesDefault is left unchanged.
                If Not IsDBNull(drUserSessionParameter.Item("UserSessionID")) Then
                    bUsesDefault = False
                    Return drUserSessionParameter.Item("SessionParameterValue")
                Else
                    bUsesDefault = True
                    Return ""
                End If
            End If
        Catch ex As Exception

        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Sets the value of a global session parameter for a user session parameter
    ''' </summary>
    ''' <param name="nUserID">User ID</param>
    ''' <param name="nParameterID">Parameter ID</param>
    ''' <param name="bUseDefault">True if the parameter should use the default value</param>
    ''' <param name="sValue">Value to be assigned to this parameter if bUseDefault is false</param>
    ''' <remarks></remarks>
    Public Sub SetUserSessionParameter(ByVal nUserID As Integer, ByVal nParameterID As Integer, ByVal bUseDefault As Boolean, ByVal sValue As String)
        Dim drUserSessionParameter As DataRow
        Dim sUserSessionID As String

        Try
            sUserSessionID = ""
            drUserSessionParameter = myMetaData.GetUserSingleSessionParameter(nParameterID, nUserID)
            If Not IsNothing(drUserSessionParameter) Then
                If Not IsDBNull(drUserSessionParameter.Item("UserSessionID")) AndAlso
                   Not String.IsNullOrEmpty(drUserSessionParameter.Item("UserSessionID").ToString()) Then
                    sUserSessionID = drUserSessionParameter.Item("UserSessionID")
                Else
                    'Parameter is not defined for this user
                    sUserSessionID = ""
                End If
            Else
                'Parameter is not defined for this user
                sUserSessionID = ""
            End If

            If bUseDefault Then
                'Value for this parameter will come from organization/global scope, never from user scope
                If Not String.IsNullOrEmpty(sUserSessionID) Then
                    ' Only an existing user value is removed. With none, choosing the default
                    ' changes nothing.
                    Call myMetaData.RemoveUserSessionParameter(CInt(sUserSessionID))
                End If
            Else
                ' An empty ID inserts a new user value, and an existing one is updated.
                Call myMetaData.SaveUserSessionParameter(sUserSessionID, nParameterID.ToString(), nUserID, sValue)
            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "Scheduler"

    ''' <summary>
    ''' Return true if we can create a task using the passed username/password.
    ''' </summary>
    ''' <param name="sUsername">Username.</param>
    ''' <param name="sPlainTextPassword">Password - unencrypted.</param>
    ''' <param name="sErrorMessage">Returns any error that occurs.</param>
    ''' <returns>Returns true if the credentials can be used. Otherwise returns false.</returns>
    ''' <remarks>
    ''' This function is useful to see if the password has changed for the scheduling user.
    ''' The "current" username/password are set in the metadata database. This is an encrypted
    ''' password, so we cannot use it here. Instead, take a plain text user currently, call
    ''' this function and pass in the username and the password. If the call succeeds, then 
    ''' call SetWindowsSchedulerPassword to save it as the current Windows scheduler password.
    ''' </remarks>
    Public Function TestWindowsScheduler(sUsername As String, sPlainTextPassword As String, ByRef sErrorMessage As String) As Boolean
        Try
            ' Settings are loaded fresh on every call instead of being taken from myDBContext.
            Dim hs As ahSettings = ahUtility.NewSettings()
            Dim winSched As New WinSchedulerInfo(hs.MetadataConnection)
            If String.IsNullOrEmpty(sUsername) Or String.IsNullOrEmpty(sPlainTextPassword) Then
                sErrorMessage = "Scheduler Account and Password cannot be blank."
                Return False
            End If
            ' When CanCreateTask fails it fills sErrorMessage, and the function falls through to
            ' the default False.
            If winSched.CanCreateTask(sUsername, sPlainTextPassword, sErrorMessage) Then
                Return True
            End If
        Catch ex As Exception
            sErrorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Tests if the service at the given ip address can be connected.
    ''' </summary>
    ''' <param name="sServerName">The server address.</param>
    ''' <param name="sPort">The port number the service is listening.</param>
    ''' <param name="sPassKey">The passkey for encrypting the reports</param>
    ''' <param name="sErrorMessage">The error message returned if the connection isn't successful.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TestGarlanixScheduler(ByVal sServerName As String, ByVal sPort As String, ByVal sPassKey As String, ByRef sErrorMessage As String) As Boolean
        Dim garlanixSched As GarlanixSchedulerInfo
        Dim hs As ahSettings

        Try
            hs = ahUtility.NewSettings
            garlanixSched = New GarlanixSchedulerInfo(hs.MetadataConnection, sServerName, sPassKey, sPort)
            ' Any failure to connect returns False with a fixed message. An exception returns its
            ' own text instead.
            If garlanixSched.IsConnected("") Then
                Return True
            Else
                sErrorMessage = "Could not connect to the service. Please verify if Scheduling Service is installed and is running properly."
                Return False
            End If
        Catch ex As Exception
            sErrorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns encrypted windows scheduler password when supplied with the plain text password
    ''' </summary>
    ''' <param name="sPlainTextPassword">Windows scheduler password in plain text</param>
    ''' <returns>Windows scheduler password encrypted</returns>
    ''' <remarks></remarks>
    Public Function GetEncryptedWindowsSchedulerPassword(ByVal sPlainTextPassword As String) As String
        ' Nothing or an empty string is returned unchanged, never encrypted.
        If Not String.IsNullOrEmpty(sPlainTextPassword) Then
            Return ahUtility.GetEncryptedWindowsSchedulerPassword(sPlainTextPassword)
        Else
            Return sPlainTextPassword
        End If
    End Function

    ''' <summary>
    ''' Set the Windows scheduler password - presumably after successfully calling 
    ''' TestWindowsScheduler. Or call to update the password after changing it.
    ''' </summary>
    ''' <param name="sPlainTextPassword">Password as an unecrypted string.</param>
    ''' <remarks></remarks>
    Public Sub SetWindowsSchedulerPassword(sPlainTextPassword As String)
        Dim hs As ahSettings

        hs = ahUtility.NewSettings
        ' The password is saved without being tested, and there is no Try, so exceptions reach the
        ' caller.
        hs.SetSchedulerPassword(sPlainTextPassword)
    End Sub

#End Region

End Class
