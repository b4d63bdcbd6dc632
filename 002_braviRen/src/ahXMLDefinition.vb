' Holds serializable definition objects for charts, heatmaps, labels, images, sort columns and
' printable pages, plus shared helpers that build data source objects from metadata rows.
' ChartDimensions reads explicit sizes and borders from an XML element and can overwrite them with
' a named Small, Medium or Large preset. GetSize and GetSizePie map the current values back to a
' preset name, or "Custom" when they don't match. In SharedFunctions, CreateDataSourceObject
' builds an object, calls AddDSObjectColumn for each column row, and that method calls
' SimpleAddDSObjectColumn before attaching the column to its parent.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml
Imports rdUserGroupCommonAPIserver
Imports System.Web
Imports ahTaskScheduler



''' <summary>
''' Chart width, height, four borders and pie radius. The Set methods write preset values and the
''' Get methods recognise them, so any literal changed in SetSize or SetSizePie must also change in
''' GetSize or GetSizePie, or saved presets will read back as "Custom".
''' </summary>
<Serializable()> Public Class ChartDimensions
    Public Const DEFAULT_SMALL_CHART_WIDTH As Single = 450
    Public Const DEFAULT_MEDIUM_CHART_WIDTH As Single = 550
    Public Const DEFAULT_LARGE_CHART_WIDTH As Single = 650
    Public Const DEFAULT_SMALL_CHART_HEIGHT As Single = 300
    Public Const DEFAULT_MEDIUM_CHART_HEIGHT As Single = 400
    Public Const DEFAULT_LARGE_CHART_HEIGHT As Single = 500
    Public Const DEFAULT_SMALL_PIE_RADIUS As Integer = 90
    Public Const DEFAULT_MEDIUM_PIE_RADIUS As Integer = 130
    Public Const DEFAULT_LARGE_PIE_RADIUS As Integer = 170
    Public Const DEFAULT_PIE_SL_BORDERLEFT As Single = 180
    Public Const DEFAULT_CHART_BORDERLEFT As Single = 100
    Public Const DEFAULT_PIE_BORDERTOP As Single = 70
    Public Const DEFAULT_CHART_BORDERTOP As Single = 20
    Public Const DEFAULT_CHART_BORDERRIGHT As Single = 55
    Public Const DEFAULT_CHART_BORDEBOTTOM As Single = 130
    ''' <summary>
    ''' A new instance starts at the medium size with standard borders, so GetSize returns "Medium"
    ''' for it when there is no legend, title or secondary axis. GetSizePie returns "Custom",
    ''' because the top border is 20 rather than the pie value of 70.
    ''' </summary>
    Private myChartWidth As Single = DEFAULT_MEDIUM_CHART_WIDTH
    Private myChartHeight As Single = DEFAULT_MEDIUM_CHART_HEIGHT
    Private myChartBorderLeft As Single = DEFAULT_CHART_BORDERLEFT
    Private myChartBorderRight As Single = DEFAULT_CHART_BORDERRIGHT
    Private myChartBorderTop As Single = DEFAULT_CHART_BORDERTOP
    Private myChartBorderBottom As Single = DEFAULT_CHART_BORDEBOTTOM
    Private myPieRadius As Integer = DEFAULT_MEDIUM_PIE_RADIUS

    Public Property ChartWidth() As Single
        Get
            Return myChartWidth
        End Get
        Set(ByVal value As Single)
            myChartWidth = value
        End Set
    End Property


    Public Property ChartHeight() As Single
        Get
            Return myChartHeight
        End Get
        Set(ByVal value As Single)
            myChartHeight = value
        End Set
    End Property


    Public Property ChartBorderLeft() As Single
        Get
            Return myChartBorderLeft
        End Get
        Set(ByVal value As Single)
            myChartBorderLeft = value
        End Set
    End Property


    Public Property ChartBorderTop() As Single
        Get
            Return myChartBorderTop
        End Get
        Set(ByVal value As Single)
            myChartBorderTop = value
        End Set
    End Property


    Public Property ChartBorderRight() As Single
        Get
            Return myChartBorderRight
        End Get
        Set(ByVal value As Single)
            myChartBorderRight = value
        End Set
    End Property


    Public Property ChartBorderBottom() As Single
        Get
            Return myChartBorderBottom
        End Get
        Set(ByVal value As Single)
            myChartBorderBottom = value
        End Set
    End Property


    Public Property PieRadius() As Integer
        Get
            Return myPieRadius
        End Get
        Set(ByVal value As Integer)
            myPieRadius = value
        End Set
    End Property


    ''' <summary>
    ''' Each attribute that is present replaces its field; an absent attribute yields an empty
    ''' string and leaves the field as it was. CInt throws on non-numeric text and rounds fractions
    ''' before the value is stored in a Single.
    ''' </summary>
    Public Sub GetDimensions(ByRef ele As XmlElement, ByVal UseLegend As Boolean, ByVal LegendPosition As String, ByVal HasTitle As Boolean, ByVal ShowSecondaryAxis As Boolean)

        Dim myVal As String

        myVal = ele.GetAttribute("ChartWidth")
        If myVal <> String.Empty Then
            myChartWidth = CInt(myVal)
        End If

        myVal = ele.GetAttribute("ChartHeight")
        If myVal <> String.Empty Then
            myChartHeight = CInt(myVal)
        End If

        myVal = ele.GetAttribute("ChartBorderLeft")
        If myVal <> String.Empty Then
            myChartBorderLeft = CInt(myVal)
        End If

        myVal = ele.GetAttribute("ChartBorderTop")
        If myVal <> String.Empty Then
            myChartBorderTop = CInt(myVal)
        End If

        myVal = ele.GetAttribute("ChartBorderRight")
        If myVal <> String.Empty Then
            myChartBorderRight = CInt(myVal)
        End If


        myVal = ele.GetAttribute("ChartBorderBottom")
        If myVal <> String.Empty Then
            myChartBorderBottom = CInt(myVal)
        End If

        myVal = ele.GetAttribute("PieRadius")
        If myVal <> String.Empty Then
            myPieRadius = CInt(myVal)
        End If

        Dim ChartSize As String = ele.GetAttribute("Size")

        ' Applying a preset overwrites the borders read above, so explicit values survive only
        ' when Size is empty or "Custom". A Size such as "Huge" still goes to SetSize or
        ' SetSizePie, which reset the borders but match no size case, so width and height stay as
        ' read. The element's Type attribute chooses the pie layout.
        If ChartSize <> String.Empty AndAlso ChartSize <> "Custom" AndAlso ChartSize <> "Custom" Then
            myVal = ele.GetAttribute("Type")
            If myVal = "Pie" Then
                SetSizePie(UseLegend, LegendPosition, ChartSize)
            Else
                SetSize(UseLegend, LegendPosition, HasTitle, ChartSize, ShowSecondaryAxis)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a preset name only when the state equals what SetSizePie would produce. The top
    ''' border must be 70, width and height must form a preset pair, the left border must fit the
    ''' legend layout, and the radius must equal the preset radius. Right and bottom borders are not
    ''' compared.
    ''' </summary>
    Public Function GetSizePie(ByVal UseLegend As Boolean, ByVal LegendPosition As String) As String
        Dim SizeStr As String = "Custom"
        Dim bSameSize As Boolean = (myChartBorderTop = DEFAULT_PIE_BORDERTOP)


        If (bSameSize) Then
            Dim sChartSize As String = String.Empty
            Dim iRadius As Integer = 0
            If myChartWidth = DEFAULT_SMALL_CHART_WIDTH AndAlso myChartHeight = DEFAULT_SMALL_CHART_HEIGHT Then
                sChartSize = "Small"
                iRadius = DEFAULT_SMALL_PIE_RADIUS
            ElseIf myChartWidth = DEFAULT_MEDIUM_CHART_WIDTH AndAlso myChartHeight = DEFAULT_MEDIUM_CHART_HEIGHT Then
                sChartSize = "Medium"
                iRadius = DEFAULT_MEDIUM_PIE_RADIUS
            ElseIf myChartWidth = DEFAULT_LARGE_CHART_WIDTH AndAlso myChartHeight = DEFAULT_LARGE_CHART_HEIGHT Then
                sChartSize = "Large"
                iRadius = DEFAULT_LARGE_PIE_RADIUS
            End If

            ' Worked example, Medium with a bottom legend: iRadius is 130 - 10 = 120, and
            ' SetSizePie would have stored radius 120 and left border (550 - 240) / 2 = 155. Both
            ' checks pass, so the result is "Medium".
            If sChartSize <> String.Empty Then
                If (UseLegend) Then
                    If (LegendPosition = "Side") Then
                        If myChartBorderLeft <> DEFAULT_PIE_SL_BORDERLEFT Then bSameSize = False
                    Else
                        iRadius = iRadius - 10
                        If (myChartBorderLeft <> (myChartWidth - 2 * myPieRadius) / 2) Then bSameSize = False
                    End If
                Else
                    If (myChartBorderLeft <> (myChartWidth - 2 * myPieRadius) / 2) Then bSameSize = False
                End If
                If bSameSize AndAlso myPieRadius = iRadius Then SizeStr = sChartSize
            End If
        End If

        Return SizeStr
    End Function


    ''' <summary>
    ''' Compares against the literals SetSize writes. The right border must be 105 with a secondary
    ''' axis and 55 without, and the top border 60 with a title and 20 without. A side legend needs
    ''' left 200 and bottom 130, and a bottom legend needs bottom 230 and left 100. Without a
    ''' legend, left and bottom borders are not checked. Example: 650 by 500 with a title, a side
    ''' legend and no secondary axis needs right 55, top 60, left 200 and bottom 130, giving
    ''' "Large".
    ''' </summary>
    Public Function GetSize(ByVal UseLegend As Boolean, ByVal LegendPosition As String, ByVal HasTitle As Boolean, ByVal UseSecondaryAxis As Boolean) As String
        Dim SizeStr As String = "Custom"
        ' And binds tighter than Or, so each bracketed pair tests one axis case against its
        ' expected right border.
        Dim bSameSize As Boolean = (UseSecondaryAxis And myChartBorderRight = 105) Or _
                                   (Not UseSecondaryAxis And myChartBorderRight = DEFAULT_CHART_BORDERRIGHT)

        If (bSameSize) Then
            bSameSize = (HasTitle And myChartBorderTop = 60) Or _
                                       (Not HasTitle And myChartBorderTop = DEFAULT_CHART_BORDERTOP)


            If bSameSize Then
                If (UseLegend) Then
                    If (LegendPosition = "Side") Then
                        bSameSize = (myChartBorderLeft = 200 AndAlso myChartBorderBottom = DEFAULT_CHART_BORDEBOTTOM)
                    Else
                        bSameSize = (myChartBorderBottom = 230 AndAlso myChartBorderLeft = DEFAULT_CHART_BORDERLEFT)
                    End If

                End If
            End If

            If bSameSize Then

                If myChartWidth = DEFAULT_SMALL_CHART_WIDTH AndAlso myChartHeight = DEFAULT_SMALL_CHART_HEIGHT Then
                    SizeStr = "Small"
                ElseIf myChartWidth = DEFAULT_MEDIUM_CHART_WIDTH AndAlso myChartHeight = DEFAULT_MEDIUM_CHART_HEIGHT Then
                    SizeStr = "Medium"
                ElseIf myChartWidth = DEFAULT_LARGE_CHART_WIDTH AndAlso myChartHeight = DEFAULT_LARGE_CHART_HEIGHT Then
                    SizeStr = "Large"
                End If
            End If
        End If

        Return SizeStr
    End Function


    ''' <summary>
    ''' Resets the right, bottom and top borders to the pie defaults, applies the preset size and
    ''' radius, then derives the left border from the final radius. A Size matching no case keeps
    ''' the current width, height and radius.
    ''' </summary>
    Public Sub SetSizePie(ByVal UseLegend As Boolean, ByVal LegendPosition As String, ByVal Size As String)
        myChartBorderRight = DEFAULT_CHART_BORDERRIGHT
        myChartBorderBottom = DEFAULT_CHART_BORDEBOTTOM
        myChartBorderTop = DEFAULT_PIE_BORDERTOP
        Select Case Size
            Case "Small"
                myChartWidth = DEFAULT_SMALL_CHART_WIDTH
                myChartHeight = DEFAULT_SMALL_CHART_HEIGHT
                myPieRadius = DEFAULT_SMALL_PIE_RADIUS
            Case "Medium"
                myChartWidth = DEFAULT_MEDIUM_CHART_WIDTH
                myChartHeight = DEFAULT_MEDIUM_CHART_HEIGHT
                myPieRadius = DEFAULT_MEDIUM_PIE_RADIUS
            Case "Large"
                myChartWidth = DEFAULT_LARGE_CHART_WIDTH
                myChartHeight = DEFAULT_LARGE_CHART_HEIGHT
                myPieRadius = DEFAULT_LARGE_PIE_RADIUS

        End Select


        If UseLegend Then

            If (LegendPosition = "Side") Then
                myChartBorderLeft = DEFAULT_PIE_SL_BORDERLEFT
            Else
                ' A bottom legend shrinks the pie by 10 before centring it. With an unmatched
                ' Size, the reduction applies to the current radius, not a preset one.
                myPieRadius -= 10
                ' Centres the pie horizontally. For example, Medium with a bottom legend gives
                ' radius 120 and left border (550 - 240) / 2 = 155.
                myChartBorderLeft = (myChartWidth - 2 * myPieRadius) / 2
            End If
        Else
            ' With no legend the preset radius is centred unchanged. For example, Small gives (450
            ' - 180) / 2 = 135.
            myChartBorderLeft = (myChartWidth - 2 * myPieRadius) / 2
        End If
    End Sub

    ''' <summary>
    ''' Borders are reset first, then adjusted for title, legend and secondary axis. Width and
    ''' height are set last, and only for a recognised preset. A side legend widens the left border;
    ''' any other legend position deepens the bottom border instead.
    ''' </summary>
    Public Sub SetSize(ByVal UseLegend As Boolean, ByVal LegendPosition As String, ByVal HasTitle As Boolean, ByVal Size As String, ByVal UseSecondaryAxis As Boolean)

        myChartBorderRight = DEFAULT_CHART_BORDERRIGHT
        myChartBorderLeft = DEFAULT_CHART_BORDERLEFT
        myChartBorderBottom = DEFAULT_CHART_BORDEBOTTOM

        If HasTitle Then
            myChartBorderTop = 60
        Else
            myChartBorderTop = DEFAULT_CHART_BORDERTOP
        End If


        If UseLegend Then

            If (LegendPosition = "Side") Then
                myChartBorderLeft = 200
            Else
                myChartBorderBottom = 230
            End If
        End If

        If UseSecondaryAxis Then
            myChartBorderRight = 105
        End If

        Select Case Size
            Case "Small"
                myChartWidth = DEFAULT_SMALL_CHART_WIDTH
                myChartHeight = DEFAULT_SMALL_CHART_HEIGHT

            Case "Medium"
                myChartWidth = DEFAULT_MEDIUM_CHART_WIDTH
                myChartHeight = DEFAULT_MEDIUM_CHART_HEIGHT

            Case "Large"
                myChartWidth = DEFAULT_LARGE_CHART_WIDTH
                myChartHeight = DEFAULT_LARGE_CHART_HEIGHT
        End Select


    End Sub
End Class

''' <summary>
''' A titled group of rows. The row list is created with the instance, so rows can be added without
''' further setup.
''' </summary>
<Serializable()> Public Class QuickTip
    Public ID As String
    Public Title As String
    Public QuickTipRows As New List(Of QuickTipRow)

End Class
<Serializable()> Public Class QuickTipRow
    Public Value As String
    Public Caption As String
    Public ID As String
    Public Format As String
End Class

<Serializable()> Public Class ngXScale
    Public LowerBound As Single = -1
    Public UpperBound As Single = -1
    Public ScalingMode As String = String.Empty
    Public TickIncrement As String = String.Empty
End Class
<Serializable()> Public Class ngYScale
    Public LowerBound As Single = -1
    Public UpperBound As Single = -1
    Public TickDensity As Integer = -1
    Public LogScale As Integer = -1
    Public ZeroAffinity As Decimal = -1
End Class

<Serializable()> Public Class Heatmap
    Public Title As String
    Public Size As String
    Public LabelColumn As AHDataSourceColumn
    Public LabelColumnCaption As String

    Public ColorColumn As AHDataSourceColumn
    Public ColorColumnCaption As String
    Public ColorAggregate As String = ""

    Public SizeColumn As AHDataSourceColumn
    Public SizeColumnCaption As String
    Public SizeAggregate As String = ""


    '' Color params
    Public LeftColor As String = "Crimson"
    Public RightColor As String = "Green"
    Public CenterColor As String = "Yellow"

    ' Formats
    Private myLabelFormat As String
    ''' <summary>
    ''' The getter passes the stored format through ahUtility.TranslatedFormat on every read, while
    ''' the setter stores the raw value, so a read can differ from what was assigned. ColorFormat
    ''' and SizeFormat behave the same way.
    ''' </summary>
    Public Property LabelFormat() As String
        Get
            Return ahUtility.TranslatedFormat(myLabelFormat)
        End Get
        Set(ByVal value As String)
            myLabelFormat = value
        End Set
    End Property


    Private myColorFormat As String
    Public Property ColorFormat() As String
        Get
            Return ahUtility.TranslatedFormat(myColorFormat)
        End Get
        Set(ByVal value As String)
            myColorFormat = value
        End Set
    End Property


    Private mySizeFormat As String
    Public Property SizeFormat() As String
        Get
            Return ahUtility.TranslatedFormat(mySizeFormat)
        End Get
        Set(ByVal value As String)
            mySizeFormat = value
        End Set
    End Property


    '' Link params
    Public Linked As Boolean = False
    Public LinkColumnID As Integer = 0
    Public LinkURL As String = ""
    Public alLinkParams As ArrayList
    Public LinkFrame As String
    Public AllowResizing As Boolean

