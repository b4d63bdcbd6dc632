' Holds the settings for one chart as a serializable object. These cover its type, title, size and
' display switches, a data column and a label column, and a second set of label, data and crosstab
' column references that sit alongside IDVType. It also keeps a value function and a value format
' string. Almost every property is a plain wrapper over its private field with no checks. Only
' RelevanceType and RelevanceValue correct what they are given, so they are the ones to look at
' when relevance input behaves unexpectedly. Because the class is Serializable, every field
' travels with the object, whether public or private.
Option Strict On

Imports System.Data.OleDb

<Serializable()> _
Public Class ChartMetadata

    ''' <summary>
    ''' Fallback for RelevanceType. The setter stores this for any value it does not recognise, and
    ''' myRelevanceType starts with it.
    ''' </summary>
    Public Const DEFAULT_RELEVANCE_TYPE As String = "NumberOfRows"
    ''' <summary>
    ''' Starting relevance value. It falls inside the 1 to 99 range that the RelevanceValue setter
    ''' enforces.
    ''' </summary>
    Public Const DEFAULT_RELEVANCE_VALUE As Integer = 10

    Private myID As Integer
    Private myChartType As String
    ''' <summary>
    ''' The data column is identified by an ID, a Key and an ObjectAliasKey string, each exposed
    ''' through a property. Its header and select-as name are public fields with no property in
    ''' front of them. The label column and the three IDV column groups below repeat this same
    ''' shape.
    ''' </summary>
    Private myDataColumnID As Integer
    Private myDataColumnKey As Integer
    Private myDataColumnObjectAliasKey As String
    Public DataColumnHeader As String
    Public DataColumnSelectAsName As String

    Private myLabelColumnID As Integer
    Private myLabelColumnKey As Integer
    Private myLabelColumnObjectAliasKey As String
    Public LabelColumnHeader As String
    Public LabelColumnSelectAsName As String
    ''' <summary>
    ''' Only the label column carries an OLE DB data type. None of the other column groups in this
    ''' class has one.
    ''' </summary>
    Public LabelColumnDataType As OleDbType

    Private myTitle As String
    Private mySize As String
    Private myIs3D As Boolean
    Private myUseRelevance As Boolean
    ''' <summary>
    ''' These field initializers assign directly and do not pass through the property setters. Any
    ''' new default must therefore already satisfy the rules those setters apply.
    ''' </summary>
    Private myRelevanceType As String = DEFAULT_RELEVANCE_TYPE
    Private myRelevanceValue As Integer = DEFAULT_RELEVANCE_VALUE
    Private myShowChartValues As Boolean

    ''' <summary>
    ''' Unlike RelevanceType, IDVType is stored exactly as given, with no check against a list of
    ''' accepted values.
    ''' </summary>
    Private myIDVType As String

    'label col
    Private myIDVLabelColumnID As Integer
    Private myIDVLabelColumnKey As Integer
    Private myIDVLabelColumnObjectAliasKey As String
    Public IDVLabelColumnHeader As String
    Public IDVLabelColumnSelectAsName As String

    'data col
    Private myIDVDataColumnID As Integer
    Private myIDVDataColumnKey As Integer
    Private myIDVDataColumnObjectAliasKey As String
    Public IDVDataColumnHeader As String
    Public IDVDataColumnSelectAsName As String

    'crosstab col
    Private myIDVCrosstabColumnID As Integer
    Private myIDVCrosstabColumnKey As Integer
    Private myIDVCrosstabColumnObjectAliasKey As String
    Public IDVCrosstabColumnHeader As String
    Public IDVCrosstabColumnSelectAsName As String

    Private myValueFunction As String
    Private myValueFormat As String

