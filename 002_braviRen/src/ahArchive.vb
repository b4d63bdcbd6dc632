Imports System.IO

''' <summary>
''' Maps archive folders on disk under the main connection's ArchivePhysicalPath to report metadata
''' read through DBInfo, and deletes those folders. Each folder is named "ahReport" followed by a
''' report ID and holds one subdirectory per archive.
''' </summary>
Public Class ahArchive
  Dim DBInfo As ahMetadata
  Dim DBContext As DatabaseContext
  ''' <summary>
  ''' Path separator used to build every archive path below.
  ''' </summary>
  Private Shared SLASH As String = Path.DirectorySeparatorChar

  ''' <summary>
  ''' Builds the full archive table and only counts its rows, so the same visibility filter applies.
  ''' bViewAll acts as the admin flag, and a missing report folder yields False.
  ''' </summary>
  Public Function IsArchived(ByVal sReportID As String, ByVal iUserID As Integer, ByVal bViewAll As Boolean) As Boolean

    Return (GetArchivedReports(sReportID, iUserID, bViewAll, False).Rows.Count > 0)

  End Function
  ''' <summary>
  ''' Walks every top-level archive folder and returns a DataSet with two tables. "Archives" holds
  ''' folders whose report ID is in the group's report list, and "OrphanedArchives" holds the rest.
  ''' Both tables are added even when the archive root is absent, so callers get two tables that may
  ''' be empty.
  ''' </summary>
  Public Function GetArchivedReportsInDB(ByVal GroupID As Integer) As DataSet
    Dim iDateArchived As Date
    Dim sReportTime As String
    Dim sArchiveDirName As String
    Dim sArchDir As DirectoryInfo
    Dim dtAllReports As DataTable = DBInfo.GetReportListInDB(GroupID)
    Dim ASet As New DataSet
    Dim dr As DataRow
    Dim ArchTbl As ArchivedItemData.ArchivedDataTable = New ArchivedItemData.ArchivedDataTable("Archives")
    Dim OrphanTbl As ArchivedItemData.ArchivedDataTable = New ArchivedItemData.ArchivedDataTable("OrphanedArchives")
    Dim sReportID As String
    Dim sReportName As String
    Dim sDescription As String
    Dim sGroupName As String
    Dim sUserName As String
    Dim sFolderName As String
    Dim iOwnerGroupID As Integer

    If Directory.Exists(DBContext.MainConnection.ArchivePhysicalPath) Then         'if the archive dir does not exist, then we are not set up.
      Dim di As New DirectoryInfo(DBContext.MainConnection.ArchivePhysicalPath)
      For Each sArchDir In di.GetDirectories
        sArchiveDirName = sArchDir.Name
        If sArchiveDirName.Substring(0, 2) = "ah" Then
          ' Skipping the eight characters of "ahReport" leaves the report ID, so "ahReport42"
          ' yields "42".
          sReportTime = sArchiveDirName.Substring(8)
          ' Archive date and count come from the file system, not the database: the folder's last
          ' write time and its number of subdirectories.
          iDateArchived = sArchDir.LastWriteTime
          Dim iNumArchives As Integer = sArchDir.GetDirectories.Length
          ' Rows.Find looks up by primary key, so the table from GetReportListInDB must have its
          ' key on the report ID column; Nothing means the folder is orphaned.
          dr = dtAllReports.Rows.Find(sReportTime)
          If Not IsNothing(dr) Then

            sReportID = dr(0).ToString
            sReportName = dr("ReportName")
            sGroupName = dr("GroupName")
            sUserName = dr("UserName").ToString

            If dr("Description") Is System.DBNull.Value Then
              sDescription = ""
            Else
              sDescription = dr("Description")
            End If

            If dr("FolderName") Is System.DBNull.Value Then
              sFolderName = ""
            Else
              sFolderName = dr("FolderName")
            End If

            ' DBNull text columns become "" and a null owner group becomes 0, so the typed row can
            ' be filled.
            If dr("OwnerGroupID") Is System.DBNull.Value Then
              iOwnerGroupID = 0
            Else
              iOwnerGroupID = dr("OwnerGroupID")
            End If
            ArchTbl.AddArchivedItemRow(sReportTime, sArchiveDirName, iDateArchived, iNumArchives, sReportID, sReportName, sGroupName, sDescription, sUserName, sFolderName, dr("PhysicalName").ToString, iOwnerGroupID)
          Else
            ' Orphans keep the folder data but get 0 and empty strings for every metadata column.
            OrphanTbl.AddArchivedItemRow(sReportTime, sArchiveDirName, iDateArchived, iNumArchives, 0, "", "", "", "", "", "", 0)
          End If
        End If
      Next
    End If
    ASet.Tables.Add(ArchTbl)
    ASet.Tables.Add(OrphanTbl)
    Return ASet
  End Function
  ''' <summary>
  ''' Lists the archives of one report, one row per subdirectory of its "ahReport" folder. For
  ''' private folders the author is the report's owner; otherwise it is the user ID encoded after
  ''' the 36-character archive name. Rows the caller may not see are skipped. With bOrphaned the
  ''' report metadata is ignored and every archive is listed with author 0.
  ''' </summary>
  Public Function GetArchivedReports(ByVal sReportID As String, ByVal UserID As Integer, ByVal IsAdmin As Boolean, ByVal bOrphaned As Boolean) As DataTable
    Dim sArchiveDirName As String
    Dim iAuthorID As Integer
    Dim sAuthorName As String = String.Empty
    Dim iDateArchived As Date
    Dim sFileName As String
    Dim ArchTbl As ArchivedItemData.ArchivedDataTable = New ArchivedItemData.ArchivedDataTable("Archives")
    Dim sOwnerGroupName As String

    If Directory.Exists(DBContext.MainConnection.ArchivePhysicalPath & SLASH & "ahReport" & sReportID) Then 'if the archive folder for sReportID does not exist, then there are no arhives for the report.
      ' Fetched once per call; when bOrphaned is False the loop reads only Rows(0), so the report
      ' must have at least one row.
      Dim dtReport As DataTable = DBInfo.GetReportInfo(sReportID)
      ' Counter of added rows that fills both the ID and the count column, so visible rows are
      ' numbered 1, 2, 3 in enumeration order.
      Dim i As Integer = 1
      Dim di As New DirectoryInfo(DBContext.MainConnection.ArchivePhysicalPath & SLASH & "ahReport" & sReportID)
      Dim dtUserReportDir As System.Data.DataTable
      For Each oDir As DirectoryInfo In di.GetDirectories                                                         'loop through all of the archive directories in the Report Directory.
        sArchiveDirName = oDir.Name
        If Not bOrphaned Then
          If dtReport.Rows(0).Item("FolderType") = FileManager.FolderType.PrivateFolder Then                                                           'get the user ID for private folder archives.
            iAuthorID = CType(dtReport.Rows(0).Item("UserID"), Integer)
            dtUserReportDir = DBInfo.GetUserInfo(iAuthorID)
            If dtUserReportDir.Rows.Count > 0 Then
              sAuthorName = dtUserReportDir.Rows(0).Item("UserName").ToString()
            Else
              sAuthorName = ""
            End If
          Else
            If sArchiveDirName.Length = 36 Then 'midnightly archives have no time info - they will have a DB userid!
              iAuthorID = 0
              sAuthorName = ""
            Else
              ' Characters 0 to 35 are the archive name and index 36 is skipped, so a name of 36
              ' characters, a separator and "15" gives author 15. The suffix must be an integer or
              ' CType throws.
              iAuthorID = CType(sArchiveDirName.Substring(37), Integer)
              dtUserReportDir = DBInfo.GetUserInfo(iAuthorID)
              If dtUserReportDir.Rows.Count > 0 Then
                sAuthorName = dtUserReportDir.Rows(0).Item("UserName").ToString()
              Else
                sAuthorName = ""
              End If
            End If
          End If
        Else
          iAuthorID = 0
          sAuthorName = ""
        End If

        ' Author 0 covers orphaned and midnightly archives, so these are shown to every user.
        If iAuthorID = 0 Or IsAdmin Or iAuthorID = UserID Then                                                  'if all folders are not shown then we skip ones that don't belong to the user.
          sFileName = ""
          ' If several files match, the last one enumerated wins; with none, the file name column
          ' stays empty.
          For Each oFile As FileInfo In oDir.GetFiles(oDir.Name.Substring(0, 36) + ".*")                        'get the name of the .cyrefen file that has the physical name.
            sFileName = oFile.Name
          Next
          iDateArchived = oDir.LastWriteTime                                                                    'get the date of the archive.
          Dim iOwnerGroupID As Integer = 0
          sOwnerGroupName = ""
          If Not bOrphaned Then
            If dtReport.Rows(0).Item("OwnerGroupID") Is System.DBNull.Value Then
              iOwnerGroupID = 0
            Else
              iOwnerGroupID = CType(dtReport.Rows(0).Item("OwnerGroupID"), Integer)
            End If
            ' PhysicalName goes into the same column slot that GetArchivedReportsInDB fills with
            ' it.
            sOwnerGroupName = dtReport.Rows(0).Item("PhysicalName").ToString
          End If
          ' The archive's file name takes the column where GetArchivedReportsInDB puts the report
          ' name.
          ArchTbl.AddArchivedItemRow(i, sArchiveDirName, iDateArchived, i, sReportID, sFileName, "", "", sAuthorName, "", sOwnerGroupName, iOwnerGroupID)             'add an archive to the table
          i += 1
        End If
      Next
    End If
    ' Only DefaultView is sorted; the Rows collection stays in directory order, which IsArchived's
    ' count does not depend on.
    ArchTbl.DefaultView.Sort = "ArchivedDateTime ASC"
    Return ArchTbl
  End Function

  ''' <summary>
  ''' Removes a report's whole archive folder with all its archives; a missing folder is ignored.
  ''' </summary>
  Public Sub DeleteArchiveDirectory(ByVal DirID As String)                  'used to delete the archived RDL no longer needed
    DeleteDirectory(DBContext.MainConnection.ArchivePhysicalPath & SLASH & "ahReport" & DirID)
  End Sub
  ''' <summary>
  ''' Removes one archive, then removes the report's folder once nothing is left in it. The report
  ''' folder must still exist, since Directory.GetFileSystemEntries throws on a missing path.
  ''' </summary>
  Public Sub DeleteArchive(ByVal DirID As String, ByVal SubDirName As String)
    DeleteDirectory(DBContext.MainConnection.ArchivePhysicalPath & SLASH & "ahReport" & DirID & SLASH & SubDirName)
    If Directory.GetFileSystemEntries(DBContext.MainConnection.ArchivePhysicalPath & SLASH & "ahReport" & DirID).Length = 0 Then
      DeleteDirectory(DBContext.MainConnection.ArchivePhysicalPath & SLASH & "ahReport" & DirID)
    End If
  End Sub
  ''' <summary>
  ''' Recursive delete that clears read-only flags first, because FileInfo.Delete and
  ''' Directory.Delete fail on read-only entries.
  ''' </summary>
  Private Sub DeleteDirectory(ByVal sPath As String)
    If Directory.Exists(sPath) Then

      Dim oTarget As New DirectoryInfo(sPath)

      'First delete every file in the directory, then recurse into each directory within.
      For Each oFile As FileInfo In oTarget.GetFiles
        oFile.Attributes = oFile.Attributes And Not FileAttributes.ReadOnly
        oFile.Delete()
      Next
      For Each oSub As DirectoryInfo In oTarget.GetDirectories
        ' Children are emptied and removed first, because Directory.Delete without the recursive
        ' flag fails on a non-empty directory.
        DeleteDirectory(oSub.FullName)
      Next

      'Finally, remove the now empty directory.
      oTarget.Attributes = oTarget.Attributes And Not FileAttributes.ReadOnly
      Directory.Delete(sPath)

    End If
  End Sub

  ''' <summary>
  ''' Metadata queries go through DBInfo on the metadata connection, while archive paths come from
  ''' the main connection held in DBContext.
  ''' </summary>
  Public Sub New(ByVal DbC As DatabaseContext)

    DBInfo = New ahMetadata(DbC.MetadataConnection)
    DBContext = DbC

  End Sub
End Class
