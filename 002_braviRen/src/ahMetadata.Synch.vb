Imports System.IO
Imports System.Xml

''' <summary>
''' Synchronization packages: the definition of one metadata element (its row, child rows and the
''' elements it depends on) written as XML in the source instance, and applied in the destination
''' instance, where IDs are matched by name and references translated.
''' </summary>
Partial Public Class ahMetadata

    ''' <summary>
    ''' How an element type is stored: its table, key, name column (used to find the same element
    ''' in the destination), references to other element types, and child tables.
    ''' </summary>
    Private Class SynchType
        ''' <summary>
        ''' Name of the table that holds rows of this element type; GetElementDefinitionForSynch
        ''' reads the source row from it and WriteValues writes the destination row into it.
        ''' </summary>
        Public Table As String
        ''' <summary>
        ''' Key column; a package element's ElementID is the source value of this column.
        ''' </summary>
        Public Key As String
        ''' <summary>
        ''' Column compared case-insensitively by FindExisting to find the same element in the
        ''' destination; empty means matching uses only the reference columns.
        ''' </summary>
        Public NameColumn As String
        ''' <summary>
        ''' Each entry is {column, element type}, or {column, "Column"} for a column reference; a
        ''' reference is translated to the referenced element's destination ID before the row is
        ''' written.
        ''' </summary>
        Public References As String()()
        ''' <summary>
        ''' Each entry is {child table, child key, column holding the parent's ID, then any
        ''' column-reference columns}; child rows are rewritten as a whole when the parent is
        ''' written.
        ''' </summary>
        Public Children As String()()
        Public Sub New(ByVal sTable As String, ByVal sKey As String, ByVal sName As String, ByVal refs As String()(), Optional ByVal children As String()() = Nothing)
            Table = sTable : Key = sKey : NameColumn = sName : References = refs
            ' A missing children list becomes an empty array so the loops over Children need no
            ' null check.
            Me.Children = If(children, New String()() {})
        End Sub
    End Class

    ''' <summary>
    ''' Children: table, key, column holding the parent's ID, and column references written as
    ''' object ID and column name so they can be matched in the destination.
    ''' </summary>
    Private Shared ReadOnly SynchTypes As New Dictionary(Of String, SynchType)(StringComparer.OrdinalIgnoreCase) From {
        {ahSynchElementEnum.DATABASECONNECTION, New SynchType("SourceDatabase", "DatabaseID", "Description", {})},
        {ahSynchElementEnum.ORGANIZATIONS, New SynchType("UserGroups", "GroupID", "GroupName", {})},
        {ahSynchElementEnum.ROLES, New SynchType("Role", "RoleID", "RoleName", {})},
        {ahSynchElementEnum.PERMISSIONS, New SynchType("Permissions", "PermissionID", "Permission", {})},
        {ahSynchElementEnum.SESSIONPARAMETERS, New SynchType("SessionParameters", "SessionParameterID", "ParameterName", {})},
        {ahSynchElementEnum.PRESENTATIONSTYLES, New SynchType("Classes", "ClassID", "FriendlyName", {})},
        {ahSynchElementEnum.DATAFORMATS, New SynchType("DataFormats", "FormatID", "FormatName", {})},
        {ahSynchElementEnum.USERS, New SynchType("Users", "UserID", "UserName", {New String() {"GroupID", ahSynchElementEnum.ORGANIZATIONS}})},
        {ahSynchElementEnum.USERPROFILE, New SynchType("UserProfile", "UserProfileID", "PropertyName", {New String() {"UserID", ahSynchElementEnum.USERS}})},
        {ahSynchElementEnum.ORGANIZATIONSESSIONPARAMETER, New SynchType("UserGroupSessions", "UserGroupSessionID", "", {New String() {"GroupID", ahSynchElementEnum.ORGANIZATIONS}, New String() {"SessionParameterID", ahSynchElementEnum.SESSIONPARAMETERS}})},
        {ahSynchElementEnum.CATEGORIES, New SynchType("Categories", "CategoryID", "CategoryName", {New String() {"DatabaseID", ahSynchElementEnum.DATABASECONNECTION}})},
        {ahSynchElementEnum.OBJECTS, New SynchType("Objects", "ObjectID", "ObjectName", {New String() {"DatabaseID", ahSynchElementEnum.DATABASECONNECTION}},
                                                   {New String() {"Columns", "ColumnID", "ObjectID"}})},
        {ahSynchElementEnum.OBJECTPARAMETERS, New SynchType("ObjectParameters", "ObjectParameterID", "ParamName", {New String() {"ObjectID", ahSynchElementEnum.OBJECTS}, New String() {"ColumnID", "Column"}})},
        {ahSynchElementEnum.RELATIONSHIPS, New SynchType("JoinRelation", "JoinRelationID", "RelationName", {New String() {"DatabaseID", ahSynchElementEnum.DATABASECONNECTION},
                                                   New String() {"ObjectID1", ahSynchElementEnum.OBJECTS}, New String() {"ObjectID2", ahSynchElementEnum.OBJECTS}},
                                                   {New String() {"JoinRelationDetails", "JoinRelationDetailsID", "JoinRelationID", "ColumnID1", "ColumnID2"}})},
        {ahSynchElementEnum.CASCADINGFILTERS, New SynchType("CascadingFilters", "FilterID", "FilterName", {New String() {"DatabaseID", ahSynchElementEnum.DATABASECONNECTION},
                                                   New String() {"ObjectID", ahSynchElementEnum.OBJECTS}, New String() {"ColumnID", "Column"}, New String() {"JoinRelationID", ahSynchElementEnum.RELATIONSHIPS}},
                                                   {New String() {"CascadingFilterDetails", "FilterDetailID", "FilterID", "FilterColumnID", "DisplayColumnID", "ValueColumnID"}})},
        {ahSynchElementEnum.COLUMNLINKS, New SynchType("LinkParameters", "LinkParameterID", "ParameterName", {New String() {"ColumnID", "Column"}})},
        {ahSynchElementEnum.FOLDERS, New SynchType("Folders", "FolderID", "FolderName", {New String() {"ParentFolderID", ahSynchElementEnum.FOLDERS}, New String() {"UserID", ahSynchElementEnum.USERS},
                                                   New String() {"GroupID", ahSynchElementEnum.ORGANIZATIONS}})},
        {ahSynchElementEnum.REPORTS, New SynchType("UserReport", "ID", "ReportName", {New String() {"ParentFolderID", ahSynchElementEnum.FOLDERS}, New String() {"UserID", ahSynchElementEnum.USERS},
                                                   New String() {"OwnerGroupID", ahSynchElementEnum.ORGANIZATIONS}})},
        {ahSynchElementEnum.REPORTSCHEDULES, New SynchType("ReportSchedules", "ReportScheduleID", "TaskName", {New String() {"ReportID", ahSynchElementEnum.REPORTS}, New String() {"UserID", ahSynchElementEnum.USERS}})}
    }

    ''' <summary>
    ''' SynchTypes compares keys case-insensitively, so the element name may differ in case from the
    ''' enum value.
    ''' </summary>
    Private Shared Function GetSynchType(ByVal sElement As String) As SynchType
        ' An element type without an entry cannot be described or applied, so it fails with an
        ' ArgumentException rather than a missing-key error.
        If Not SynchTypes.ContainsKey(sElement) Then Throw New ArgumentException("Unknown synchronization element " & sElement & ".")
        Return SynchTypes(sElement)
    End Function

    ''' <summary>
    ''' Copies every non-null column of the row into an attribute of the same name; columns that are
    ''' null are left out, so on applying they are absent from the values and WriteValues does not
    ''' write them.
    ''' </summary>
    Private Shared Sub WriteRow(ByVal ele As XmlElement, ByVal dr As DataRow)
        For Each col As DataColumn In dr.Table.Columns
            If IsDBNull(dr(col)) Then Continue For
            ' Dates use the sortable "s" form (e.g. 2020-01-31T14:05:00), which WriteValues parses
            ' back with the invariant culture.
            If TypeOf dr(col) Is Date Then
                ele.SetAttribute(col.ColumnName, CDate(dr(col)).ToString("s"))
            Else
                ' Other values are written in the invariant culture so decimals and numbers read
                ' the same in any destination locale.
                ele.SetAttribute(col.ColumnName, Convert.ToString(dr(col), Globalization.CultureInfo.InvariantCulture))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes a column reference as the column's object and name, e.g. ColumnID1.ObjectID and
    ''' ColumnID1.Name.
    ''' </summary>
    Private Sub WriteColumnReference(ByVal ele As XmlElement, ByVal sField As String, ByVal Dependencies As XmlElement)
        ' A missing attribute or a non-positive ID means no column is referenced, so nothing is
        ' added.
        Dim nColumnID As Integer = ToInt(ele.GetAttribute(sField))
        If nColumnID <= 0 Then Return
        ' Column IDs differ between instances, so the reference is carried as owning object plus
        ' column name and resolved by name in the destination.
        Dim dr As DataRow = GetRow("SELECT ObjectID, ColumnName FROM Columns WHERE ColumnID = @ID", "ID", nColumnID)
        If IsNothing(dr) Then Return
        ele.SetAttribute(sField & ".ObjectID", dr("ObjectID").ToString)
        ele.SetAttribute(sField & ".Name", dr("ColumnName").ToString)
        ' The owning object becomes a dependency so it exists in the destination before
        ' TranslateRow looks the column up in it.
        AddDependency(Dependencies, ahSynchElementEnum.OBJECTS, CInt(dr("ObjectID")))
    End Sub

    Private Shared Sub AddDependency(ByVal Dependencies As XmlElement, ByVal sType As String, ByVal nID As Integer)
        ' Zero or negative IDs mean the reference is unset, so no dependency is recorded.
        If nID <= 0 Then Return
        ' Each type and ID pair is listed once, however many columns or child rows refer to it.
        If Not IsNothing(Dependencies.SelectSingleNode("Dependency[@Type='" & sType & "' and @ID='" & nID.ToString & "']")) Then Return
        Dim eleDependency As XmlElement = Dependencies.OwnerDocument.CreateElement("Dependency")
        eleDependency.SetAttribute("Type", sType)
        eleDependency.SetAttribute("ID", nID.ToString)
        Dependencies.AppendChild(eleDependency)
    End Sub

    ''' <summary>
    ''' The definition of one element: &lt;Type ElementID="id"&gt; with its row as its attributes
    ''' (the names the package's results show), child rows as Child elements, the elements it refers to under
    ''' Dependencies, and for a report its definition file. Nothing when the element does not
    ''' exist.
    ''' </summary>
    Public Function GetElementDefinitionForSynch(ByVal sElement As String, ByVal ElementID As Integer, ByVal xmlDoc As XmlDocument) As XmlElement
        ' Unknown element types throw here; the table and key come only from the fixed SynchTypes
        ' map.
        Dim st As SynchType = GetSynchType(sElement)
        Dim dr As DataRow = GetRow("SELECT * FROM " & st.Table & " WHERE " & st.Key & " = @ID", "ID", ElementID)
        ' A missing source row yields Nothing instead of an empty element.
        If IsNothing(dr) Then Return Nothing
        Dim ele As XmlElement = xmlDoc.CreateElement(sElement)
        ' ElementID keeps the source ID; SynchronizeElement and the failure handler find the
        ' element by it.
        ele.SetAttribute("ElementID", ElementID.ToString)
        WriteRow(ele, dr)
        Dim eleDependencies As XmlElement = xmlDoc.CreateElement("Dependencies")
        For Each ref As String() In st.References
            ' Column references become ".ObjectID"/".Name" attribute pairs plus an object
            ' dependency; other references become a dependency on their element type.
            If ref(1) = "Column" Then
                WriteColumnReference(ele, ref(0), eleDependencies)
            ElseIf Not (ref(1) = sElement AndAlso ToInt(dr(ref(0))) = ElementID) Then
                AddDependency(eleDependencies, ref(1), ToInt(dr(ref(0))))
            End If
        Next
        For Each child As String() In st.Children
            ' Children are selected by the parent column and ordered by their key, so the same
            ' element always gives the same sequence of Child elements.
            For Each drChild As DataRow In GetTable("SELECT * FROM " & child(0) & " WHERE " & child(2) & " = @ID ORDER BY " & child(1), "Children", "ID", ElementID).Rows
                Dim eleChild As XmlElement = xmlDoc.CreateElement("Child")
                ' The Table attribute tells the destination which Children entry describes this
                ' row; it is removed again before the row is written.
                eleChild.SetAttribute("Table", child(0))
                WriteRow(eleChild, drChild)
                ' Entries from index 3 on are the child's column-reference columns; e.g.
                ' JoinRelationDetails rewrites ColumnID1 and ColumnID2.
                For i As Integer = 3 To child.Length - 1
                    WriteColumnReference(eleChild, child(i), eleDependencies)
                Next
                ele.AppendChild(eleChild)
            Next
        Next
        If sElement = ahSynchElementEnum.REPORTS Then
            ' The report's Mobile flag selects which report folder holds its definition file, the
            ' same choice the destination makes when writing it.
            Dim sFolder As String = If(ToInt(dr("Mobile")) = 1, FileManager.MOBILE_REPORT_FOLDER, FileManager.REPORT_FOLDER)
            ' Trailing slashes are trimmed from the instance path before the folder is appended;
            ' e.g. report 42 reads ahReport42.cyrefen in that folder.
            Dim sFile As String = ahUtility.GetInstancePhysicalPath().TrimEnd("\"c, "/"c) & sFolder & "ahReport" & ElementID.ToString & ".cyrefen"
            ' A report without a definition file is still sent; the destination then keeps or
            ' lacks its file unchanged.
            If File.Exists(sFile) Then
                Dim eleDefinition As XmlElement = xmlDoc.CreateElement("Definition")
                ' The file text goes into a CDATA section so its markup survives as text; the
                ' destination reads it back through InnerText.
                eleDefinition.AppendChild(xmlDoc.CreateCDataSection(File.ReadAllText(sFile)))
                ele.AppendChild(eleDefinition)
            End If
        End If
        ' Dependencies are appended after the row, children and definition, once every column
        ' reference has added its object.
        ele.AppendChild(eleDependencies)
        Return ele
    End Function

    ''' <summary>
    ''' Applies one element of a package, its dependencies first. An element already present in the
    ''' destination (same name, or for rows without a name the same references) is updated only
    ''' when the task's OverwriteExisting option is True; otherwise it is only mapped. The
    ''' destination ID is noted on the element (DestinationID) for the elements that refer to it,
    ''' and what was done as Action (Insert, Update, None) and Result (Success, or Failure with
    ''' ErrorMessage) for the package's results.
    ''' </summary>
    Public Sub SynchronizeElementWithDependencies(ByVal sElement As String, ByVal ElementID As String, ByVal xmlPackage As XmlDocument)
        Try
            ' Dependencies are applied recursively before the element; False makes the task's
            ' OverwriteExisting option, not the dependency option, apply to this element.
            SynchronizeElement(sElement, ToInt(ElementID), xmlPackage, False)
        Catch ex As Exception
            ' Only the element that was asked for is marked as failed, found by its task type and
            ' source ID; the exception is then rethrown for the caller.
            Dim ele As XmlElement = CType(xmlPackage.SelectSingleNode("SynchronizationPackage/Tasks/Task[@Type='" & sElement & "']/" & sElement & "[@ElementID='" & ToInt(ElementID).ToString & "']"), XmlElement)
            If Not IsNothing(ele) Then
                ele.SetAttribute("Result", "Failure")
                ele.SetAttribute("ErrorMessage", ex.Message)
            End If
            Throw
        End Try
    End Sub

    Private Function SynchronizeElement(ByVal sElement As String, ByVal nElementID As Integer, ByVal xmlPackage As XmlDocument, ByVal bDependency As Boolean) As Integer
        ' The database and organization the run names (DestinationAttributeValue) stand for the
        ' package's own; the package's element is applied only when the run asks for a new one (0).
        Dim nNamed As Integer = NamedDestination(sElement, xmlPackage)
        ' A database or organization named by the run replaces every package reference to that
        ' type, so that element is never inserted or matched.
        If nNamed > 0 Then Return nNamed
        Dim st As SynchType = GetSynchType(sElement)
        Dim eleTask As XmlElement = CType(xmlPackage.SelectSingleNode("SynchronizationPackage/Tasks/Task[@Type='" & sElement & "']"), XmlElement)
        ' An element the package does not carry keeps its source ID only when that ID exists in
        ' the destination, otherwise its references become 0.
        If IsNothing(eleTask) Then Return DestinationFallback(sElement, nElementID, xmlPackage)
        Dim ele As XmlElement = CType(eleTask.SelectSingleNode(sElement & "[@ElementID='" & nElementID.ToString & "']"), XmlElement)
        If IsNothing(ele) Then Return DestinationFallback(sElement, nElementID, xmlPackage)
        ' An element already applied in this run returns its recorded destination ID, so each
        ' element is written once however many others refer to it.
        If Not String.IsNullOrEmpty(ele.GetAttribute("DestinationID")) Then Return ToInt(ele.GetAttribute("DestinationID"))
        ele.SetAttribute("DestinationID", "0")

        For Each eleDependency As XmlElement In ele.SelectNodes("Dependencies/Dependency")
            ' A dependency on the element itself is skipped, matching the self-reference rule used
            ' when the package was written.
            If eleDependency.GetAttribute("Type") = sElement AndAlso ToInt(eleDependency.GetAttribute("ID")) = nElementID Then Continue For
            SynchronizeElement(eleDependency.GetAttribute("Type"), ToInt(eleDependency.GetAttribute("ID")), xmlPackage, True)
        Next

        ' References are translated to destination IDs before matching, so FindExisting compares
        ' against the destination's own IDs.
        Dim values As Dictionary(Of String, Object) = TranslateRow(ele, st.References, xmlPackage)
        Dim eleOptions As XmlElement = CType(eleTask.SelectSingleNode("SynchronizationOptions"), XmlElement)
        ' Options come from the task of this element's own type; an element pulled in as a
        ' dependency follows OverwriteExistingDependencies, the requested one OverwriteExisting.
        Dim sOverwrite As String = If(bDependency, "OverwriteExistingDependencies", "OverwriteExisting")
        ' Overwrite is on only when the options element exists and the attribute reads "True" in
        ' any case.
        Dim bOverwrite As Boolean = Not IsNothing(eleOptions) AndAlso String.Equals(eleOptions.GetAttribute(sOverwrite), "True", StringComparison.OrdinalIgnoreCase)

        Dim nDestinationID As Integer = FindExisting(st, values)
        If nDestinationID > 0 Then
            If bOverwrite Then WriteValues(st, values, nDestinationID)
            ele.SetAttribute("Action", If(bOverwrite, "Update", "None"))
        ElseIf st.Table = "SourceDatabase" Then
            nDestinationID = ToInt(ele.GetAttribute("DatabaseID"))
            values("DatabaseID") = nDestinationID
            WriteValues(st, values, 0)
            ele.SetAttribute("Action", "Insert")
        Else
            nDestinationID = WriteValues(st, values, 0)
            ' A newly inserted row always gets its children and report file, whatever the
            ' overwrite option says.
            bOverwrite = True
            ele.SetAttribute("Action", "Insert")
        End If
        ele.SetAttribute("DestinationID", nDestinationID.ToString)

        If bOverwrite Then
            ' Children of the destination element are deleted first and re-inserted from the
            ' package, so afterwards they match the package exactly.
            For Each child As String() In st.Children
                Execute("DELETE FROM " & child(0) & " WHERE " & child(2) & " = @ID", "ID", nDestinationID)
            Next
            For Each eleChild As XmlElement In ele.SelectNodes("Child")
                Dim child As String() = Array.Find(st.Children, Function(c) c(0) = eleChild.GetAttribute("Table"))
                Dim refs As New List(Of String())
                For i As Integer = 3 To child.Length - 1
                    ' Each column-reference column of the child is resolved like a "Column"
                    ' reference of a top-level element.
                    refs.Add(New String() {child(i), "Column"})
                Next
                Dim childValues As Dictionary(Of String, Object) = TranslateRow(eleChild, refs.ToArray, xmlPackage)
                childValues.Remove("Table")
                ' The child is tied to the parent's destination ID; its own key is dropped by
                ' WriteValues, so the destination assigns a new one.
                childValues(child(2)) = nDestinationID
                WriteValues(New SynchType(child(0), child(1), "", {}), childValues, 0)
            Next
            If sElement = ahSynchElementEnum.REPORTS AndAlso Not IsNothing(ele.SelectSingleNode("Definition")) Then
                Dim sFolder As String = If(ToInt(ele.GetAttribute("Mobile")) = 1, FileManager.MOBILE_REPORT_FOLDER, FileManager.REPORT_FOLDER)
                Dim sPath As String = ahUtility.GetInstancePhysicalPath().TrimEnd("\"c, "/"c) & sFolder
                ' The report folder is created if missing, so the file write does not fail on a
                ' fresh instance.
                Directory.CreateDirectory(sPath)
                ' The definition file is named after the destination ID, which can differ from the
                ' ID it had in the source.
                File.WriteAllText(sPath & "ahReport" & nDestinationID.ToString & ".cyrefen", ele.SelectSingleNode("Definition").InnerText)
            End If
        End If
        ' Success is set only after the row, children and file are written; an exception before
        ' this leaves the element without a Result.
        ele.SetAttribute("Result", "Success")
        Return nDestinationID
    End Function

    ''' <summary>
    ''' An element the package does not carry keeps its ID when the destination has it.
    ''' </summary>
    Private Function DestinationFallback(ByVal sElement As String, ByVal nElementID As Integer, ByVal xmlPackage As XmlDocument) As Integer
        Dim st As SynchType = GetSynchType(sElement)
        ' Only the key is checked, with no name comparison; any count above zero keeps the ID
        ' unchanged.
        If GetInteger("SELECT COUNT(*) FROM " & st.Table & " WHERE " & st.Key & " = @ID", "ID", nElementID) > 0 Then Return nElementID
        Return 0
    End Function

    Private Shared Function NamedDestination(ByVal sElement As String, ByVal xmlPackage As XmlDocument) As Integer
        Dim eleValues As XmlElement = CType(xmlPackage.SelectSingleNode("SynchronizationPackage/DestinationAttributeValue"), XmlElement)
        If IsNothing(eleValues) Then Return 0
        ' Only the database and organization types can be named by the run; every other type
        ' returns 0 and is applied from the package.
        If sElement = ahSynchElementEnum.DATABASECONNECTION Then Return ToInt(eleValues.GetAttribute("DatabaseID"))
        If sElement = ahSynchElementEnum.ORGANIZATIONS Then Return ToInt(eleValues.GetAttribute("GroupID"))
        Return 0
    End Function

    Private Function TranslateRow(ByVal eleData As XmlElement, ByVal refs As String()(), ByVal xmlPackage As XmlDocument) As Dictionary(Of String, Object)
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each a As XmlAttribute In eleData.Attributes
            ' Attributes with a dot are the column-reference helpers (e.g. ColumnID1.Name), not
            ' columns; other extras such as ElementID or Action are later dropped by WriteValues
            ' because they match no column.
            If Not a.Name.Contains(".") Then values(a.Name) = a.Value
        Next
        For Each ref As String() In refs
            ' A reference that was null in the source has no attribute, so it stays absent and is
            ' not written.
            If Not values.ContainsKey(ref(0)) Then Continue For
            If ref(1) = "Column" Then
                ' The owning object is applied first, then the column is looked up in it by
                ' case-insensitive name.
                Dim nObjectID As Integer = SynchronizeElement(ahSynchElementEnum.OBJECTS, ToInt(eleData.GetAttribute(ref(0) & ".ObjectID")), xmlPackage, True)
                values(ref(0)) = GetInteger("SELECT ColumnID FROM Columns WHERE ObjectID = @ObjectID AND UPPER(ColumnName) = UPPER(@Name)",
                                            "ObjectID", nObjectID, "Name", eleData.GetAttribute(ref(0) & ".Name"))
            ElseIf ToInt(values(ref(0))) > 0 Then
                values(ref(0)) = SynchronizeElement(ref(1), ToInt(values(ref(0))), xmlPackage, True)
            End If
        Next
        Return values
    End Function

    Private Function FindExisting(ByVal st As SynchType, ByVal values As Dictionary(Of String, Object)) As Integer
        ' "WHERE 1 = 1" lets every condition be appended with AND, including when there is no name
        ' column.
        Dim sSQL As String = "SELECT " & st.Key & " FROM " & st.Table & " WHERE 1 = 1"
        Dim args As New List(Of Object)
        If Not String.IsNullOrEmpty(st.NameColumn) Then
            sSQL &= " AND UPPER(" & st.NameColumn & ") = UPPER(@Name)"
            ' A missing name value is compared as an empty string.
            args.AddRange(New Object() {"Name", If(values.ContainsKey(st.NameColumn), values(st.NameColumn), "")})
        End If
        ' Reference columns take part in matching; e.g. a category "Sales" with DatabaseID 3
        ' builds "... AND UPPER(CategoryName) = UPPER(@Name) AND DatabaseID = @DatabaseID", so a
        ' same-named category of another database is not matched.
        For Each ref As String() In st.References
            If values.ContainsKey(ref(0)) Then
                sSQL &= " AND " & ref(0) & " = @" & ref(0)
                args.AddRange(New Object() {ref(0), ToInt(values(ref(0)))})
            End If
        Next
        Return GetInteger(sSQL, args.ToArray)
    End Function

    ''' <summary>
    ''' Inserts (nID 0, returning the new ID) or updates the row; the key column itself is never
    ''' written except for tables without an identity (SourceDatabase).
    ''' </summary>
    Private Function WriteValues(ByVal st As SynchType, ByVal values As Dictionary(Of String, Object), ByVal nID As Integer) As Integer
        ' "WHERE 1 = 0" returns no rows but the table's columns, which decide which values are
        ' written and how each is converted.
        Dim dtColumns As DataTable = GetTable("SELECT * FROM " & st.Table & " WHERE 1 = 0", "Schema")
        Dim names As New List(Of String)
        Dim args As New List(Of Object)
        For Each kv As KeyValuePair(Of String, Object) In values
            If Not dtColumns.Columns.Contains(kv.Key) Then Continue For
            ' The key is left out so the destination assigns it; SourceDatabase is the exception
            ' because it has no identity.
            If String.Equals(kv.Key, st.Key, StringComparison.OrdinalIgnoreCase) AndAlso st.Table <> "SourceDatabase" Then Continue For
            Dim col As DataColumn = dtColumns.Columns(kv.Key)
            names.Add(col.ColumnName)
            ' Parameters are named V1, V2, ... in the order their columns are added, so names and
            ' markers stay aligned.
            args.Add("V" & names.Count.ToString)
            If col.DataType Is GetType(Date) Then
                Dim d As Date
                ' Dates written in the "s" form parse back here; text that does not parse is
                ' stored as null.
                args.Add(If(Date.TryParse(kv.Value.ToString, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d), CObj(d), DBNull.Value))
            ElseIf col.DataType Is GetType(String) Then
                args.Add(kv.Value.ToString)
            Else
                ' Columns that are neither dates nor strings are converted with ToInt.
                args.Add(ToInt(kv.Value))
            End If
        Next
        If nID > 0 Then
            Dim sets As New List(Of String)
            ' E.g. names {CategoryName, DatabaseID} give "CategoryName = @V1, DatabaseID = @V2",
            ' and the row is chosen by @KeyValue.
            For i As Integer = 0 To names.Count - 1
                sets.Add(names(i) & " = @V" & (i + 1).ToString)
            Next
            args.AddRange(New Object() {"KeyValue", nID})
            Execute("UPDATE " & st.Table & " SET " & String.Join(", ", sets.ToArray) & " WHERE " & st.Key & " = @KeyValue", args.ToArray)
            Return nID
        End If
        Dim markers As New List(Of String)
        For i As Integer = 1 To names.Count
            markers.Add("@V" & i.ToString)
        Next
        ' E.g. the same names insert as "INSERT INTO Categories (CategoryName, DatabaseID) VALUES
        ' (@V1, @V2)".
        Dim sInsert As String = "INSERT INTO " & st.Table & " (" & String.Join(", ", names.ToArray) & ") VALUES (" & String.Join(", ", markers.ToArray) & ")"
        If st.Table = "SourceDatabase" Then
            Execute(sInsert, args.ToArray)
            ' The database's ID was written with the row, so the caller's DatabaseID is returned
            ' as the destination ID.
            Return ToInt(values("DatabaseID"))
        End If
        ' Tables with an identity return the key InsertRow reports for the new row.
        Return InsertRow(sInsert, st.Table, st.Key, args.ToArray)
    End Function

