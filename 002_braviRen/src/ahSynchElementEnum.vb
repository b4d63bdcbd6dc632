''' <summary>
''' Groups fixed element-type names as public string constants, which Visual Basic treats as shared,
''' so callers read them through the class name without creating an instance; match on the stored
''' values rather than the constant names, since several differ, such as PRESENTATIONSTYLES holding
''' "Class" and DATABASECONNECTION holding "Database".
''' </summary>
Public Class ahSynchElementEnum

    Public Const REPORTS As String = "Report"
    Public Const FOLDERS As String = "Folder"
    Public Const OBJECTS As String = "Object"
    Public Const RELATIONSHIPS As String = "Relation"
    Public Const CASCADINGFILTERS As String = "CascadeFilter"
    Public Const PRESENTATIONSTYLES As String = "Class"
    Public Const DATAFORMATS As String = "DataFormat"
    Public Const OBJECTPARAMETERS As String = "ObjectParameter"
    Public Const COLUMNLINKS As String = "ColumnLink"
    Public Const CATEGORIES As String = "Category"
    Public Const REPORTSCHEDULES As String = "ReportSchedule"
    Public Const PERMISSIONS As String = "Permission"
    Public Const SESSIONPARAMETERS As String = "SessionParameter"
    Public Const USERS As String = "User"
    Public Const USERPROFILE As String = "UserProfile"
    Public Const ROLES As String = "Role"
    Public Const ORGANIZATIONS As String = "Organization"
    Public Const ORGANIZATIONSESSIONPARAMETER As String = "OrganizationSessionParameter"
    Public Const DATABASECONNECTION As String = "Database"
    Public Const APPSETTINGS As String = "AppSettings"

End Class
