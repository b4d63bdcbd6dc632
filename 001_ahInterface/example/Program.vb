''' <summary>
''' Uses ahInterface as a caller would, on the instance folder given as the first argument (by
''' default braviRen's shipped instance, 002_braviRen/instance): creates an organization, a role and
''' a user in it, adds the table Customers of the report source database (connection 1) as an
''' object with two columns, and lists them back.
''' </summary>
Module Program

    ''' <summary>
    ''' Each creation step returns an ID, and any result of 0 or less stops the run at once through
    ''' Failed with the message that call filled in. Reaching the end returns 0.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        ' The default is a relative path, so it resolves against the current working directory.
        Dim sInstance As String = IO.Path.GetFullPath(If(args.Length > 0, args(0), IO.Path.Combine("002_braviRen", "instance")))
        Dim ah As New ahInterface.ahInterface(sInstance)
        Dim sMessage As String = ""

        Dim nGroupID As Integer = ah.CreateOrganization("Sales", "Sales department", "", sMessage)
        If nGroupID <= 0 Then Return Failed(sMessage)
        ' The role is created before the user because CreateUser receives role IDs as strings,
        ' here the new role's ID.
        Dim nRoleID As Integer = ah.CreateRole("Sales analyst", "Runs the sales reports", {"Report Viewing"}, {}, {"1"}, {"Sales"}, sMessage)
        If nRoleID <= 0 Then Return Failed(sMessage)
        ' sReturnedMessage is passed by name so that the optional parameters between it and the
        ' role list keep their defaults.
        Dim nUserID As Integer = ah.CreateUser(nGroupID, "sam", "Sam", "Seller", "sam@example.com", "change-me", {nRoleID.ToString}, sReturnedMessage:=sMessage)
        If nUserID <= 0 Then Return Failed(sMessage)

        ' The returned object ID links each column below to this object through the ObjectID
        ' attribute.
        Dim nObjectID As Integer = ah.InsertObject("Customers", "Customers", "U", "", 1, "", "Customers of the sales department", sMessage)
        If nObjectID <= 0 Then Return Failed(sMessage)
        For Each column As String() In {New String() {"CustomerID", "Integer", "Customer number"}, New String() {"CompanyName", "VarChar", "Company"}}
            ' A fresh XmlDocument is used only to create the element, which is never added to it.
            ' The attributes carry the column's values to InsertColumn.
            Dim col As XmlElement = New XmlDocument().CreateElement("Column")
            col.SetAttribute("ObjectID", nObjectID.ToString)
            col.SetAttribute("ColumnName", column(0))
            col.SetAttribute("DataType", column(1))
            col.SetAttribute("Description", column(2))
            If ah.InsertColumn(col, sMessage) <= 0 Then Return Failed(sMessage)
        Next

        Dim drGroup As DataRow = ah.GetOrganizationInfo(nGroupID)
        Console.WriteLine("Organization {0}: {1} ({2})", drGroup("GroupID"), drGroup("GroupName"), drGroup("Description"))
        For Each drRole As DataRow In ah.GetOrganizationRoles(nGroupID).Rows
            Console.WriteLine("  Role {0}: {1}", drRole("RoleID"), drRole("RoleName"))
        Next
        For Each drUser As DataRow In ah.GetOrganizationUsers(nGroupID).Rows
            Console.Write("  User {0}: {1} ({2} {3}), roles:", drUser("UserID"), drUser("UserName"), drUser("FirstName"), drUser("LastName"))
            ' A user's roles are looked up with both the group ID and the user ID.
            For Each drRole As DataRow In ah.GetAssignedRolesForUser(nGroupID, CInt(drUser("UserID"))).Rows
                Console.Write(" " & drRole("RoleName").ToString)
            Next
            Console.WriteLine()
        Next
        Dim drObject As DataRow = ah.GetObjectDetails(nObjectID)
        Console.WriteLine("Object {0} of database {1}: {2} ({3})", drObject("ObjectID"), drObject("DatabaseID"), drObject("ObjectName"), drObject("Description"))
        For Each drColumn As DataRow In ah.GetObjectColumns(nObjectID).Rows
            Console.WriteLine("  Column {0}: {1} ({2})", drColumn("ColumnID"), drColumn("ColumnName"), drColumn("Description"))
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Writes the message to standard error and returns 1 as the exit code.
    ''' </summary>
    Private Function Failed(ByVal sMessage As String) As Integer
        Console.Error.WriteLine(sMessage)
        Return 1
    End Function

End Module
