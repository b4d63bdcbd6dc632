''' <summary>
''' Organizations, permissions, roles, users and the links between them.
''' </summary>
<Collection("Instance")>
Public Class SecurityTests

    ''' <summary>
    ''' xUnit builds this class anew for every test, but the Instance comes from the shared
    ''' "Instance" collection. Data written by one test therefore stays visible to the others, which
    ''' is why each test uses its own organization names.
    ''' </summary>
    Private ReadOnly ah As ahInterface

    Public Sub New(ByVal instance As Instance)
        ah = New ahInterface(instance.Folder)
    End Sub

    <Fact>
    Public Sub OrganizationsAreCreatedUpdatedListedAndRemoved()
        Dim sMessage As String = ""
        ' sMessage receives the reason for a failure and also serves as the assertion message. The
        ' check expects a new organization to get an ID above 1.
        Dim nID As Integer = ah.CreateOrganization("North", "Northern office", "Blue", sMessage)
        Assert.True(nID > 1, sMessage)
        Assert.True(ah.UpdateOrganization(nID, "North East", "Both offices", "", sMessage))
        Assert.Equal("North East", ah.GetOrganizationInfo(nID)("GroupName"))
        Assert.Contains(ah.GetOrganizations().Rows.Cast(Of DataRow), Function(dr) CInt(dr("GroupID")) = nID)
        Assert.True(ah.RemoveOrganization(nID))
        ' After removal the info lookup returns Nothing rather than throwing.
        Assert.Null(ah.GetOrganizationInfo(nID))
    End Sub

    <Fact>
    Public Sub PermissionPackagesHoldTheirRights()
        Dim sMessage As String = ""
        ' Rights are given by name when the package is created, but the update below takes them by
        ' ID.
        Dim nID As Integer = ah.CreatePermission("Exporting", "Export only", New String() {"RB_XLS", "RB_PDF"}, sMessage)
        Assert.True(nID > 0, sMessage)
        ' One array adds right 13 and the other drops right 12. The asserts that follow expect
        ' RB_PDF gone and RB_WRD added, so the package ends with RB_WRD and RB_XLS.
        ah.UpdatePermission(nID, "Exporting reports", "Export to Excel and Word", New String() {"13"}, New String() {"12"})
        Assert.Equal("Exporting reports", ah.GetPermissionInfo(nID)("Permission"))
        Assert.Equal({"RB_WRD", "RB_XLS"}, RightNames(ah.GetAssignedRightsForPermission(nID)))
        Assert.Contains(ah.GetPermissions().Rows.Cast(Of DataRow), Function(dr) CInt(dr("PermissionID")) = nID)
        Assert.True(ah.RemovePermission(nID))
        Assert.Null(ah.GetPermissionInfo(nID))
    End Sub

    ''' <summary>
    ''' Sorts the names so that comparisons do not depend on the order in which the query returns
    ''' rows.
    ''' </summary>
    Private Shared Function RightNames(ByVal dt As DataTable) As String()
        Return dt.Rows.Cast(Of DataRow).Select(Function(dr) dr("RightName").ToString).OrderBy(Function(s) s).ToArray
    End Function

    <Fact>
    Public Sub RolesAreCreatedWithTheirLinksUpdatedAndRemoved()
        Dim sMessage As String = ""
        Dim nGroupID As Integer = ah.CreateOrganization("Roles Org", "", "", sMessage)
        ' Judging by the asserts below, the arrays link the role to a permission and a user by
        ' name, to database 1 by ID, and to the organization by its name rather than its ID.
        Dim nRoleID As Integer = ah.CreateRole("Analyst", "Reads reports", {"Report Viewing"}, {"Admin"}, {"1"}, {"Roles Org"}, sMessage)
        Assert.True(nRoleID > 1, sMessage)
        Assert.Contains(ah.GetOrganizationRoles(nGroupID).Rows.Cast(Of DataRow), Function(dr) CInt(dr("RoleID")) = nRoleID)
        ' The first three arrays drop Report Viewing, add Report Design and take the Admin user
        ' off. The five empty arrays change nothing, so the single database link made at creation
        ' survives, as the asserts below expect.
        ah.UpdateRole(nRoleID, "Senior Analyst", "Reads and designs", {"Report Viewing"}, {"Report Design"}, {"Admin"}, {}, {}, {}, {}, {})
        Assert.Equal("Senior Analyst", ah.GetRoleInfo(nRoleID)("RoleName"))
        Assert.Equal({"Report Design"}, ah.GetAssignedPermissionsForRole(nRoleID).Rows.Cast(Of DataRow).Select(Function(dr) dr("Permission").ToString).ToArray)
        Assert.Empty(ah.GetAssignedUsersForRole(nRoleID, {}).Rows)
        Assert.Single(ah.GetAssignedDatabasesForRole(nRoleID).Rows)
        Assert.True(ah.RemoveRole(nRoleID))
        Assert.Null(ah.GetRoleInfo(nRoleID))
    End Sub

    <Fact>
    Public Sub UsersAreCreatedUpdatedAndRemoved()
        Dim sMessage As String = ""
        Dim nGroupID As Integer = ah.CreateOrganization("Users Org", "", "", sMessage)
        Dim nRoleID As Integer = ah.CreateRole("Viewer", "", {"Report Viewing"}, {}, {}, {"Users Org"}, sMessage)
        Dim nUserID As Integer = ah.CreateUser(nGroupID, "jdoe", "John", "Doe", "jdoe@example.com", "secret", {nRoleID.ToString}, True, False, sMessage)
        Assert.True(nUserID > 1, sMessage)
        ' The lookup by user name ignores case: the upper-case name finds the user that was
        ' created in lower case.
        Assert.Equal(nUserID, ah.GetUserID("JDOE"))
        ' Locked reads 1 here as a result of the flags passed at creation.
        Assert.Equal(1, CInt(ah.GetUserInfo(nUserID)("Locked")))
        ' This overload finds the user by name and checks the old password before it stores the
        ' new one.
        Assert.True(ah.UpdateUserPassword("jdoe", "secret", "better", sMessage), sMessage)
        ' With UpdateLocked True the Locked value is written, as the Locked = 0 check below shows.
        ' The same call also renames the user.
        ah.UpdateUser(nUserID, "Jane", "Doe", "jane@example.com", {}, {}, UpdateLocked:=True, Locked:=False, UserName:="janedoe")
        Dim drUser As DataRow = ah.GetUserInfo(nUserID)
        Assert.Equal("janedoe", drUser("UserName"))
        Assert.Equal(0, CInt(drUser("Locked")))
        ' The stored password equals sGetPasswordHash100 of the new password, so the row holds the
        ' hash and not the text.
        Assert.Equal(braviRen.ahUtility.sGetPasswordHash100("better"), drUser("Password"))
        Assert.Single(ah.GetOrganizationUsers(nGroupID).Rows)
        Assert.True(ah.RemoveUser(nUserID, False))
        Assert.Null(ah.GetUserInfo(nUserID))
    End Sub

    <Fact>
    Public Sub AvailableAndAssignedListsSplitByTheLinks()
        Dim sMessage As String = ""
        Dim nGroupID As Integer = ah.CreateOrganization("Links Org", "", "", sMessage)
        Dim nRoleID As Integer = ah.CreateRole("Linked", "", {"Report Design"}, {}, {}, {"Links Org"}, sMessage)
        Dim nOtherRoleID As Integer = ah.CreateRole("Unlinked", "", {}, {}, {}, {"Links Org"}, sMessage)
        ' The user takes only the Linked role, so each assigned/available pair below splits the
        ' two roles between it.
        Dim nUserID As Integer = ah.CreateUser(nGroupID, "linked", "", "", "", "pw", {nRoleID.ToString}, False, False, sMessage)
        Assert.Equal({nRoleID}, IDs(ah.GetAssignedRolesForUser(nGroupID, nUserID), "RoleID"))
        Assert.Equal({nOtherRoleID}, IDs(ah.GetAvailableRolesForUser(nGroupID, nUserID), "RoleID"))
        Assert.Equal({nUserID}, IDs(ah.GetAssignedUsersForRole(nRoleID, {nGroupID.ToString}), "UserID"))
        Assert.Equal({nUserID}, IDs(ah.GetAvailableUsersForRole(nOtherRoleID, {nGroupID.ToString}), "UserID"))
        Assert.Equal({nGroupID}, IDs(ah.GetAssignedOrganizationsForRole(nRoleID), "GroupID"))
        Assert.DoesNotContain(nGroupID, IDs(ah.GetAvailableOrganizationsForRole(nRoleID), "GroupID"))
        ' Report Design was the only permission given to Linked, and it carries ID 2. ID 3 stays
        ' available to the role.
        Assert.Equal({2}, IDs(ah.GetAssignedPermissionsForRole(nRoleID), "PermissionID"))
        Assert.Contains(3, IDs(ah.GetAvailablePermissionsForRole(nRoleID), "PermissionID"))
        Assert.Equal({1}, IDs(ah.GetAvailableDatabasesForRole(nRoleID), "DatabaseID"))
        ' Permission 2 holds rights 8 to 13, and seven further rights are listed as available for
        ' it.
        Assert.Equal({8, 9, 10, 11, 12, 13}, IDs(ah.GetAssignedRightsForPermission(2), "RightID"))
        Assert.Equal(7, ah.GetAvailableRightsForPermission(2).Rows.Count)
    End Sub

    ''' <summary>
    ''' Sorts ascending so the results compare with the sorted arrays in the asserts.
    ''' </summary>
    Private Shared Function IDs(ByVal dt As DataTable, ByVal sColumn As String) As Integer()
        Return dt.Rows.Cast(Of DataRow).Select(Function(dr) CInt(dr(sColumn))).OrderBy(Function(n) n).ToArray
    End Function

    <Fact>
    Public Sub TakenOrganizationRoleAndUserNamesAreRefused()
        Dim sMessage As String = ""
        ' Names are compared without regard to case, so DEFAULT collides with the existing
        ' Default. A refused organization returns 0, whereas the refused role and user below
        ' return -1.
        Assert.Equal(0, ah.CreateOrganization("DEFAULT", "", "", sMessage))
        Assert.Contains("already exists", sMessage)
        Dim nGroupID As Integer = ah.CreateOrganization("Second", "", "", sMessage)
        ' A rename onto a taken name fails and leaves the old name in place.
        Assert.False(ah.UpdateOrganization(nGroupID, "Default", "", "", sMessage))
        Assert.Equal("Second", ah.GetOrganizationInfo(nGroupID)("GroupName"))
        ' Cleared so that the next Contains check sees only the role's message.
        sMessage = ""
        Assert.Equal(-1, ah.CreateRole("system admin", "", {}, {}, {}, {"Default"}, sMessage))
        Assert.Contains("already exists", sMessage)
        sMessage = ""
        ' The user name is refused regardless of case, and the organization is left with no users.
        Assert.Equal(-1, ah.CreateUser(nGroupID, "ADMIN", "", "", "", "pw", {"1"}, sReturnedMessage:=sMessage))
        Assert.Contains("already exists", sMessage)
        Assert.Empty(ah.GetOrganizationUsers(nGroupID).Rows)
    End Sub

    <Fact>
    Public Sub RoleOneKeepsItsNameWhileItsLinksChange()
        ' Role 1 keeps its name and description, but its permission links still change: adding
        ' Report Viewing gives it permissions 1 and 3.
        ah.UpdateRole(1, "Renamed", "Other", {}, {"Report Viewing"}, {}, {}, {}, {}, {}, {})
        Assert.Equal("System Admin", ah.GetRoleInfo(1)("RoleName"))
        Assert.Equal({1, 3}, IDs(ah.GetAssignedPermissionsForRole(1), "PermissionID"))
        ' Removing Report Viewing again leaves only permission 1. The name and description are
        ' passed empty because role 1 does not take them anyway.
        ah.UpdateRole(1, "", "", {"Report Viewing"}, {}, {}, {}, {}, {}, {}, {})
        Assert.Equal({1}, IDs(ah.GetAssignedPermissionsForRole(1), "PermissionID"))
    End Sub

    <Fact>
    Public Sub AnOldPasswordThatDoesNotMatchIsRefused()
        Dim sMessage As String = ""
        Dim nUserID As Integer = ah.CreateUser(1, "pwcheck", "", "", "", "right", {"1"}, sReturnedMessage:=sMessage)
        ' This overload finds the user by ID. A wrong old password is refused, and the stored hash
        ' stays that of the original password.
        Assert.False(ah.UpdateUserPassword(nUserID, "wrong", "new", sMessage))
        Assert.Equal("The entered old password does not match the one in the database", sMessage)
        Assert.Equal(braviRen.ahUtility.sGetPasswordHash100("right"), ah.GetUserInfo(nUserID)("Password"))
        ' An unknown user name produces its own message, distinct from the mismatch message above.
        Assert.False(ah.UpdateUserPassword("nobody", "right", "new", sMessage))
        Assert.Equal("This user doesn't exist in the database.", sMessage)
    End Sub

End Class
