''' <summary>
''' Upgrades one stored report to the current metadata format and reports which relationships the
''' upgrade added. The constructor takes the database context and metadata accessor, along with the
''' external definition and alternate folder from the settings. LoadReport must run first, since
''' only it fills Metadata8, and it does so only for major versions 8 and 9. SaveVersion with
''' EV_Latest then rebuilds the report through NewReportBuilder, repairs parameter links of external
''' reports, and collects the IDs of relationships the build added. GetNewlyAddedRelationships turns
''' those IDs into readable strings. Failures are caught and kept in ErrorMessage instead of being
''' thrown.
''' </summary>
Public Class UpgradeMeta
    Public Enum E_Version
        EV_Misc
        EV_6
        EV_7
        EV_8
        EV_Latest
    End Enum

    Public PhysicalPath As String
    Private myDBContext As DatabaseContext
    Private DBInfo As ahMetadata
    Private myLoadSuccessful As Boolean = False
    Private myActualVersion As String = String.Empty
    Private myVersionMajor As String = String.Empty
    Private myAltPath As String = String.Empty
    Private myErrorMessage As String = String.Empty
    Private myWarningMessage As String = String.Empty
    Private xmlReport As System.Xml.XmlDocument
    Private Metadata8 As ngReportMetadata
    Private ExtDef As ExternalDefinition
    ''' <summary>
    ''' Accumulates relation IDs across saves; GetNewlyAddedRelationships reads it.
    ''' </summary>
    Private AddedRelationIDs As System.Collections.ArrayList

    Public Sub New(ByRef Context As DatabaseContext, ByRef ahDBInfo As ahMetadata, ByVal InstancePath As String)
        Dim ahs As ahSettings

        PhysicalPath = InstancePath
        myDBContext = Context
        DBInfo = ahDBInfo
        AddedRelationIDs = New System.Collections.ArrayList
        ahs = ahUtility.NewSettings()
        ExtDef = ahs.ExtDef
        myAltPath = ahs.AltDefFolder
        ' With no alternate definition folder configured, builds use the instance path instead.
        If String.IsNullOrEmpty(myAltPath) Then
            myAltPath = PhysicalPath
        End If
    End Sub

    Public ReadOnly Property LoadSuccessful() As Boolean
        Get
            Return myLoadSuccessful
        End Get
    End Property

    Public ReadOnly Property ActualVersion() As String
        Get
            Return myActualVersion
        End Get
    End Property

    Public ReadOnly Property ErrorMessage() As String
        Get
            Return myErrorMessage
        End Get
    End Property

    Public ReadOnly Property WarningMessage() As String
        Get
            Return myWarningMessage
        End Get
    End Property


    Public Sub LoadReport(ByVal ReportID As Integer, ByVal OwnerID As Integer, ByVal VersionString As String)
        ' Reset first so that a failed or unsupported load does not report an earlier success.
        myLoadSuccessful = False

        myVersionMajor = ahUtility.VersionMajor(VersionString)
        ' Only major versions 8 and 9 load; any other version leaves LoadSuccessful False without
        ' setting an error message.
        Select Case myVersionMajor
            Case "8", "9"
                Try
                    Metadata8 = New ngReportMetadata(myDBContext)
                    ' Created before Load so that the list exists for the Count check in
                    ' SaveLatestVersionOfReport.
                    Metadata8.alAddedRelations = New ArrayList
                    Metadata8.Load(ReportID, OwnerID, "1")
                    myLoadSuccessful = True
                    myActualVersion = ahUtility.TrimVersion(Metadata8.Version)
                Catch ex As Exception
                    myErrorMessage = ex.Message
                End Try
            Case Else
        End Select
    End Sub

    Private Function FixLinks(ByRef md As ngReportMetadata) As Boolean
        Dim np As ngParameter
        Dim fnd As Boolean

        FixLinks = True
        ' Reports that are not external need no link repair and return True at once.
        If md.FolderType = FileManager.FolderType.ExternalReport Then
            FixLinks = False
            Dim dtLinkedParams As DataTable

            ' Linked parameter rows are looked up under "ahReport" followed by the report ID, for
            ' example ahReport42 for ID 42.
            dtLinkedParams = DBInfo.GetLinkedParameters("ahReport" & md.ID.ToString)
            If dtLinkedParams.Rows.Count > 0 Then
                For Each dr As System.Data.DataRow In dtLinkedParams.Rows
                    Dim parname As String
                    parname = dr("ParamDisplayName").ToString
                    fnd = False
                    ' Only Fixed parameters are candidates, and friendly names are compared with
                    ' the row's display name case-insensitively under the invariant culture.
                    For Each np In md.Parameters
                        If np.ParamType = ngParameter.ParameterType.Fixed Then
                            If parname.ToLower(System.Globalization.CultureInfo.InvariantCulture) = np.FriendlyName.ToLower(System.Globalization.CultureInfo.InvariantCulture) Then
                                fnd = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not fnd Then
                        ' With no match, the display name is written into the in-memory row only;
                        ' no update call is made for it.
                        dr("ParameterName") = parname
                    End If
                    ' After Exit For, np still refers to the matched parameter, so the stored link
                    ' is updated to its runtime name only when the two differ.
                    If fnd AndAlso Not dr("ParameterName").ToString = np.RuntimeParameterName Then
                        DBInfo.UpdateLinkParameter(CType(dr("LinkParameterID"), Integer), np.RuntimeParameterName)
                    End If
                Next
            End If
            FixLinks = True
        End If
    End Function

    Private Function SaveLatestVersionOfReport(ByVal AdminID As Integer) As Boolean
        SaveLatestVersionOfReport = False
        Select Case myVersionMajor
            Case "8", "9"
                Try
                    Dim rbuilder As NewReportBuilder
                    rbuilder = New NewReportBuilder(False, Metadata8, "¶")
                    ' The metadata is prepared against the alternate folder and external
                    ' definition before Build reads it with the same arguments.
                    Metadata8.PrepareForUpgradeBuild(myAltPath, ExtDef)
                    rbuilder.Build(DBInfo, myAltPath, ExtDef, False)

                    ' The save result is FixLinks' result; any exception during preparation, build
                    ' or link repair leaves it False and keeps the message.
                    SaveLatestVersionOfReport = FixLinks(Metadata8)

                Catch ex As Exception
                    myErrorMessage = ex.Message
                End Try
            Case Else
        End Select

        ' This runs even after a failed build, so relations added before the failure are still
        ' collected; the Nothing check covers saves made without a loaded version 8 or 9 report.
        If Metadata8 IsNot Nothing AndAlso Metadata8.alAddedRelations.Count > 0 Then
            AddedRelationIDs.AddRange(Metadata8.alAddedRelations)
        End If
    End Function

    Public Function SaveVersion(ByVal TargetVersion As E_Version, ByVal AdminID As Integer) As Boolean
        SaveVersion = False
        Select Case TargetVersion
            Case E_Version.EV_Latest
                SaveVersion = SaveLatestVersionOfReport(AdminID)
            Case Else
                ' Targets other than EV_Latest are not handled and return False.
                SaveVersion = False
        End Select
    End Function

    Public Function GetNewlyAddedRelationships() As System.Collections.ArrayList
        Dim relid As Integer
        Dim dt As DataTable
        Dim dr As DataRow
        Dim so As String
        Dim Relats As ArrayList

        Relats = New ArrayList
        For Each relid In AddedRelationIDs
            so = ""
            Dim ds As DataSet
            ' The returned set is read as a "Relationship" table, whose first row describes the
            ' relation, and a "JoinColumns" table of column pairs.
            ds = DBInfo.SelectJoin(relid)
            dt = ds.Tables.Item("Relationship")
            ' Example: relation R1 from dbo.Orders to Customers with two column pairs gives R1 -
            ' 'dbo.Orders' X 'Customers' ON (CustID : ID, Region : Region), where X is the row's
            ' Relation value.
            dr = dt.Rows.Item(0)

            'now we're going to add a relationship string from here... like would be used in an alter table request.
            so = dr("RelationName") & " - '"
            ' The schema prefix is added only when it is neither null nor empty, so a missing
            ' schema yields just the object name.
            If Not IsDBNull(dr.Item("OBJECT1SCHEMA")) AndAlso Not String.IsNullOrEmpty(dr.Item("OBJECT1SCHEMA")) Then
                so = so & dr.Item("OBJECT1SCHEMA") & "."
            End If
            so = so & dr("OBJECT1NAME") & "' "

            so = so & dr("Relation") & " '"

            If Not IsDBNull(dr.Item("OBJECT2SCHEMA")) AndAlso Not String.IsNullOrEmpty(dr.Item("OBJECT2SCHEMA")) Then
                so = so & dr.Item("OBJECT2SCHEMA") & "."
            End If
            so = so & dr("OBJECT2NAME") & "' "

            dt = ds.Tables.Item("JoinColumns")

            so = so & "ON ("
            For Each dr In dt.Rows
                so = so & dr("COLUMN1NAME") & " : " & dr("COLUMN2NAME") & ", "
            Next
            ' Drops the trailing ", " left after the last column pair before the parenthesis is
            ' closed.
            so = so.Substring(0, so.Length - 2)
            so = so & ")"

            Relats.Add(so)
        Next

        Return Relats
    End Function

End Class
