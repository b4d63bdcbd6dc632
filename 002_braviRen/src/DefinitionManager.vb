' Stores report definitions either as .cyrefen files or in an external database. DefinitionManager
' is built with an alternate path and an optional ExternalDefinition. Most of its methods check
' that definition and hand the work to FileManager or to ahMetadata. ExternalDefinition carries
' the connection, procedure names, table and column names, and the wildcard used on the database
' side. ListPair, StringListPair and LinkParam are serializable property bags with no logic of
' their own.
Imports System.Xml

<Serializable()> Public Class ExternalDefinition
    Public DBID As String
	Public DataLayerSource As String
	Public SelectProcedure As String
	Public InsertProcedure As String
	Public UpdateProcedure As String
	Public DeleteProcedure As String
	Public DeletePatternProcedure As String
	''' <summary>
	''' Replaces the "*" of the file pattern when DeleteSubReports builds a database pattern. With
	''' the default, report "Sales" gives "Sales_%sub%".
	''' </summary>
	Public Wildcard As String = "%"
	Public sTableName As String
	Public sReportIDColumnName As String
	Public sReportDefColumnName As String
	Public ExtDefConnection As DatabaseConnection
End Class

<Serializable> Public Class ListPair
    Private myID As Integer
    ''' <summary>
    ''' Public, so callers can reach it directly as well as through Value; both use the same
    ''' storage.
    ''' </summary>
    Public myValue As String

    Public Property ID() As Integer
        Get
            Return myID
        End Get
        Set(value As Integer)
            myID = value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return myValue
        End Get
        Set(value As String)
            myValue = value
        End Set
    End Property

End Class
<Serializable> Public Class StringListPair
    Private myID As String
    Private myValue As String
    ''' <summary>
    ''' Starts as an empty string, so Explanation is not Nothing before it is set, unlike ID and
    ''' Value.
    ''' </summary>
    Private myExp As String = String.Empty

    Public Property ID() As String
        Get
            Return myID
        End Get
        Set(value As String)
            myID = value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return myValue
        End Get
        Set(value As String)
            myValue = value
        End Set
    End Property

    Public Property Explanation() As String
        Get
            Return myExp
        End Get
        Set(value As String)
            myExp = value
        End Set
    End Property

End Class
<Serializable> Public Class LinkParam
    Private myName As String
    Private myValue As String
    Private myColumn As AHDataSourceColumn = Nothing
    Private myColumnKey As String

    Public Property Name() As String
        Get
            Return myName
        End Get
        Set(value As String)
            myName = value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return myValue
        End Get
        Set(value As String)
            myValue = value
        End Set
    End Property

    Public Property Column() As AHDataSourceColumn
        Get
            Return myColumn
        End Get
        Set(value As AHDataSourceColumn)
            myColumn = value
        End Set
    End Property

    Public Property ColumnKey() As String
        Get
            Return myColumnKey
        End Get
        Set(value As String)
            myColumnKey = value
        End Set
    End Property