#Region "Application settings"

    ''' <summary>
    ''' Each entry is the AppSettings flag attribute followed by one or more XPath locations in the
    ''' settings file; e.g. CopyReportingOptions copies two sections.
    ''' </summary>
    Private Shared ReadOnly AppSettingSections As String()() = {
        New String() {"CopyGeneralSettings", "/Setting/General"},
        New String() {"CopyUIFeatures", "/Setting/AdHoc/AppFeatures"},
        New String() {"CopyReportingOptions", "/Setting/AdHoc/DBKeywords", "/Setting/AdHoc/ColumnDefinitionKeywords"},
        New String() {"CopySecuritySettings", "/Setting/Security"},
        New String() {"CopyEventLogConfiguration", "/Setting/EventLogging"},
        New String() {"CopySchedulingConfiguration", "/Setting/Connections/Connection[@ID='GarlanixSchedulerService']"},
        New String() {"CopySMTPServerSettings", "/Setting/Connections/Connection[@Type='Smtp']"}}

    Private Shared Function SettingsFile() As String
        ' The path is relative; it is passed to FileManager together with the instance path.
        Return Path.DirectorySeparatorChar & "_Definitions" & Path.DirectorySeparatorChar & "_Settings.cyrefen"
    End Function

    ''' <summary>
    ''' Copies into the AppSettings element the sections of this instance's settings file that its
    ''' Copy... flags select, each as a Section element naming its path.
    ''' </summary>
    Public Sub GetAppSettingsDefinitionForSynch(ByVal eleAppSettings As XmlElement, ByVal xmlDoc As XmlDocument)
        Dim xmlSettings As XmlDocument = New FileManager().GetXML(SettingsFile, ahUtility.GetInstancePhysicalPath())
        For Each section As String() In AppSettingSections
            ' A section is copied only when its flag reads "True" in any case; unset or other
            ' values skip it.
            If Not String.Equals(eleAppSettings.GetAttribute(section(0)), "True", StringComparison.OrdinalIgnoreCase) Then Continue For
            For i As Integer = 1 To section.Length - 1
                Dim node As XmlNode = xmlSettings.SelectSingleNode(section(i))
                ' A location missing from this instance's settings is not sent, so the destination
                ' keeps its own.
                If IsNothing(node) Then Continue For
                Dim eleSection As XmlElement = xmlDoc.CreateElement("Section")
                eleSection.SetAttribute("Path", section(i))
                ' The node is imported deep so the whole section with its children belongs to the
                ' package document.
                eleSection.AppendChild(xmlDoc.ImportNode(node, True))
                eleAppSettings.AppendChild(eleSection)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the Section elements of a package's AppSettings into this instance's settings file,
    ''' replacing the node at each path (or adding it under its parent). False when the file cannot
    ''' be read or written.
    ''' </summary>
    Public Function SynchronizeAppSettingsForSynch(ByVal eleAppSettings As XmlElement, ByVal xmlPackage As XmlDocument) As Boolean
        Try
            Dim fm As New FileManager
            Dim xmlSettings As XmlDocument = fm.GetXML(SettingsFile, ahUtility.GetInstancePhysicalPath())
            For Each eleSection As XmlElement In eleAppSettings.SelectNodes("Section")
                ' A Section with no content carries nothing to write and is skipped.
                If IsNothing(eleSection.FirstChild) Then Continue For
                Dim sPath As String = eleSection.GetAttribute("Path")
                ' The package node is imported into the settings document before it can replace or
                ' be appended to nodes there.
                Dim newNode As XmlNode = xmlSettings.ImportNode(eleSection.FirstChild, True)
                Dim oldNode As XmlNode = xmlSettings.SelectSingleNode(sPath)
                If Not IsNothing(oldNode) Then
                    oldNode.ParentNode.ReplaceChild(newNode, oldNode)
                Else
                    ' The parent is the path up to its last slash; e.g.
                    ' "/Setting/AdHoc/AppFeatures" is added under "/Setting/AdHoc", and skipped
                    ' when that parent is missing too.
                    Dim parent As XmlNode = xmlSettings.SelectSingleNode(sPath.Substring(0, sPath.LastIndexOf("/"c)))
                    If IsNothing(parent) Then Continue For
                    parent.AppendChild(newNode)
                End If
            Next
            ' The file is saved once after all sections, so a failure while applying them leaves
            ' it unwritten.
            fm.SaveXML(SettingsFile, xmlSettings, ahUtility.GetInstancePhysicalPath())
            Return True
        Catch ex As Exception
            ' Any failure while reading, changing or saving the settings gives False instead of an
            ' exception.
            Return False
        End Try
    End Function

#End Region

End Class
