''' <summary>
''' Reports (UserReport), folders, schedules and subscriptions, saved ask parameters and the
''' parameters of links between reports. FolderType 1 is a personal folder (UserID), 2 an
''' organization folder (OwnerGroupID) and 3 a global one.
''' </summary>
Partial Public Class ahMetadata

    ''' <summary>
    ''' The version written to reports saved now: the assembly's Major.Minor.Build, as ahUpgradeJAVA
    ''' compares it.
    ''' </summary>
    Private Shared Function CurrentVersion() As String
        Dim v As System.Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Return String.Format("{0}.{1}.{2}", v.Major, v.Minor, v.Build)
    End Function

    Private Shared Function ContainsID(ByVal sList As Object, ByVal nID As Integer) As Boolean
        If IsNothing(sList) OrElse IsDBNull(sList) Then Return False
        Return ToIDList(sList.ToString).Contains(nID)
    End Function

    ''' <summary>
    ''' Reports whose usage list column holds every one of the IDs, as a table of ID and ReportName.
    ''' </summary>
    Private Function GetReportsUsing(ByVal sUsedColumn As String, ByVal ParamArray IDs() As Integer) As DataTable
        Dim dt As DataTable = GetTable("SELECT ur.ID, ur.ReportName, ur.UserID, u.UserName, ur.FolderType, ur.ParentFolderID, ur.Mobile, ur.Dashboard, ur.Broken, ur." & sUsedColumn &
                                       " FROM UserReport ur LEFT JOIN Users u ON u.UserID = ur.UserID ORDER BY ur.ReportName", "Reports")
        For i As Integer = dt.Rows.Count - 1 To 0 Step -1
            For Each nID As Integer In IDs
                If Not ContainsID(dt.Rows(i)(sUsedColumn), nID) Then
                    dt.Rows.RemoveAt(i)
                    Exit For
                End If
            Next
        Next
        dt.Columns.Remove(sUsedColumn)
        Return dt
    End Function

    Public Function GetReportsUsingThisObject(ByVal ObjectID As Integer) As DataTable
        Return GetReportsUsing("UsedObjects", ObjectID)
    End Function

    Public Function GetReportsUsingThisColumn(ByVal ColumnID As Integer) As DataTable
        Return GetReportsUsing("UsedColumns", ColumnID)
    End Function

    Public Function GetReportsUsingThisRelationship(ByVal RelationID As Integer) As DataTable
        Return GetReportsUsing("UsedRelationships", RelationID)
    End Function

    ''' <summary>
    ''' Reports using both objects of an automatic join.
    ''' </summary>
    Public Function GetReportsUsingThisAutomaticJoin(ByVal ObjectID1 As Integer, ByVal ObjectID2 As Integer) As DataTable
        Return GetReportsUsing("UsedObjects", ObjectID1, ObjectID2)
    End Function

    ''' <summary>
    ''' Ad hoc reports with their owner, folder and version, as the report upgrade reads them
    ''' (ReportID, Version, Mobile, Selected = 1, FolderPath to be filled). Dashboards only with
    ''' bIncludeDashboards, and only broken reports with bOnlyBroken.
    ''' </summary>
    Public Function GetAdHocReports(ByVal bIncludeDashboards As Boolean, ByVal bOnlyBroken As Boolean) As DataTable
        Dim dt As DataTable = GetTable("SELECT ur.ID AS ReportID, ur.ReportName, ur.Description, ur.UserID, u.UserName, ur.ParentFolderID, ur.FolderType, ur.OwnerGroupID, " &
                                       "ur.PhysicalName, ur.Version, ur.Mobile, ur.Dashboard, ur.Broken FROM UserReport ur LEFT JOIN Users u ON u.UserID = ur.UserID " &
                                       "WHERE (@Dashboards = 1 OR ur.Dashboard = 0) AND (@OnlyBroken = 0 OR ur.Broken = 1) ORDER BY ur.ID",
                                       "Reports", "Dashboards", bIncludeDashboards, "OnlyBroken", bOnlyBroken)
        dt.Columns.Add("Selected", GetType(Integer)).DefaultValue = 1
        dt.Columns.Add("FolderPath", GetType(String))
        For Each dr As DataRow In dt.Rows
            dr("Selected") = 1
            dr("FolderPath") = ""
            If IsDBNull(dr("Version")) Then dr("Version") = ""
            If IsDBNull(dr("Mobile")) Then dr("Mobile") = 0
        Next
        Return SetKey(dt, "ReportID")
    End Function

    ''' <summary>
    ''' Reports with their owner, organization and folder names, keyed by ReportID: those owned by
    ''' the organization when GroupID is positive, else all.
    ''' </summary>
    Public Function GetReportListInDB(ByVal GroupID As Integer) As DataTable
        Dim dt As DataTable = GetTable("SELECT ur.ID AS ReportID, ur.ReportName, ur.Description, g.GroupName, u.UserName, f.FolderName, ur.OwnerGroupID, ur.PhysicalName, ur.FolderType, ur.UserID " &
                                       "FROM UserReport ur LEFT JOIN Users u ON u.UserID = ur.UserID LEFT JOIN UserGroups g ON g.GroupID = ur.OwnerGroupID " &
                                       "LEFT JOIN Folders f ON f.FolderID = ur.ParentFolderID WHERE (@GroupID <= 0 OR ur.OwnerGroupID = @GroupID)", "Reports", "GroupID", GroupID)
        For Each dr As DataRow In dt.Rows
            If IsDBNull(dr("GroupName")) Then dr("GroupName") = ""
        Next
        Return SetKey(dt, "ReportID")
    End Function

    ''' <summary>
    ''' The report's row of UserReport with the owner's user name; no row for an unknown ID.
    ''' </summary>
    Public Function GetReportInfo(ByVal ReportID As Object) As DataTable
        Return GetTable("SELECT ur.*, u.UserName FROM UserReport ur LEFT JOIN Users u ON u.UserID = ur.UserID WHERE ur.ID = @ID", "UserReport", "ID", ToInt(ReportID))
    End Function

    Public Function GetReportName(ByVal ReportID As String) As String
        Dim o As Object = GetScalar("SELECT ReportName FROM UserReport WHERE ID = @ID", "ID", ToInt(ReportID))
        Return If(IsNothing(o), "", o.ToString)
    End Function

    Public Function GetFolderName(ByVal FolderID As String) As String
        Dim o As Object = GetScalar("SELECT FolderName FROM Folders WHERE FolderID = @ID", "ID", ToInt(FolderID))
        Return If(IsNothing(o), "", o.ToString)
    End Function

    ''' <summary>
    ''' The folders from the top down to FolderID, as ListPairs of FolderID and FolderName. Empty for
    ''' the root (0).
    ''' </summary>
    Public Function GetFolderPath(ByVal FolderID As Integer) As Collection
        Dim colPath As New Collection
        Dim visited As New List(Of Integer)
        While FolderID > 0 AndAlso Not visited.Contains(FolderID)
            visited.Add(FolderID)
            Dim dr As DataRow = GetRow("SELECT FolderID, FolderName, ParentFolderID FROM Folders WHERE FolderID = @ID", "ID", FolderID)
            If IsNothing(dr) Then Exit While
            Dim pair As New ListPair
            pair.ID = CInt(dr("FolderID"))
            pair.Value = dr("FolderName").ToString
            If colPath.Count = 0 Then colPath.Add(pair) Else colPath.Add(pair, Before:=1)
            FolderID = CInt(dr("ParentFolderID"))
        End While
        Return colPath
    End Function

    ''' <summary>
    ''' The folders and reports a user reaches: personal ones of the user, those of the user's
    ''' organization and the global ones. Tables "Folders" and "Reports"; the relation "SubFolders"
    ''' links folders to their subfolders and "FolderReports" folders to their reports.
    ''' </summary>
    Public Function GetAllFoldersAndReportsForUser(ByVal UserID As Integer) As DataSet
        Dim nGroupID As Integer = GetInteger("SELECT GroupID FROM Users WHERE UserID = @UserID", "UserID", UserID)
        Const sVisible As String = "((FolderType = 1 AND UserID = @UserID) OR (FolderType = 2 AND {0} = @GroupID) OR FolderType = 3)"
        Dim ds As New DataSet("FoldersAndReports")
        ds.Tables.Add(SetKey(GetTable("SELECT FolderID, FolderName, ParentFolderID, FolderType, UserID, GroupID FROM Folders WHERE " & String.Format(sVisible, "GroupID") & " ORDER BY FolderName",
                                      "Folders", "UserID", UserID, "GroupID", nGroupID), "FolderID"))
        ds.Tables.Add(SetKey(GetTable("SELECT ID, ReportName, Description, ParentFolderID, FolderType, UserID, OwnerGroupID, Dashboard, Mobile, Broken, ExpirationDate FROM UserReport WHERE " &
                                      String.Format(sVisible, "OwnerGroupID") & " ORDER BY ReportName", "Reports", "UserID", UserID, "GroupID", nGroupID), "ID"))
        ds.Relations.Add("SubFolders", ds.Tables("Folders").Columns("FolderID"), ds.Tables("Folders").Columns("ParentFolderID"), False)
        ds.Relations.Add("FolderReports", ds.Tables("Folders").Columns("FolderID"), ds.Tables("Reports").Columns("ParentFolderID"), False)
        Return ds
    End Function

    Public Function IsMobileReport(ByVal ReportID As Integer) As Boolean
        Return GetInteger("SELECT COUNT(*) FROM UserReport WHERE ID = @ID AND Mobile = 1", "ID", ReportID) > 0
    End Function

    ''' <summary>
    ''' Adds the row of a new report (named "New Report" until UpdateReport names it) and returns
    ''' its ID.
    ''' </summary>
    Public Function InsertReport(ByVal UserID As Integer, ByVal ParentFolderID As Integer, ByVal FolderType As Integer, ByVal OwnerGroupID As Integer, ByVal DatabaseID As String,
                                 ByVal PhysicalName As String, ByVal Dashboard As Integer, ByVal ReportGUID As String, ByVal Mobile As Integer) As Integer
        Return InsertRow("INSERT INTO UserReport (UserID, ModifiedUserID, ParentFolderID, FolderType, OwnerGroupID, ReportName, PhysicalName, DatabaseID, Dashboard, ReportGUID, Mobile, Version, Broken, CreatedDate, ModifiedDate) " &
                         "VALUES (@UserID, @UserID, @ParentFolderID, @FolderType, @GroupID, @ReportName, @PhysicalName, @DatabaseID, @Dashboard, @GUID, @Mobile, @Version, 0, @Now, @Now)", "UserReport", "ID",
                         "UserID", UserID, "ParentFolderID", ParentFolderID, "FolderType", FolderType, "GroupID", OwnerGroupID, "ReportName", ahUtility.C_NewReportName,
                         "PhysicalName", NullIfEmpty(PhysicalName), "DatabaseID", ToInt(DatabaseID), "Dashboard", Dashboard, "GUID", ReportGUID, "Mobile", Mobile,
                         "Version", CurrentVersion(), "Now", Now)
    End Function

    ''' <summary>
    ''' Saves the name, description and usage lists (comma-separated IDs) of a report and stamps the
    ''' current version. bRepaired clears the broken mark. An empty ExpirationDate clears it. Mobile
    ''' 255 keeps the stored value.
    ''' </summary>
    Public Sub UpdateReport(ByVal ReportID As Integer, ByVal ReportName As String, ByVal Description As String, ByVal ModifiedUserID As Integer, ByVal DatabaseID As String,
                            ByVal UsedDatabases As String, ByVal UsedObjects As String, ByVal UsedColumns As String, ByVal UsedRelationships As String,
                            ByVal UsedCascadingFilters As String, ByVal UsedClasses As String, ByVal UsedFormats As String, ByVal bRepaired As Boolean,
                            ByVal ExpirationDate As String, ByVal Mobile As Integer)
        Dim oExpiration As Object = DBNull.Value
        Dim dExpiration As Date
        If Not String.IsNullOrEmpty(ExpirationDate) AndAlso Date.TryParse(ExpirationDate, dExpiration) Then oExpiration = dExpiration
        Execute("UPDATE UserReport SET ReportName = @ReportName, Description = @Description, ModifiedUserID = @ModifiedUserID, DatabaseID = @DatabaseID, " &
                "UsedDatabases = @UsedDatabases, UsedObjects = @UsedObjects, UsedColumns = @UsedColumns, UsedRelationships = @UsedRelationships, " &
                "UsedCascadingFilters = @UsedCascadingFilters, UsedClasses = @UsedClasses, UsedFormats = @UsedFormats, ExpirationDate = @ExpirationDate, " &
                "Version = @Version, ModifiedDate = @Now WHERE ID = @ID",
                "ReportName", ReportName, "Description", Description, "ModifiedUserID", ModifiedUserID, "DatabaseID", ToInt(DatabaseID),
                "UsedDatabases", UsedDatabases, "UsedObjects", UsedObjects, "UsedColumns", UsedColumns, "UsedRelationships", UsedRelationships,
                "UsedCascadingFilters", UsedCascadingFilters, "UsedClasses", UsedClasses, "UsedFormats", UsedFormats, "ExpirationDate", oExpiration,
                "Version", CurrentVersion(), "Now", Now, "ID", ReportID)
        If bRepaired Then Execute("UPDATE UserReport SET Broken = 0, BreakType = 0, BreakReason = 0, BreakMessage = NULL WHERE ID = @ID", "ID", ReportID)
        If Mobile <> 255 Then Execute("UPDATE UserReport SET Mobile = @Mobile WHERE ID = @ID", "Mobile", Mobile, "ID", ReportID)
    End Sub

    ''' <summary>
    ''' Removes a report's row, schedules, saved parameters and session values, and unless
    ''' bKeepDefinition its definition files under PhysicalPath (the instance root when empty),
    ''' moved to BackupPath when one is given.
    ''' </summary>
    Public Sub DeleteReport(ByVal ReportID As Integer, ByVal PhysicalPath As String, ByVal bKeepDefinition As Boolean, ByVal Product As String,
                            ByVal BackupPath As String, ByRef ReturnedMessage As String)
        Execute("DELETE FROM ParameterValues WHERE ParameterID IN (SELECT ParameterID FROM ReportParameters WHERE ReportID = @ID)", "ID", ReportID)
        Execute("DELETE FROM ReportParameters WHERE ReportID = @ID", "ID", ReportID)
        Execute("DELETE FROM ReportSchedules WHERE ReportID = @ID", "ID", ReportID)
        Execute("DELETE FROM ReportSessionParameters WHERE ReportID = @ID", "ID", ReportID)
        Execute("DELETE FROM UserReport WHERE ID = @ID", "ID", ReportID)
        If Not bKeepDefinition Then
            Try
                Dim sName As String = "ahReport" & ReportID.ToString
                Dim fm As New FileManager
                fm.DeleteReports(New String() {sName & ".cyrefen", sName & "_*sub*.cyrefen"}, If(PhysicalPath, ""), Not String.IsNullOrEmpty(BackupPath), 0, BackupPath)
            Catch ex As Exception
                ReturnedMessage = ex.Message
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Marks a report broken: the break type and message are replaced, the reason is added to the
    ''' reasons already recorded.
    ''' </summary>
    Public Sub MarkBrokenReport(ByVal ReportID As Integer, ByVal BreakType As ahUtility.BreakType, ByVal BreakReason As ahUtility.BreakReasonType, ByVal Message As String)
        Dim nReason As Integer = GetInteger("SELECT BreakReason FROM UserReport WHERE ID = @ID", "ID", ReportID) Or CInt(BreakReason)
        Execute("UPDATE UserReport SET Broken = 1, BreakType = @BreakType, BreakReason = @BreakReason, BreakMessage = @Message WHERE ID = @ID",
                "BreakType", CInt(BreakType), "BreakReason", nReason, "Message", NullIfEmpty(Message), "ID", ReportID)
    End Sub

    ''' <summary>
    ''' Repairs a broken report when everything it uses still exists: its definition file under
    ''' PhysicalPath and every object, column and relationship of its usage lists. Then the broken
    ''' mark is cleared and True returned; otherwise Message tells what is missing.
    ''' </summary>
    Public Function RebuildReport(ByVal ReportID As Integer, ByVal PhysicalPath As String, ByRef Message As String) As Boolean
        Dim dt As DataTable = GetReportInfo(ReportID)
        If dt.Rows.Count = 0 Then
            Message = "Report " & ReportID.ToString & " does not exist."
            Return False
        End If
        Dim dr As DataRow = dt.Rows(0)
        Dim sFolder As String = If(ToInt(dr("Mobile")) = 1, FileManager.MOBILE_REPORT_FOLDER, FileManager.REPORT_FOLDER)
        Dim missing As New List(Of String)
        If Not String.IsNullOrEmpty(PhysicalPath) AndAlso Not IO.File.Exists(PhysicalPath.TrimEnd("\"c, "/"c) & sFolder & "ahReport" & ReportID.ToString & ".cyrefen") Then
            missing.Add("the report definition")
        End If
        For Each check As String() In New String()() {New String() {"UsedObjects", "Objects", "ObjectID", "object"},
                                                      New String() {"UsedColumns", "Columns", "ColumnID", "column"},
                                                      New String() {"UsedRelationships", "JoinRelation", "JoinRelationID", "relationship"}}
            For Each nID As Integer In ToIDList(dr(check(0)).ToString)
                If nID > 0 AndAlso GetInteger("SELECT COUNT(*) FROM " & check(1) & " WHERE " & check(2) & " = @ID", "ID", nID) = 0 Then missing.Add(check(3) & " " & nID.ToString)
            Next
        Next
        If missing.Count > 0 Then
            Message = "The report cannot be rebuilt; missing: " & String.Join(", ", missing.ToArray) & "."
            Return False
        End If
        Execute("UPDATE UserReport SET Broken = 0, BreakType = 0, BreakReason = 0, BreakMessage = NULL, Version = @Version WHERE ID = @ID", "Version", CurrentVersion(), "ID", ReportID)
        Return True
    End Function

#Region "Schedules and subscriptions"

    Public Function HasReportSchedule(ByVal ReportID As Integer) As Boolean
        Return GetInteger("SELECT COUNT(*) FROM ReportSchedules WHERE ReportID = @ID", "ID", ReportID) > 0
    End Function

    ''' <summary>
    ''' The schedules of a report, or of every report when ReportID is empty, with report and owner
    ''' names.
    ''' </summary>
    Public Function GetReportSchedulesList(ByVal ReportID As String) As DataTable
        Return GetTable("SELECT rs.ReportScheduleID, rs.ReportID, rs.UserID, rs.ModifiedUserID, rs.TaskName, rs.TaskID, rs.Server, rs.Method, rs.OutputFormat, rs.Archive, " &
                        "rs.Subscribed, rs.Broken, rs.AttachmentFilename, ur.ReportName, ur.PhysicalName, ur.FolderType, u.UserName, u.Email " &
                        "FROM ReportSchedules rs LEFT JOIN UserReport ur ON ur.ID = rs.ReportID LEFT JOIN Users u ON u.UserID = rs.UserID " &
                        "WHERE (@All = 1 OR rs.ReportID = @ReportID) ORDER BY rs.ReportScheduleID", "ReportSchedules",
                        "All", String.IsNullOrEmpty(ReportID), "ReportID", ToInt(ReportID))
    End Function

    Public Sub UpdateReportSchedule(ByVal ReportScheduleID As Object, ByVal TaskName As String, ByVal TaskID As String, ByVal OutputFormat As Object,
                                    ByVal Archive As Object, ByVal ModifiedUserID As Object, ByVal Broken As Object)
        Execute("UPDATE ReportSchedules SET TaskName = @TaskName, TaskID = @TaskID, OutputFormat = @OutputFormat, Archive = @Archive, ModifiedUserID = @ModifiedUserID, Broken = @Broken " &
                "WHERE ReportScheduleID = @ID", "TaskName", TaskName, "TaskID", TaskID, "OutputFormat", ToInt(OutputFormat), "Archive", ToInt(Archive),
                "ModifiedUserID", If(IsDBNull(ModifiedUserID) OrElse IsNothing(ModifiedUserID), DBNull.Value, CObj(ToInt(ModifiedUserID))), "Broken", ToInt(Broken), "ID", ToInt(ReportScheduleID))
    End Sub

    ''' <summary>
    ''' Marks every schedule of the report broken (its parameters no longer match the report).
    ''' </summary>
    Public Sub BreakSchedule(ByVal ReportID As Integer, ByVal TaskName As String)
        Execute("UPDATE ReportSchedules SET Broken = 1 WHERE ReportID = @ID AND (@All = 1 OR TaskName = @TaskName)",
                "ID", ReportID, "All", String.IsNullOrEmpty(TaskName), "TaskName", If(TaskName, ""))
    End Sub

    ''' <summary>
    ''' The user's subscription to a report (its schedule row with the user's e-mail), or Nothing.
    ''' </summary>
    Public Function GetSubscriptionInfo(ByVal UserName As String, ByVal ReportID As String) As DataRow
        Return GetRow("SELECT rs.*, u.UserName, u.Email, ur.ReportName, ur.PhysicalName, ur.FolderType FROM ReportSchedules rs INNER JOIN Users u ON u.UserID = rs.UserID " &
                      "LEFT JOIN UserReport ur ON ur.ID = rs.ReportID WHERE UPPER(u.UserName) = UPPER(@UserName) AND rs.ReportID = @ReportID AND rs.Subscribed = 1",
                      "UserName", UserName, "ReportID", ToInt(ReportID))
    End Function

    ''' <summary>
    ''' Subscriptions to a report rely on its session parameters; when some were removed
    ''' (alRemoved not empty) they are marked broken.
    ''' </summary>
    Public Sub VerifySubscriptions(ByVal ReportID As Integer, ByVal alRemoved As ArrayList)
        If IsNothing(alRemoved) OrElse alRemoved.Count = 0 Then Return
        Execute("UPDATE ReportSchedules SET Broken = 1 WHERE ReportID = @ID AND Subscribed = 1", "ID", ReportID)
    End Sub

    Public Function GetOutputformat(ByVal ReportScheduleID As Integer) As Integer
        Return GetInteger("SELECT OutputFormat FROM ReportSchedules WHERE ReportScheduleID = @ID", "ID", ReportScheduleID)
    End Function

#End Region

#Region "Report parameters and links"

    ''' <summary>
    ''' The saved ask parameters of a report as ngParameter objects with their column (when it still
    ''' exists), operator and saved values. ParameterID "-1" takes all of them. bStandardPromptOnly
    ''' keeps ParamType 0 only; bSkipBroken leaves out parameters whose column is gone.
    ''' </summary>
    Public Function GetReportParameters(ByVal ReportID As String, ByVal ParameterID As String, ByVal bStandardPromptOnly As Boolean, ByVal bSkipBroken As Boolean) As ArrayList
        Dim alParams As New ArrayList
        Dim dt As DataTable = GetTable("SELECT ParameterID, ColumnID, Operator, ParamType, ParamName, ParameterName, ParamDisplayName FROM ReportParameters " &
                                       "WHERE ReportID = @ReportID AND (@ParameterID < 0 OR ParameterID = @ParameterID) AND (@StandardOnly = 0 OR ParamType = 0) ORDER BY ParameterID",
                                       "ReportParameters", "ReportID", ToInt(ReportID), "ParameterID", ToInt(ParameterID, -1), "StandardOnly", bStandardPromptOnly)
        Dim operators As New ahOperators
        For Each dr As DataRow In dt.Rows
            Dim param As New ngParameter
            param.ID = CInt(dr("ParameterID"))
            param.ParamName = dr("ParamName").ToString
            param.Caption = dr("ParamDisplayName").ToString
            Dim nColumnID As Integer = ToInt(dr("ColumnID"))
            If nColumnID > 0 AndAlso GetInteger("SELECT COUNT(*) FROM Columns WHERE ColumnID = @ID", "ID", nColumnID) > 0 Then
                param.Column = GetColumnDetailsWithObject(nColumnID)
            Else
                If bSkipBroken Then Continue For
                param.Column = New AHDataSourceColumn
                param.Column.ColumnID = nColumnID
                param.Broken = True
            End If
            If Not IsDBNull(dr("Operator")) Then param.Operator = operators(dr("Operator").ToString)
            For Each drValue As DataRow In GetTable("SELECT ParamValue FROM ParameterValues WHERE ParameterID = @ID ORDER BY ParameterValueID", "Values", "ID", param.ID).Rows
                Dim pv As New ngParamValue
                pv.Value = drValue("ParamValue").ToString
                param.Values.Add(pv)
            Next
            alParams.Add(param)
        Next
        Return alParams
    End Function

    Public Sub RemoveReportParameter(ByVal ParameterID As Integer)
        Execute("DELETE FROM ParameterValues WHERE ParameterID = @ID", "ID", ParameterID)
        Execute("DELETE FROM ReportParameters WHERE ParameterID = @ID", "ID", ParameterID)
    End Sub

    ''' <summary>
    ''' The parameters a linked column passes to its report: ParameterName, ParameterSourceType and
    ''' ParameterSource.
    ''' </summary>
    Public Function GetLinkInfo(ByVal ColumnID As Integer) As DataTable
        Return GetTable("SELECT LinkParameterID, ColumnID, ParameterName, ParamDisplayName, ParameterSourceType, ParameterSource FROM LinkParameters WHERE ColumnID = @ID ORDER BY LinkParameterID",
                        "LinkParameters", "ID", ColumnID)
    End Function

    ''' <summary>
    ''' The link parameters of every column that links to the report named ("ahReport" and its ID).
    ''' </summary>
    Public Function GetLinkedParameters(ByVal ReportName As String) As DataTable
        Dim nReportID As Integer = ToInt(ReportName.Replace("ahReport", ""))
        Return GetTable("SELECT lp.LinkParameterID, lp.ColumnID, lp.ParameterName, lp.ParamDisplayName, lp.ParameterSourceType, lp.ParameterSource FROM LinkParameters lp " &
                        "INNER JOIN Columns c ON c.ColumnID = lp.ColumnID WHERE c.LinkRptID = @ReportID ORDER BY lp.LinkParameterID", "LinkParameters", "ReportID", nReportID)
    End Function

    Public Sub UpdateLinkParameter(ByVal LinkParameterID As Integer, ByVal ParameterName As String)
        Execute("UPDATE LinkParameters SET ParameterName = @Name WHERE LinkParameterID = @ID", "Name", ParameterName, "ID", LinkParameterID)
    End Sub

#End Region

End Class
