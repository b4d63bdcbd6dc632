' Stand-in for ADODB, the COM ActiveX Data Objects library, which 002_braviRen uses for its
' CN_TYPE_ADODB connections and Informix schema reads. There is no COM here: a connection keeps its
' connection string, and opening it or reading a schema reports that ADO is not supported.
Namespace ADODB

    Public Enum SchemaEnum
        adSchemaTables = 20
    End Enum

    Public Class Connection
        Public Property ConnectionString As String = ""

        Public Sub Open(Optional ByVal connectionString As String = "")
            Throw NotSupported()
        End Sub

        Public Function OpenSchema(ByVal schema As SchemaEnum, Optional ByVal restrictions As Object = Nothing, Optional ByVal schemaID As Object = Nothing) As Recordset
            Throw NotSupported()
        End Function

        Public Sub Close()
        End Sub

        Friend Shared Function NotSupported() As NotSupportedException
            Return New NotSupportedException("ADO (ADODB) connections are not supported on this platform; use an OLE DB, ODBC or native provider connection.")
        End Function
    End Class

    ''' <summary>A record set: never filled here, as no ADO connection can be opened.</summary>
    Public Class Recordset
        Public ReadOnly Property Fields As New List(Of Field)

        Public ReadOnly Property EOF As Boolean
            Get
                Return True
            End Get
        End Property

        Public Sub MoveNext()
            Throw New InvalidOperationException("The record set is at its end.")
        End Sub
    End Class

    Public Class Field
        Public Property Name As String
        Public Property Value As Object
    End Class

End Namespace
