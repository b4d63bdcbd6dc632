''' <summary>
''' Presents a provider-specific data reader as a DbDataReader by forwarding every member to a
''' reader held late-bound in myReader, so rows can be read the same way whatever the provider. Code
''' in the same assembly must set Reader before any other member is used; until then each forwarding
''' call throws a NullReferenceException. The usual ADO.NET order applies: call Read, and NextResult
''' for later result sets, before reading column values, and Close when done.
''' </summary>
Public Class ahDataReader
    Inherits System.Data.Common.DbDataReader

    ''' <summary>
    ''' Typed Object so any provider's reader fits; each call below is bound at run time, so a
    ''' member the provider lacks fails only when it is called.
    ''' </summary>
    Private myReader As Object

    Friend Property Reader() As Object
        Get
            Reader = myReader
        End Get
        Set(ByVal value As Object)
            myReader = value
        End Set
    End Property

    ''' <summary>
    ''' Closes the provider reader itself; IsClosed then reports that reader's state.
    ''' </summary>
    Public Overrides Sub Close()
        myReader.Close()
    End Sub

    Public Overrides ReadOnly Property Depth() As Integer
        Get
            Depth = myReader.Depth
        End Get
    End Property

    Public Overrides ReadOnly Property FieldCount() As Integer
        Get
            FieldCount = myReader.FieldCount
        End Get
    End Property

    Public Overrides Function GetBoolean(ByVal ordinal As Integer) As Boolean
        GetBoolean = myReader.GetBoolean(ordinal)
    End Function

    Public Overrides Function GetByte(ByVal ordinal As Integer) As Byte
        GetByte = myReader.GetByte(ordinal)
    End Function

    ''' <summary>
    ''' Forwards the standard ADO.NET chunked read: up to length bytes from position dataOffset in
    ''' the column are copied into buffer starting at bufferOffset, and the number copied is
    ''' returned.
    ''' </summary>
    Public Overrides Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
        GetBytes = myReader.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function


    Public Overrides Function GetChar(ByVal ordinal As Integer) As Char
        GetChar = myReader.GetChar(ordinal)
    End Function

    Public Overrides Function GetChars(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
        GetChars = myReader.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetDataTypeName(ByVal ordinal As Integer) As String
        GetDataTypeName = myReader.GetDataTypeName(ordinal)
    End Function

    Public Overrides Function GetDateTime(ByVal ordinal As Integer) As Date
        GetDateTime = myReader.GetDateTime(ordinal)
    End Function

    Public Overrides Function GetDecimal(ByVal ordinal As Integer) As Decimal
        GetDecimal = myReader.GetDecimal(ordinal)
    End Function

    Public Overrides Function GetDouble(ByVal ordinal As Integer) As Double
        GetDouble = myReader.GetDouble(ordinal)
    End Function

    Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
        GetEnumerator = myReader.GetEnumerator()
    End Function

    Public Overrides Function GetFieldType(ByVal ordinal As Integer) As System.Type
        GetFieldType = myReader.GetFieldType(ordinal)
    End Function

    Public Overrides Function GetFloat(ByVal ordinal As Integer) As Single
        GetFloat = myReader.GetFloat(ordinal)
    End Function

    ''' <summary>
    ''' The provider value arrives boxed as Object; if it is Nothing, Return Nothing in a function
    ''' typed Guid yields Guid.Empty rather than a null.
    ''' </summary>
    Public Overrides Function GetGuid(ByVal ordinal As Integer) As System.Guid
        Dim obj As Object
        obj = myReader.GetGuid(ordinal)
        If obj Is Nothing Then
            Return Nothing
        End If
        Return CType(obj, Guid)
    End Function

    Public Overrides Function GetInt16(ByVal ordinal As Integer) As Short
        GetInt16 = myReader.GetInt16(ordinal)
    End Function

    Public Overrides Function GetInt32(ByVal ordinal As Integer) As Integer
        GetInt32 = myReader.GetInt32(ordinal)
    End Function

    Public Overrides Function GetInt64(ByVal ordinal As Integer) As Long
        GetInt64 = myReader.GetInt64(ordinal)
    End Function

    Public Overrides Function GetName(ByVal ordinal As Integer) As String
        GetName = myReader.GetName(ordinal)
    End Function

    Public Overrides Function GetOrdinal(ByVal name As String) As Integer
        GetOrdinal = myReader.GetOrdinal(name)
    End Function

    Public Overrides Function GetSchemaTable() As System.Data.DataTable
        GetSchemaTable = myReader.GetSchemaTable()
    End Function

    Public Overrides Function GetString(ByVal ordinal As Integer) As String
        GetString = myReader.GetString(ordinal)
    End Function

    Public Overrides Function GetValue(ByVal ordinal As Integer) As Object
        GetValue = myReader.GetValue(ordinal)
    End Function

    Public Overrides Function GetValues(ByVal values() As Object) As Integer
        GetValues = myReader.GetValues(values)
    End Function

    Public Overrides ReadOnly Property HasRows() As Boolean
        Get
            HasRows = myReader.HasRows
        End Get
    End Property

    Public Overrides ReadOnly Property IsClosed() As Boolean
        Get
            IsClosed = myReader.IsClosed
        End Get
    End Property

    Public Overrides Function IsDBNull(ByVal ordinal As Integer) As Boolean
        IsDBNull = myReader.IsDBNull(ordinal)
    End Function

    ''' <summary>
    ''' The two Item overloads let callers index by column position or by column name; each passes
    ''' its key straight to the provider reader's Item.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal ordinal As Integer) As Object
        Get
            Item = myReader.Item(ordinal)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
        Get
            Item = myReader.Item(name)
        End Get
    End Property

    Public Overrides Function NextResult() As Boolean
        NextResult = myReader.NextResult()
    End Function

    ''' <summary>
    ''' Returns False once no rows remain in the current result set; column getters are valid only
    ''' after a call that returned True.
    ''' </summary>
    Public Overrides Function Read() As Boolean
        Read = myReader.Read()
    End Function

    ''' <summary>
    ''' Taken from the provider reader; ADO.NET providers report -1 for SELECT statements.
    ''' </summary>
    Public Overrides ReadOnly Property RecordsAffected() As Integer
        Get
            RecordsAffected = myReader.RecordsAffected
        End Get
    End Property 
End Class