#Region " Property Accessors "

    Public Property ID() As Integer
        Get
            Return myID
        End Get
        Set(ByVal value As Integer)
            myID = value
        End Set
    End Property
    Public Property ChartType() As String
        Get
            Return myChartType
        End Get
        Set(ByVal value As String)
            myChartType = value
        End Set
    End Property
    Public Property DataColumnID() As Integer
        Get
            Return myDataColumnID
        End Get
        Set(ByVal value As Integer)
            myDataColumnID = value
        End Set
    End Property
    Public Property DataColumnKey() As Integer
        Get
            Return myDataColumnKey
        End Get
        Set(ByVal value As Integer)
            myDataColumnKey = value
        End Set
    End Property
    Public Property DataColumnObjectAliasKey() As String
        Get
            Return myDataColumnObjectAliasKey
        End Get
        Set(ByVal value As String)
            myDataColumnObjectAliasKey = value
        End Set
    End Property


    Public Property LabelColumnID() As Integer
        Get
            Return myLabelColumnID
        End Get
        Set(ByVal value As Integer)
            myLabelColumnID = value
        End Set
    End Property
    Public Property LabelColumnKey() As Integer
        Get
            Return myLabelColumnKey
        End Get
        Set(ByVal value As Integer)
            myLabelColumnKey = value
        End Set
    End Property

    Public Property LabelColumnObjectAliasKey() As String
        Get
            Return myLabelColumnObjectAliasKey
        End Get
        Set(ByVal value As String)
            myLabelColumnObjectAliasKey = value
        End Set
    End Property
    Public Property Title() As String
        Get
            Return myTitle
        End Get
        Set(ByVal value As String)
            myTitle = value
        End Set
    End Property
    ''' <summary>
    ''' Size is free text and is stored without any parsing or validation.
    ''' </summary>
    Public Property Size() As String
        Get
            Return mySize
        End Get
        Set(ByVal value As String)
            mySize = value
        End Set
    End Property

    Public Property Is3D() As Boolean
        Get
            Return myIs3D
        End Get
        Set(ByVal value As Boolean)
            myIs3D = value
        End Set
    End Property

    Public Property UseRelevance() As Boolean
        Get
            Return myUseRelevance
        End Get
        Set(ByVal value As Boolean)
            myUseRelevance = value
        End Set
    End Property

    Public Property RelevanceType() As String
        Get
            Return myRelevanceType
        End Get
        Set(ByVal value As String)
            ' Matching ignores case, and the caller's own spelling is kept. For example,
            ' "percentageOfValues" is stored exactly as passed, while "Top" or an empty string is
            ' replaced by "NumberOfRows". Code reading this value later should compare it
            ' case-insensitively. VB treats a Nothing string as equal to String.Empty, so
            ' assigning Nothing also falls back to the default before ToLower is reached.
            ' InvariantCulture keeps the comparison independent of the current culture's casing
            ' rules.
            If value = String.Empty OrElse (value.ToLower(System.Globalization.CultureInfo.InvariantCulture) <> "numberofrows" And value.ToLower(System.Globalization.CultureInfo.InvariantCulture) <> "percentageofvalues") Then
                myRelevanceType = DEFAULT_RELEVANCE_TYPE
            Else
                myRelevanceType = value
            End If
        End Set
    End Property

    Public Property RelevanceValue() As Integer
        Get
            Return myRelevanceValue
        End Get
        Set(ByVal value As Integer)
            'these values would be given by user and not verified, so we need to enforce that all values are between 1 - 99
            If value < 1 Then
                value = 1
            End If
            If value > 99 Then
                value = 99
            End If
            myRelevanceValue = value
        End Set
    End Property

    Public Property ShowChartValues() As Boolean
        Get
            Return myShowChartValues
        End Get
        Set(ByVal value As Boolean)
            myShowChartValues = value
        End Set
    End Property

    Public Property IDVType() As String
        Get
            Return myIDVType
        End Get
        Set(ByVal value As String)
            myIDVType = value
        End Set
    End Property

    Public Property IDVLabelColumnID() As Integer
        Get
            Return myIDVLabelColumnID
        End Get
        Set(ByVal value As Integer)
            myIDVLabelColumnID = value
        End Set
    End Property
    Public Property IDVLabelColumnKey() As Integer
        Get
            Return myIDVLabelColumnKey
        End Get
        Set(ByVal value As Integer)
            myIDVLabelColumnKey = value
        End Set
    End Property

    Public Property IDVLabelColumnObjectAliasKey() As String
        Get
            Return myIDVLabelColumnObjectAliasKey
        End Get
        Set(ByVal value As String)
            myIDVLabelColumnObjectAliasKey = value
        End Set
    End Property
    Public Property IDVDataColumnID() As Integer
        Get
            Return myIDVDataColumnID
        End Get
        Set(ByVal value As Integer)
            myIDVDataColumnID = value
        End Set
    End Property
    Public Property IDVDataColumnKey() As Integer
        Get
            Return myIDVDataColumnKey
        End Get
        Set(ByVal value As Integer)
            myIDVDataColumnKey = value
        End Set
    End Property

    Public Property IDVDataColumnObjectAliasKey() As String
        Get
            Return myIDVDataColumnObjectAliasKey
        End Get
        Set(ByVal value As String)
            myIDVDataColumnObjectAliasKey = value
        End Set
    End Property
    Public Property IDVCrosstabColumnID() As Integer
        Get
            Return myIDVCrosstabColumnID
        End Get
        Set(ByVal value As Integer)
            myIDVCrosstabColumnID = value
        End Set
    End Property
    Public Property IDVCrosstabColumnKey() As Integer
        Get
            Return myIDVCrosstabColumnKey
        End Get
        Set(ByVal value As Integer)
            myIDVCrosstabColumnKey = value
        End Set
    End Property

    Public Property IDVCrosstabColumnObjectAliasKey() As String
        Get
            Return myIDVCrosstabColumnObjectAliasKey
        End Get
        Set(ByVal value As String)
            myIDVCrosstabColumnObjectAliasKey = value
        End Set
    End Property

    Public Property ValueFunction() As String
        Get
            Return myValueFunction
        End Get
        Set(ByVal value As String)
            myValueFunction = value
        End Set
    End Property

    ''' <summary>
    ''' The value is stored and returned as is. It is not passed through ahUtility.TranslatedFormat,
    ''' unlike the format getters on CrosstabMetadata.
    ''' </summary>
    Public Property ValueFormat() As String
        Get
            Return myValueFormat
        End Get
        Set(ByVal Value As String)
            myValueFormat = Value
        End Set
    End Property

#End Region

End Class
