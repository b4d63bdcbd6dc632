Namespace My.Resources

    ''' <summary>
    ''' The project's resources: the SQL documents ahSQLManager reads, embedded from the Resources
    ''' folder as braviRen.&lt;name&gt;.xml (one for every database, one for each dialect).
    ''' </summary>
    <HideModuleName()> Friend Module Resources

        ''' <summary>
        ''' Each property passes GetText a name that must match its embedded file's name exactly,
        ''' case included.
        ''' </summary>
        Friend ReadOnly Property SQLResource() As String
            Get
                Return GetText("SQLResource")
            End Get
        End Property

        Friend ReadOnly Property SQLResource_MySQL() As String
            Get
                Return GetText("SQLResource_MySQL")
            End Get
        End Property

        Friend ReadOnly Property SQLResource_Oracle() As String
            Get
                Return GetText("SQLResource_Oracle")
            End Get
        End Property

        Friend ReadOnly Property SQLResource_OracleNet() As String
            Get
                Return GetText("SQLResource_OracleNet")
            End Get
        End Property

        Friend ReadOnly Property SQLResource_SQLServer() As String
            Get
                Return GetText("SQLResource_SQLServer")
            End Get
        End Property

        Friend ReadOnly Property SQLResource_SQLCE() As String
            Get
                Return GetText("SQLResource_SQLCE")
            End Get
        End Property

        ''' <summary>
        ''' Each call opens and reads the embedded resource afresh, with no caching, so every
        ''' property access re-reads the whole document.
        ''' </summary>
        Private Function GetText(ByVal name As String) As String
            ' The manifest name wraps the given name, so "SQLResource_MySQL" becomes
            ' braviRen.SQLResource_MySQL.xml. If no resource has that name,
            ' GetManifestResourceStream returns Nothing and the StreamReader constructor throws
            ' ArgumentNullException.
            Using reader As New IO.StreamReader(GetType(Resources).Assembly.GetManifestResourceStream("braviRen." & name & ".xml"))
                ' Leaving the Using block disposes the reader, and with it the resource stream,
                ' after ReadToEnd has produced the text.
                Return reader.ReadToEnd()
            End Using
        End Function

    End Module

End Namespace
