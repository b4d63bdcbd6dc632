Option Strict On

''' <summary>
''' Key and Description are plain strings with no checks, so Nothing, empty or duplicate keys are
''' kept exactly as given.
''' </summary>
<Serializable()> _
Public Class ahListContent


    'New 4/17/09 - Use this to replace authority in System Administration - Category Lists and Attributes

    Private myKey As String
    Private myDescription As String

    ''' <summary>
    ''' Both fields stay Nothing until they are set through the properties.
    ''' </summary>
    Sub New()
        ' Nothing for now
    End Sub

    Sub New(ByVal inKey As String, ByVal inDescription As String)
        myKey = inKey
        myDescription = inDescription
    End Sub

    Property Key() As String
        Get
            Return myKey
        End Get
        Set(ByVal value As String)
            myKey = value
        End Set
    End Property
    Property Description() As String
        Get
            Return myDescription
        End Get
        Set(ByVal value As String)
            myDescription = value
        End Set
    End Property

End Class