End Class
''' <summary>
''' Every operation picks its store the same way: with no ExternalDefinition it works on .cyrefen files
''' under myAltPath, otherwise on the external database described by myExtDef.
''' </summary>
Public Class DefinitionManager
	Private myAltPath As String = String.Empty
	Private myExtDef As ExternalDefinition

	''' <summary>
	''' Passing Nothing for ExtDef selects file storage. sAltPath is kept in both modes, because
	''' GetValidFilename and CleanupConvertedReportFiles read it even when a database is configured.
	''' </summary>
	Public Sub New(sAltPath As String, ExtDef As ExternalDefinition)
		myAltPath = sAltPath
		myExtDef = ExtDef
	End Sub

	Public Sub DeleteReports(FileName As String, sBackupPath As String)
		If IsNothing(myExtDef) Then
			Dim fm As New FileManager
			fm.DeleteReports(FileName & ".cyrefen", myAltPath, True, 0, sBackupPath)
		Else
			ahMetadata.DeleteReportDefinition(myExtDef, FileName, False)
		End If

	End Sub
	''' <summary>
	''' Sub-reports are stored under the parent name followed by "_", something containing "sub",
	''' and anything after it. The database call passes True here, where DeleteReports passes False.
	''' </summary>
	Public Sub DeleteSubReports(FileName As String, sBackupPath As String)
		If IsNothing(myExtDef) Then
			Dim fm As New FileManager
			fm.DeleteReports(FileName & "_*sub*.cyrefen", myAltPath, True, 0, sBackupPath)
		Else
			ahMetadata.DeleteReportDefinition(myExtDef, FileName & "_" & myExtDef.Wildcard & "sub" & myExtDef.Wildcard, True)
		End If

	End Sub
	''' <summary>
	''' In file mode the three parts are joined as-is, so Path must end with a separator. In
	''' database mode Path and sExtension are ignored. Any exception during the lookup is reported
	''' as False.
	''' </summary>
	Public Function FileExists(Path As String, FileName As String, sExtension As String) As Boolean
		If IsNothing(myExtDef) Then
			Return FileManager.FileExists(Path & FileName & sExtension, myAltPath)
		End If

		Try
			Return Not IsNothing(ahMetadata.GetReportDefinition(myExtDef, FileName))
		Catch ex As Exception
			Return False
		End Try
	End Function
	''' <summary>
	''' File mode hands the whole job to FileManager. Database mode first applies the basic name
	''' cleanup, then changes the name until no stored definition has it.
	''' </summary>
	Public Function GetValidFilename(filename As String, MaxLength As Integer, Optional bMobile As Boolean = False) As String
		Dim ValidFileName As String = String.Empty

		If IsNothing(myExtDef) Then
			Dim fm1 As New FileManager
			ValidFileName = fm1.GetValidFilename(filename, myAltPath, MaxLength, bMobile)
		Else
			Dim OsMaxLength As Integer = 250
			Dim sPath As String = String.Empty
			Dim FullName As String = String.Empty
			Dim fm As New FileManager
			ValidFileName = fm.BasicValidFilename(filename, myAltPath, MaxLength, sPath, FullName, bMobile)
			Dim i As Integer = 1
			' Each try is built from the original filename, not the previous try: "Copy of X",
			' then "Copy (2) of X", "Copy (3) of X" and so on. Each is cut to MaxLength.
			Do While FileExists("", ValidFileName, ".cyrefen")
				If i = 1 Then
					ValidFileName = "Copy of " & filename
				Else
					ValidFileName = "Copy (" & i.ToString & ") of " & filename
				End If
				If ValidFileName.Length > MaxLength Then
					ValidFileName = ValidFileName.Substring(0, MaxLength)
				End If
				FullName = sPath & ValidFileName & ".cyrefen"
				' Shortens the name so that path, name and ".cyrefen" fit in 250 characters. For
				' example, a 10-character path and a 245-character name give 259, so 9 characters
				' are cut and the name keeps 236.
				If FullName.Length > OsMaxLength Then
					ValidFileName = ValidFileName.Substring(0, ValidFileName.Length - (FullName.Length - OsMaxLength))
				End If

				i += 1
			Loop
		End If

		Return ValidFileName
	End Function

	''' <summary>
	''' In database mode the copy reads the old definition through GetXML, with an empty relative
	''' path, and saves that document under the new name.
	''' </summary>
	Public Sub CopyInfoReport(oldFilename As String, newFilename As String)
		If IsNothing(myExtDef) Then
			Dim fm As New FileManager
			fm.CopyInfoReport(oldFilename, newFilename, myAltPath)
		Else
			Dim xml As XmlDocument = GetXML("", oldFilename)
			ahMetadata.SaveReportDefinition(myExtDef, xml, newFilename)
		End If

	End Sub

	''' <summary>
	''' In file mode the ".cyrefen" extension is added here, so callers pass only the bare report
	''' name.
	''' </summary>
	Public Sub SaveXML(RelativePath As String, ReportName As String, ByRef XML As XmlDocument)
		If IsNothing(myExtDef) Then
			Dim fm As New FileManager
			fm.SaveXML(RelativePath & ReportName & ".cyrefen", XML, myAltPath)
		Else
			ahMetadata.SaveReportDefinition(myExtDef, XML, ReportName)
		End If

	End Sub

	Public Function GetXML(RelativePath As String, ReportName As String) As XmlDocument
		Dim xml As XmlDocument = Nothing

		If IsNothing(myExtDef) Then
			Dim fm As New FileManager
			xml = fm.GetXML(RelativePath & ReportName & ".cyrefen", myAltPath)
		Else
			xml = ahMetadata.GetReportDefinition(myExtDef, ReportName)
		End If

		Return xml

	End Function

	''' <summary>
	''' Works on files in both modes, ignoring myExtDef. It does nothing unless the main .cyrefen
	''' file exists. When myAltPath is empty, it uses the instance's physical path as the folder.
	''' </summary>
	Public Sub CleanupConvertedReportFiles(RelativePath As String, ReportName As String)
		If FileManager.FileExists(RelativePath & ReportName & ".cyrefen", myAltPath) Then
			Dim fm As New FileManager

			Dim path As String = myAltPath
			If String.IsNullOrEmpty(path) Then
				path = ahUtility.GetInstancePhysicalPath
			End If
			path &= RelativePath

			' Deletes the main definition and every sub-report file matching the same "_*sub*"
			' pattern that DeleteSubReports uses.
			fm.DeleteFiles(New String() {ReportName & ".cyrefen", ReportName & "_*sub*.cyrefen"}, path, False, 0, "")
		End If

	End Sub

	Public Sub UpdatePredefinedReportsOnMetadataChange(dbType As ahUtility.DatabaseType, Optional sPhysicalPath As String = "", Optional sAltReptPath As String = "")
		' File mode has nothing to update, so only the database path acts.
		If Not IsNothing(myExtDef) Then
			ahMetadata.UpdatePredefinedReportsOnMetadataChange(myExtDef, dbType, sPhysicalPath)
		End If

	End Sub
	''' <summary>
	''' The result is a DataTable returned as Object, so callers must cast it back.
	''' </summary>
	Public Function GetAllReportDefinitions() As Object
		Dim dt As DataTable
		If IsNothing(myExtDef) Then
			dt = FileManager.GetAllReportDefinitions(myAltPath)
		Else
			dt = ahMetadata.GetAllReportDefinitions(myExtDef)
		End If

		Return dt

	End Function

End Class
