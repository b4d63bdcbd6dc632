''' <summary>
''' Typed data set of report archives. ArchivedDataTable lists the archive folders found for a
''' report (or for all reports), one row each, sortable by ArchivedDateTime.
''' </summary>
Public Class ArchivedItemData
    Inherits DataSet

    ''' <summary>
    ''' The constructor's column order must match the order of the values in AddArchivedItemRow,
    ''' because Rows.Add assigns values by position.
    ''' </summary>
    Public Class ArchivedDataTable
        Inherits DataTable

        Public Sub New(ByVal tableName As String)
            MyBase.New(tableName)
            For Each columnName As String In New String() {"ArchiveID", "ArchiveDirName"}
                Columns.Add(columnName, GetType(String))
            Next
            ' ArchivedDateTime is a Date column, so sorting on it follows time order rather than
            ' text order.
            Columns.Add("ArchivedDateTime", GetType(Date))
            Columns.Add("ArchiveCount", GetType(Integer))
            For Each columnName As String In New String() {"ReportID", "ReportName", "GroupName", "Description", "UserName", "FolderName", "PhysicalName"}
                Columns.Add(columnName, GetType(String))
            Next
            Columns.Add("OwnerGroupID", GetType(Integer))
        End Sub

        ''' <summary>
        ''' Adds one row from the twelve values in column order and returns the new row.
        ''' </summary>
        Public Function AddArchivedItemRow(ByVal ArchiveID As String, ByVal ArchiveDirName As String, ByVal ArchivedDateTime As Date, ByVal ArchiveCount As Integer, ByVal ReportID As String, ByVal ReportName As String, ByVal GroupName As String, ByVal Description As String, ByVal UserName As String, ByVal FolderName As String, ByVal PhysicalName As String, ByVal OwnerGroupID As Integer) As DataRow
            Return Rows.Add(ArchiveID, ArchiveDirName, ArchivedDateTime, ArchiveCount, ReportID, ReportName, GroupName, Description, UserName, FolderName, PhysicalName, OwnerGroupID)
        End Function
    End Class
End Class