End Class

<Serializable()> Public Class ngLabel
    Public Caption As String
    Public LabelType As String = "Simple"
    Public AppearanceID As Integer = 0
    Public Appearance As String
    Public AppearanceBroken As Boolean = False
End Class


<Serializable()> Public Class ngImage

    Enum ImageMethod
        URL
        FILE
    End Enum
    Public ImageURL As String = ""
    Public ImageType As ImageMethod = ImageMethod.FILE
    Public Appearance As String = ""
    Public AppearanceID As Integer = 0
    Public AppearanceBroken As Boolean = False

End Class

<Serializable()> Public Class OrderColumn
    Public Key As Integer
    Public DataColumn As AHDataSourceColumn
    Public Direction As String
    Public RowOrder As Integer

    ''' <summary>
    ''' Orders OrderColumn items by RowOrder through the non-generic IComparer, for use with
    ''' collections such as ArrayList. Each argument is cast to OrderColumn, so any other element
    ''' type throws InvalidCastException.
    ''' </summary>
    Public Class OrderColumnComparer
        Implements IComparer

        Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' RowOrder values are integers, so the invariant culture has no effect on the
            ' ordering; it only fixes the comparer's culture.
            Return (New Comparer(System.Globalization.CultureInfo.InvariantCulture)).Compare(CType(x, OrderColumn).RowOrder, CType(y, OrderColumn).RowOrder)
        End Function
    End Class

End Class
Public Class SharedFunctions
    Private Const BRCT_OPN As String = "«"
    Private Const BRCT_CLS As String = "»"

    ''' <summary>
    ''' Copies identity fields from a metadata row; the row must contain every column named here.
    ''' CInt on a DBNull ObjectID throws. The alias goes through SetObjectAlias rather than a plain
    ''' field assignment.
    ''' </summary>
    Public Shared Function SimpleCreateDSObject(ByRef dr As DataRow, ByRef DB As DatabaseConnection) As AHDataSourceObject
        Dim dso As New AHDataSourceObject
        dso.Database = DB
        dso.ObjectID = CInt(dr("ObjectID"))
        dso.ObjectKey = dr("ObjectKey").ToString
        dso.ObjectSchema = dr("ObjectSchema").ToString
        dso.ObjectName = dr("ObjectName").ToString
        dso.SetObjectAlias(dr("ObjectAlias").ToString)
        dso.ObjectDefinition = dr("Definition").ToString
        Return dso
    End Function

    ''' <summary>
    ''' Sets the parent reference but does not add the column to the parent's collection;
    ''' AddDSObjectColumn does that step.
    ''' </summary>
    Public Shared Function SimpleAddDSObjectColumn(ByRef obj As AHDataSourceObject, ByRef dr As DataRow) As AHDataSourceColumn
        Dim dsc As New AHDataSourceColumn
        dsc.ColumnID = CInt(dr("ColumnID"))
        dsc.ParentObject = obj
        dsc.SetColumnAlias(dr("ColumnAlias").ToString)
        dsc.ColumnName = dr("ColumnName").ToString
        Return dsc
    End Function

    ''' <summary>
    ''' Type codes "C", "S" and "CU" return the matching object already held by the DataStructure,
    ''' without reading the rest of the row or its columns. Any other code builds a new object: it
    ''' loads the object's columns from DBInfo, applies admin parameters once the columns exist, and
    ''' for type "E" resolves a catalog primary object from the definition XML.
    ''' </summary>
    Friend Shared Function CreateDataSourceObject(ByRef DBInfo As ahMetadata, ByRef ds As DataStructure, ByRef dr As DataRow, ByVal DB As DatabaseConnection) As AHDataSourceObject

        Dim dso As AHDataSourceObject

        Select Case dr("ObjectType").ToString
            Case "C"
                Return ds.DSCalculatedObject
            Case "S"
                Return ds.DSStatisticalObject
            Case "CU"
                Return ds.DSCustomObject
            Case Else
                dso = SimpleCreateDSObject(dr, DB)
                dso.ObjectKey = dr("ObjectKey").ToString
                dso.ObjectLabel = dr("ObjectLabel").ToString
                dso.ObjectType = dr("ObjectType").ToString
                dso.RelationID = CInt(dr("JoinedByRelationID"))
                dso.RelationDirection = CInt(dr("JoinDirection"))
                ' Only the integer 1 sets Broken or Hidden; any other value leaves them false.
                dso.Broken = (CInt(dr("Deleted")) = 1)
                dso.Hidden = (CInt(dr("HideObject")) = 1)

                Dim dtTmpColumns As DataTable = DBInfo.SelectObjectColumns(CInt(dr("ObjectID")))

                Dim drTmpColumn As DataRow
                For Each drTmpColumn In dtTmpColumns.Rows
                    AddDSObjectColumn(dso, drTmpColumn)
                Next

                'set admin pars for object
                DBInfo.SetAdminParametersForObject(dso)


                If dso.ObjectType = "E" Then
                    Dim docDefinition As New Xml.XmlDocument
                    ' Clearing the resolver stops LoadXml from fetching external DTDs or entities.
                    ' LoadXml still throws XmlException on an empty or malformed definition.
                    docDefinition.XmlResolver = Nothing
                    docDefinition.LoadXml(dso.ObjectDefinition)
                    ' If the root element is not named DataSource, SelectSingleNode returns
                    ' Nothing, and that is what GetCatalogDefinitionObject receives.
                    Dim docRoot As Xml.XmlElement = CType(docDefinition.SelectSingleNode("DataSource"), XmlElement)
                    dso.CatalogPrimaryObject = DBInfo.GetCatalogDefinitionObject(docRoot, "")
                End If


        End Select
        Return dso

    End Function


    ''' <summary>
    ''' Fills in the display and link settings, marks every column Restricted, chooses the column
    ''' kind from the ColumnType code, then attaches the column to obj and returns it. The row must
    ''' also contain each column read below, and the integer columns must not be DBNull.
    ''' </summary>
    Public Shared Function AddDSObjectColumn(ByRef obj As AHDataSourceObject, ByRef dr As DataRow, Optional ByVal OriginalColumnID As Integer = 0) As AHDataSourceColumn
        Dim ColumnDef As String

        Dim drCol As AHDataSourceColumn = SimpleAddDSObjectColumn(obj, dr)
        With drCol
            .ColumnExplanation = dr("Explanation").ToString
            .ColumnLabel = dr("ColDesc").ToString
            .DataType = CType(CInt(dr("DataType")), OleDb.OleDbType)
            .DefaultAlignment = dr("Alignment").ToString
            .LinkRptID = CInt(dr("LinkRptID"))
            .LinkURL = dr("LinkURL").ToString
            .DefaultFormat = dr("DisplayFormat").ToString
            .Presentation = dr("Presentation").ToString
            .Broken = (CInt(dr("Deleted")) = 1)
            .Restricted = True

            'translated expressions are handled by ObjectManager objects (e.g. the metadata layer and UX.)
            'all processing here assumes a back-end ready definition
            'columns do not currently have the concept of a parameter explanation like objects do - those should never be translated.
            Select Case dr("ColumnType").ToString
                ' Mapping: "U" is user-defined and "E" extended, both with trimmed definitions;
                ' "C" and "CU" are calculated and "S" statistical, both untrimmed. Any other code
                ' is a plain database column whose definition is just its column name.
                Case "U"
                    .ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED
                    ColumnDef = dr("Definition").ToString.Trim
                    'all columns needing translation move their logic into the metadata object.
                    .ColumnDefinition = ColumnDef
                Case "E"
                    .ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_EXTENDED
                    .ColumnDefinition = dr("Definition").ToString.Trim
                Case "C", "CU"
                    .ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED
                    .ColumnDefinition = dr("Definition").ToString
                Case "S"
                    .ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL
                    ' The ExplanationID number is cast straight to the StatisticalFunction enum
                    ' with no range check, so an unknown number gives an undefined enum value
                    ' rather than an error.
                    .FunctionType = CType(CInt(dr("ExplanationID").ToString), AHDataSourceColumn.StatisticalFunction)
                    .ColumnDefinition = dr("Definition").ToString
                Case Else
                    .ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_DATABASE
                    .ColumnDefinition = dr("ColumnName").ToString
            End Select
        End With
        obj.AddColumn(drCol)

        Return drCol
    End Function

End Class

''' <summary>
''' Page settings for printing. Orientation defaults to PORTRAIT, the first enum member, and
''' ShowPageNumber defaults to False.
''' </summary>
<Serializable()> Public Class PrintablePage

    Enum PageOrientation
        PORTRAIT
        LANDSCAPE
    End Enum

    Public PaperSize As PaperType
    Public Orientation As PageOrientation
    Public ShowPageNumber As Boolean

End Class
