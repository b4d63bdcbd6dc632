' Models the filter parameters of a report and renders each runtime parameter as XML report
' markup. RuntimeParameter turns one parameter into a Division of Label elements, either inside a
' table Column or stacked directly, and adds a second "and" value pair for BETWEEN operators.
' ngParameter holds a parameter's column, operator, caption and an ArrayList of ngParamValue
' entries. ngParameterCollection keeps the parameters in display sequence and rewrites their Order
' values as they are added or moved. Session parameters and cascade-filter bindings are plain
' holders kept alongside them.
Imports System.Data.OleDb
Imports ahDataStore
Imports ahUtility
Imports System.Xml

Partial Public Class NewReportBuilder

    Partial Private Class RuntimeParameter

        ''' <summary>
        ''' 13.99.11 changed 4th argument from 2 smaller bools to an int
        ''' Used to generate runtime parameters in NG reports
        ''' </summary>
        ''' <param name="bUseTable">Flag indicating columns need to be added</param>
        ''' <param name="bExtraColumn">added because 0/1 and false does not accomodate the second column
        ''' as it comes at end, after caption, so both aren't really beginning.</param>
        ''' <param name="iCol">0-based</param>
        Friend Function ToXMLNonAskParam(ByVal bUseTable As Boolean, ByVal bExtraColumn As Boolean, ByVal iRow As Integer, ByRef iCol As Integer) As XmlElement
            ' Builds the XML for one parameter that is shown rather than asked for. It appends, in
            ' order: the caption label, the value label, an " and " label plus a second value
            ' label when the operator is BETWEEN or NOT BETWEEN, and a closing-parenthesis label.
            ' All of them go into one container element, and the outer Division is returned to the
            ' caller.
            Dim oColumn As XmlElement = Nothing
            Dim oReportParameter As XmlElement
            Dim oLabel As XmlElement
            Dim oParameter As XmlElement
            Dim oParaSecondLabel As XmlElement
            Dim oParaSecondParameter As XmlElement

            ' The outer Division always gets the ID "div" followed by sID, whether or not a table
            ' cell is nested inside it.
            oReportParameter = xmlRpt.CreateElement("Division")
            oReportParameter.SetAttribute("ID", String.Concat("div", sID))

            'If we're dealing with a table, place the parameter and its label into a cell, otherwise just stack them in the Division
            If bUseTable Then
                oColumn = xmlRpt.CreateElement("Column")
                oColumn.SetAttribute("Class", "paramColumn")
                ' The cell ID joins the row and the current column index, so iRow 2 and iCol 0
                ' give "c2_0". Because iCol is ByRef and is incremented right after, the caller's
                ' next cell in that row gets index 1 without extra bookkeeping.
                oColumn.SetAttribute("ID", String.Concat("c", iRow.ToString(), "_", iCol.ToString()))
                iCol += 1
                ' The second SetAttribute on "Class" replaces "paramColumn", so a cell flagged as
                ' extra ends up with only "paramSmallColumn". The flag has no effect when
                ' bUseTable is False.
                If bExtraColumn Then oColumn.SetAttribute("Class", "paramSmallColumn")
                oReportParameter.AppendChild(oColumn)
            Else
                ' Without a table, oColumn is the Division itself, so every AppendChild below
                ' lands directly in the Division.
                oColumn = oReportParameter
            End If

            'Parameter caption
            oLabel = xmlRpt.CreateElement("Label")
            ' An open parenthesis is prefixed to the caption with a space between them, which lets
            ' grouped conditions show their bracket before the label. A Nothing or empty value
            ' leaves the caption unchanged.
            If Not String.IsNullOrEmpty(myOpenParentheses) Then
                oLabel.SetAttribute("Caption", String.Concat(myOpenParentheses, " ", sCaption))
            Else
                oLabel.SetAttribute("Caption", sCaption)
            End If
            oLabel.SetAttribute("Class", "paramCaption")

            ' For a range operator the caption label takes the "A" suffix, which pairs it with the
            ' "plbl…B" label added further down for the second bound.
            If myOperator.Syntax = "BETWEEN" Or myOperator.Syntax = "NOT BETWEEN" Then
                oLabel.SetAttribute("ID", "plbl" & sID & "A")
            Else
                oLabel.SetAttribute("ID", String.Concat("plbl", sID))
            End If
            oColumn.AppendChild(oLabel)

            'Runtime parameter itself

            oParameter = xmlRpt.CreateElement("Label")

            'In case of BETWEEN replace the RPX tag (where X is ID inside a collection)
            'with RPXA (like a first one).
            If myOperator.Syntax = "BETWEEN" Or myOperator.Syntax = "NOT BETWEEN" Then
                ' The caption is a Replace expression wrapped around the @Request token for the
                ' first bound, which substitutes ¶ with a comma in the displayed request value.
                ' The "A" suffix selects the first of the two request values that a range operator
                ' needs.
                oParameter.SetAttribute("ID", String.Format("p{0}A", sID))
                oParameter.SetAttribute("Caption", String.Format("=Replace(&quot;@Request.{0}A~&quot;,&quot;¶&quot;,&quot;,&quot;,1,100)", sID))
            Else
                oParameter.SetAttribute("ID", String.Concat("p", sID))
                oParameter.SetAttribute("Caption", String.Format("=Replace(&quot;@Request.{0}~&quot;,&quot;¶&quot;,&quot;,&quot;,1,100)", sID))
            End If
            oParameter.SetAttribute("Class", "txt")

            ' Only parameters whose data category is DateTime get the "Short Date" format. The
            ' second bound below receives the same format.
            If eDataCategory = DataCategory.DateTime Then
                oParameter.SetAttribute("Format", "Short Date")
            End If
            oColumn.AppendChild(oParameter)

            If myOperator.Syntax = "BETWEEN" Or myOperator.Syntax = "NOT BETWEEN" Then

                ' The " and " connector and the second value are only emitted for range operators,
                ' so a single-value parameter produces exactly two labels plus any parentheses.
                oParaSecondLabel = xmlRpt.CreateElement("Label")
                oParaSecondLabel.SetAttribute("Caption", " and ")
                oParaSecondLabel.SetAttribute("Class", "rtxtCaptionSmall")
                oParaSecondLabel.SetAttribute("ID", "plbl" & sID & "B")
                oColumn.AppendChild(oParaSecondLabel)

                ' Unlike the first bound, the second value's caption is the bare @Request token
                ' with the "B" suffix and no Replace wrapper.
                oParaSecondParameter = xmlRpt.CreateElement("Label")
                oParaSecondParameter.SetAttribute("ID", String.Concat("p", sID, "B"))
                'Singleton problem
                oParaSecondParameter.SetAttribute("Caption", String.Concat("@Request.", sID, "B~"))
                oParaSecondParameter.SetAttribute("Class", "txt")

                If eDataCategory = DataCategory.DateTime Then
                    oParaSecondParameter.SetAttribute("Format", "Short Date")
                End If
                oColumn.AppendChild(oParaSecondParameter)
            End If

            ' A closing parenthesis becomes its own label after all the values, so it prints after
            ' the second bound of a range as well. Compared with String.Empty, a Nothing value
            ' also skips this step, because VB treats Nothing as equal to an empty string.
            If myCloseParentheses <> String.Empty Then
                Dim oCloseParentheses As XmlElement = xmlRpt.CreateElement("Label")
                oCloseParentheses.SetAttribute("Caption", myCloseParentheses)
                oCloseParentheses.SetAttribute("Class", "paramCaption")
                oColumn.AppendChild(oCloseParentheses)
            End If


            ' The Division is returned, not the Column, so callers always receive the outer
            ' element even in table mode.
            Return oReportParameter
        End Function

        ''' <summary>
        ''' Produces the printable version of the same parameter. It uses a plain Division with no
        ''' ID, no table cell, no parentheses and no date format, and the caption label uses class
        ''' "rtxtCaption". The label IDs match those of ToXMLNonAskParam, so both renderings name
        ''' their elements the same way.
        ''' </summary>
        Friend Function ToPrintableXML() As XmlElement

            Dim opcReportParameter As XmlElement
            Dim oLabel As XmlElement
            Dim oParameter As XmlElement
            Dim oParaSecondLabel As XmlElement
            Dim oParaSecondParameter As XmlElement

            opcReportParameter = xmlRpt.CreateElement("Division")

            'Parameter caption
            oLabel = xmlRpt.CreateElement("Label")
            oLabel.SetAttribute("Caption", sCaption)
            oLabel.SetAttribute("Class", "rtxtCaption")

            If myOperator.Syntax = "BETWEEN" Or myOperator.Syntax = "NOT BETWEEN" Then
                oLabel.SetAttribute("ID", "plbl" & sID & "A")
            Else
                oLabel.SetAttribute("ID", String.Concat("plbl", sID))
            End If
            opcReportParameter.AppendChild(oLabel)

            'Runtime parameter itself

            oParameter = xmlRpt.CreateElement("Label")

            'In case of BETWEEN replace the RPX tag (where X is ID inside a collection)
            'with RPXA (like a first one).
            If myOperator.Syntax = "BETWEEN" Or myOperator.Syntax = "NOT BETWEEN" Then
                ' In the printable form the first bound of a range uses the bare @Request token.
                ' Only the single-value branch keeps the Replace expression.
                oParameter.SetAttribute("ID", String.Concat("p", sID, "A"))
                oParameter.SetAttribute("Caption", String.Concat("@Request.", sID, "A~"))
            Else
                oParameter.SetAttribute("ID", String.Concat("p", sID))
                oParameter.SetAttribute("Caption", String.Format("=Replace(&quot;@Request.{0}~&quot;,&quot;¶&quot;,&quot;,&quot;,1,100)", sID))
            End If
            oParameter.SetAttribute("Class", "txt")
            opcReportParameter.AppendChild(oParameter)

            If myOperator.Syntax = "BETWEEN" Or myOperator.Syntax = "NOT BETWEEN" Then

                oParaSecondLabel = xmlRpt.CreateElement("Label")
                oParaSecondLabel.SetAttribute("Caption", " and ")
                oParaSecondLabel.SetAttribute("Class", "rtxtCaptionSmall")
                oParaSecondLabel.SetAttribute("ID", String.Concat("plbl", sID, "B"))
                opcReportParameter.AppendChild(oParaSecondLabel)

                oParaSecondParameter = xmlRpt.CreateElement("Label")
                oParaSecondParameter.SetAttribute("ID", String.Concat("p", sID, "B"))
                oParaSecondParameter.SetAttribute("Caption", String.Concat("@Request.", sID, "B~"))
                oParaSecondParameter.SetAttribute("Class", "txt")
                opcReportParameter.AppendChild(oParaSecondParameter)
            End If

            Return opcReportParameter
        End Function
    End Class

    Public Enum ReportType As Integer
        SINGLE_REPORT = 0
        GROUPED_REPORT = 1
        SUB_REPORT = 2
        CHART = 3
        GROUPED_SUB_REPORT = 4
    End Enum

End Class
#Region "Parametri"
    ''' <summary>
    ''' One value of a parameter: either a literal string in Value or a data column in Column, with
    ''' ValueType telling ngParameter.Text which of the two to display.
    ''' </summary>
    <Serializable()>
    Public Class ngParamValue

        Private myValueType As E_ValueType
        Private myColumn As AHDataSourceColumn = Nothing
        Private myValue As String
        Private myCascadeFilterColumnId As Nullable(Of Integer)

        Public Property ValueType() As E_ValueType
            Get
                Return myValueType
            End Get
            Set(ByVal Value As E_ValueType)
                myValueType = Value
            End Set
        End Property
        ''' <summary>
        ''' Come colonna di DataStructure sul quale effettuare confronto con
        ''' il Parametro.
        ''' </summary>
        Public Property [Column]() As AHDataSourceColumn
            Get
                Return myColumn
            End Get
            Set(ByVal Value As AHDataSourceColumn)
                myColumn = Value
            End Set
        End Property

        Public Property Value() As String
            Get
                Return myValue
            End Get

            Set(ByVal Val As String)
                myValue = Val
            End Set
        End Property

        ''' <summary>
        ''' Builds the SQL text for the value's column, choosing the wrapper class by the kind of
        ''' column. It returns an empty string when no column is set.
        ''' </summary>
        Public ReadOnly Property Term() As String
            Get
                ' This local shadows the myValue field, so reading Term never changes the literal
                ' Value of the object.
                Dim myValue As String

                If Not (IsNothing(myColumn)) Then
                    'not nothing = column
                    If Not (IsNothing(myColumn.ParentObject)) AndAlso myColumn.ParentObject.ObjectType = "SP" Then
                        'a column of  a stored procedure
                        myValue = New SQLColumn(myColumn.UniqueColumnAlias, myColumn.DataType).Value
                    ElseIf myColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED Or
                       myColumn.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                        'a calculated column
                        myValue = New SQLCalculatedColumn(myColumn.ResolvedColumnDefinition, myColumn.DataType).Value
                    Else
                        'a normal data column
                        myValue = New SQLColumn(myColumn.ResolvedColumnDefinition, myColumn.DataType).Value
                    End If
                    Return myValue
                Else
                    Return String.Empty
                End If

            End Get
        End Property

        Public Property CascadeFilterColumnID() As Nullable(Of Integer)
            Get
                Return myCascadeFilterColumnId
            End Get
            Set(ByVal Value As Nullable(Of Integer))
                myCascadeFilterColumnId = Value
            End Set
        End Property

        Public Function MemberClone() As ngParamValue

            Dim poCloned As New ngParamValue

            ' MemberwiseClone makes a shallow copy, so the clone shares the same
            ' AHDataSourceColumn instance as the original.
            MemberClone = CType(Me.MemberwiseClone, ngParamValue)

        End Function

        Public Sub New()
            MyBase.New()
        End Sub

    End Class


    ''' <summary>
    ''' A report filter parameter. It holds the column to compare, the operator, the caption, its
    ''' values and the display settings. Order and Level are kept by ngParameterCollection, and
    ''' CompareTo sorts parameters by Level.
    ''' </summary>
    <Serializable()>
    Public Class ngParameter
        Implements IComparable(Of ngParameter)
        Public Enum ParameterDirection
            Input
            Output
            InputOutput

        End Enum
        Public Enum ParameterType
            Fixed
            Required
            RequiredEditable
        End Enum

        Private myID As Integer
        Private myCollectionID As Integer
        Private myDataStructureID As String
        Private myDbID As Integer
        Private myColumn As AHDataSourceColumn
        Private myCaption As String = String.Empty
        Private myOperator As ahOperator
        Private myBitCmd As String
        Private myControlType As String
        ''' <summary>
        ''' Display mode starts at 1, not 0, for a newly constructed parameter.
        ''' </summary>
        Private myParamDisplayMode As Byte = 1
        Private myAsk As Boolean
        Private myOfferAllOption As Boolean = False
        'Se per un parametro di tipo texboxDate è attivo il flag IgnoreTime, 
        'se ne ignora l'orario
        Private myIgnoreTime As Boolean = False
        Private myBroken As Boolean = False
        Private myCascadeFilterBinding As Dictionary(Of Integer, ahCascadeFilterLevelParam)
        Private myReqFilterObject As AHDataSourceObject = Nothing

        ''' <summary>
        ''' A new parameter is Fixed unless set otherwise. This default controls
        ''' RuntimeParameterName and where ngParameterCollection.Add(ngParameter) places the
        ''' parameter.
        ''' </summary>
        Private myParameterType As ParameterType = ParameterType.Fixed
        Private myParameterName As String = ""
        Private myParameterFriendlyName As String = ""
        Private myParameterDataType As System.Data.OleDb.OleDbType
        Private myParameterDirection As ParameterDirection
        ''' <summary>
        ''' Values is a public field and can be replaced wholesale, including with Nothing. The
        ''' Value and Text getters check for Nothing before reading it.
        ''' </summary>
        Public Values As New ArrayList
        Private myOrder As Integer = 0
        Private myLevel As Integer = 0

        ''' <summary>
        ''' Compares only Level, so sorting puts lower levels first, and parameters with equal
        ''' levels compare as equal whatever their Order.
        ''' </summary>
        Public Function CompareTo(ByVal other As ngParameter) As Integer Implements IComparable(Of ngParameter).CompareTo
            Return Me.Level.CompareTo(other.Level)
        End Function

        Property IgnoreTime() As Boolean
            Get
                Return myIgnoreTime
            End Get
            Set(ByVal Val As Boolean)
                myIgnoreTime = Val
            End Set
        End Property
        Property ID() As Integer
            Get
                Return myID
            End Get

            Set(ByVal Val As Integer)
                myID = Val
            End Set
        End Property

        Property CollectionID() As Integer
            Get
                Return myCollectionID
            End Get

            Set(ByVal Val As Integer)
                myCollectionID = Val
            End Set
        End Property
        Property DataStructureID() As String
            Get
                Return myDataStructureID
            End Get

            Set(ByVal Val As String)
                myDataStructureID = Val
            End Set
        End Property

        Property DbID() As Integer
            Get
                Return myDbID
            End Get

            Set(ByVal Val As Integer)
                myDbID = Val
            End Set
        End Property
        ReadOnly Property RuntimeParameterName() As String
            Get
                'Se il ParameterType è Fixed aggiungo RP altrimenti RP2
                If ParamType = ParameterType.Fixed Then
                    RuntimeParameterName = String.Concat("RP", myCollectionID.ToString(), "_", myID.ToString())
                Else
                    RuntimeParameterName = String.Concat("RP2_", myCollectionID.ToString(), "_", myID.ToString())
                End If
            End Get
        End Property
        ''' <summary>
        ''' Come colonna di DataStructure sul quale effettuare confronto con
        ''' il Parametro.
        ''' </summary>
        Property [Column]() As AHDataSourceColumn
            Get
                Return myColumn
            End Get
            Set(ByVal Value As AHDataSourceColumn)
                myColumn = Value
            End Set
        End Property
        ''' <summary>
        ''' Come stringa da inserire come etichetta della colonna corrispondente
        ''' nell'eventuale Report.
        ''' </summary>
        Property Caption() As String
            Get
                Return myCaption
            End Get
            Set(ByVal Value As String)
                myCaption = Value
            End Set
        End Property

        ''' <summary>
        ''' Reads the column label directly, so it needs Column to be set.
        ''' </summary>
        ReadOnly Property FriendlyName() As String
            Get
                Return myColumn.ColumnLabel
            End Get
        End Property
        ''' <summary>
        ''' The caption takes priority. Only an empty or Nothing caption falls back to the column's
        ''' qualified label, and that fallback needs a column.
        ''' </summary>
        ReadOnly Property ParamDisplayName() As String
            Get
                If Not String.IsNullOrEmpty(myCaption) Then
                    Return myCaption
                Else
                    Return myColumn.QualifiedLabel
                End If
            End Get
        End Property
        ''' <summary>
        ''' Come operatore da utilizzare nel confronto tra Column e Value.
        ''' AHDataSource supporta solo "=","<>", "like", ">", "<", ">=", "<=", 
        ''' </summary>
        Property [Operator]() As ahOperator
            Get
                Return myOperator
            End Get
            Set(ByVal Value As ahOperator)
                myOperator = Value
            End Set
        End Property

        Property RequiredFilterObject() As AHDataSourceObject
            Get
                Return myReqFilterObject
            End Get
            Set(ByVal Value As AHDataSourceObject)
                myReqFilterObject = Value
            End Set
        End Property

        ''' <summary>
        ''' Campi aggiunti per creazione plugin
        ''' </summary>
        Property ParamType() As ParameterType
            Get
                Return myParameterType
            End Get
            Set(ByVal Value As ParameterType)
                myParameterType = Value
            End Set
        End Property
        Property ParamName() As String
            Get
                Return myParameterName
            End Get
            Set(ByVal Value As String)
                myParameterName = Value
            End Set
        End Property
        Property ParamFriendlyName() As String
            Get
                Return myParameterFriendlyName
            End Get
            Set(ByVal Value As String)
                myParameterFriendlyName = Value
            End Set
        End Property

        Property ParamDataType() As System.Data.OleDb.OleDbType
            Get
                Return myParameterDataType
            End Get
            Set(ByVal Value As System.Data.OleDb.OleDbType)
                myParameterDataType = Value
            End Set
        End Property
        Property ParamDirection() As ParameterDirection
            Get
                Return myParameterDirection
            End Get
            Set(ByVal Value As ParameterDirection)
                myParameterDirection = Value
            End Set
        End Property

        Property [Value]() As String
            Get
                ' The first value is always index 0 of Values, and a missing list or an empty list
                ' reads as an empty string.
                If Values Is Nothing OrElse Values.Count < 1 Then
                    Return String.Empty
                Else
                    Return CType(Values(0), ngParamValue).Value
                End If
            End Get
            Set(ByVal Val As String)
                ' The setter inserts rather than replaces. Setting Value to "a" and then to "b"
                ' leaves Values as ["b", "a"], so the earlier value moves into the Value2 slot.
                Dim poVal As New ngParamValue
                poVal.Value = Val
                Values.Insert(0, poVal)
            End Set
        End Property
        Property Value2() As String
            Get
                If Values Is Nothing OrElse Values.Count < 2 Then
                    Return String.Empty
                Else
                    Return CType(Values(1), ngParamValue).Value
                End If
            End Get
            Set(ByVal Val As String)
                ' This inserts at index 1, which ArrayList only accepts when at least one value is
                ' already present. Otherwise Insert throws ArgumentOutOfRangeException. Existing
                ' values from index 1 onward shift right.
                Dim poVal As New ngParamValue
                poVal.Value = Val
                Values.Insert(1, poVal)
            End Set
        End Property
        ReadOnly Property Text() As String
            Get
                ' Text shows the display form of the first value. A column-typed value shows the
                ' column's qualified label, and any other value shows its raw string.
                If Values Is Nothing OrElse Values.Count < 1 Then
                    Return String.Empty
                Else
                    With CType(Values(0), ngParamValue)
                        If .ValueType = E_ValueType.EVT_DataColumn Then
                            Return .Column.QualifiedLabel
                        Else
                            Return .Value
                        End If
                    End With
                End If
            End Get
        End Property
        ReadOnly Property Text2() As String
            Get
                If Values Is Nothing OrElse Values.Count < 2 Then
                    Return String.Empty
                Else
                    With CType(Values(1), ngParamValue)
                        If .ValueType = E_ValueType.EVT_DataColumn Then
                            Return .Column.QualifiedLabel
                        Else
                            Return .Value
                        End If
                    End With
                End If
            End Get
        End Property


        ''' <summary>
        ''' Come operatore booleano di concatenazione del parametro con gli eventuali
        ''' altri parametri di una Select (nella forma attuale solo AND).
        ''' </summary>
        Property BitCmd() As String
            Get
                Return myBitCmd
            End Get
            Set(ByVal Value As String)
                myBitCmd = Value
            End Set
        End Property

        Property ControlType() As String
            Get
                Return myControlType
            End Get

            Set(ByVal Val As String)
                myControlType = Val
            End Set
        End Property

        Property ParamDisplayMode() As Byte
            Get
                Return myParamDisplayMode
            End Get
            Set(ByVal value As Byte)
                myParamDisplayMode = value
            End Set
        End Property

        Property Ask() As Boolean
            Get
                Return myAsk
            End Get

            Set(ByVal Val As Boolean)
                myAsk = Val
            End Set
        End Property

        Property Broken() As Boolean
            Get
                Return myBroken
            End Get
            Set(ByVal value As Boolean)
                myBroken = value
            End Set
        End Property
        Property OfferAllOption() As Boolean
            Get
                Return myOfferAllOption
            End Get

            Set(ByVal Val As Boolean)
                myOfferAllOption = Val
            End Set
        End Property
        'indica l'ordine del parametro nella collezione
        'solo per i parametri PuttyForm
        Property Order() As Integer
            Get
                Return myOrder
            End Get

            Set(ByVal Val As Integer)
                ' Negative orders are clamped to 0, so setting -3 stores 0. Level below applies
                ' the same clamp.
                If Val < 0 Then Val = 0
                myOrder = Val
            End Set
        End Property
        'indica il livello di importanza del parametro
        'quanto minore tanto maggiore la visibilità del parametro
        Property Level() As Integer
            Get
                Return myLevel
            End Get

            Set(ByVal Val As Integer)
                If Val < 0 Then Val = 0
                myLevel = Val
            End Set
        End Property
        Property CascadeFilterBinding() As Dictionary(Of Integer, ahCascadeFilterLevelParam)
            Get
                Return myCascadeFilterBinding
            End Get
            Set(ByVal value As Dictionary(Of Integer, ahCascadeFilterLevelParam))
                myCascadeFilterBinding = value
            End Set
        End Property

        Public Function MemberClone() As ngParameter

            Dim poCloned As New ngParameter

            ' This is a shallow copy, so the clone and the original share the same Values
            ' ArrayList, Column, Operator and CascadeFilterBinding dictionary. Adding a value
            ' through either one shows up in both.
            MemberClone = CType(Me.MemberwiseClone, ngParameter)

        End Function
        Public Sub New()
            MyBase.New()
        End Sub

    End Class

    ''' <summary>
    ''' A parameter for cascading choices. It pairs the column whose value is submitted with the
    ''' column that is displayed and a column to filter by, and CompareTo holds a comparison string
    ''' rather than a sort comparison.
    ''' </summary>
    <Serializable()>
    Public Class ahCascadeParameter

        Private myID As Integer
        Private myValueColumn As AHDataSourceColumn
        Private myDisplayColumn As AHDataSourceColumn
        Private myFilterColumn As AHDataSourceColumn
        Private myCompareTo As String
        Private myOrder As Integer = 0
        Private myLevel As Integer = 0

        Property ID() As Integer
            Get
                Return myID
            End Get
            Set(ByVal Val As Integer)
                myID = Val
            End Set
        End Property
        ReadOnly Property RuntimeParameterName() As String
            Get
                ' The name is "RCP" followed by the ID, so ID 4 gives "RCP4". Unlike ngParameter,
                ' the collection ID plays no part.
                RuntimeParameterName = String.Concat("RCP", myID)
            End Get
        End Property
        Property ValueColumn() As AHDataSourceColumn
            Get
                Return myValueColumn
            End Get
            Set(ByVal Value As AHDataSourceColumn)
                myValueColumn = Value
            End Set
        End Property
        Property DisplayColumn() As AHDataSourceColumn
            Get
                Return myDisplayColumn
            End Get
            Set(ByVal Value As AHDataSourceColumn)
                myDisplayColumn = Value
            End Set
        End Property
        Property FilterColumn() As AHDataSourceColumn
            Get
                Return myFilterColumn
            End Get
            Set(ByVal Value As AHDataSourceColumn)
                myFilterColumn = Value
            End Set
        End Property
        Property CompareTo() As String
            Get
                Return myCompareTo
            End Get
            Set(ByVal Value As String)
                myCompareTo = Value
            End Set
        End Property
        ReadOnly Property FriendlyName() As String
            Get
                ' Uses the value column's label, so ValueColumn must be set before this is read.
                Return myValueColumn.ColumnLabel
            End Get
        End Property
        'indica l'ordine del parametro nella collezione
        'solo per i parametri PuttyForm
        Property Order() As Integer
            Get
                Return myOrder
            End Get

            Set(ByVal Val As Integer)
                ' Same rule as in ngParameter: any negative order or level is stored as 0.
                If Val < 0 Then Val = 0
                myOrder = Val
            End Set
        End Property
        'indica il livello di importanza del parametro
        'quanto minore tanto maggiore la visibilità del parametro
        Property Level() As Integer
            Get
                Return myLevel
            End Get

            Set(ByVal Val As Integer)
                If Val < 0 Then Val = 0
                myLevel = Val
            End Set
        End Property

    End Class

    ''' <summary>
    ''' An ordered list of ngParameter. Adding, moving and removing parameters keeps each
    ''' parameter's Order equal to its list position, except after removals, which leave Order
    ''' unchanged.
    ''' </summary>
    <Serializable()>
    Public Class ngParameterCollection
        Inherits CollectionBase
        ''' <summary>
        ''' This ID is stamped into CollectionID when a parameter is added. Changing it later does
        ''' not update parameters already in the list.
        ''' </summary>
        Private myID As Integer = 0
        Sub Add(ByVal Parameter As ngParameter)
            Dim newIndex As Integer
            Dim i As Integer
            Dim p As ngParameter
            ' A Fixed parameter is appended, and its Order is its new index. The other parameters
            ' keep their Order values.
            If Parameter.ParamType = ngParameter.ParameterType.Fixed Then
                'se arriva un parametro Fixed
                'lo aggiungo in coda e lo numero
                newIndex = List.Add(Parameter)
                Parameter.Order = newIndex
                Parameter.CollectionID = Me.myID
            Else
                ' The loop counts the non-Fixed parameters that come before the first Fixed one,
                ' and the extra step after it moves the slot one place further. For [Required,
                ' Required, Fixed, Fixed] the count is 2, so the parameter goes in at index 3,
                ' just after the first Fixed. For [Fixed, Fixed] it goes in at index 1. When no
                ' Fixed parameter exists, the index passes the end and is clamped below, which
                ' appends.
                i = 0
                'in tutti gli altri casi devo trovare la prima occorrenza di un parametro
                'Fixed e inserire la riga prima, successivamente rinumerare le righe 
                'partendo da quella dove è stato inserito Parameter in poi
                For Each p In List
                    If p.ParamType = ngParameter.ParameterType.Fixed Then Exit For
                    i = i + 1
                Next
                i = i + 1
                ' The clamp also covers an empty list: 0 + 1 becomes 1, then Count 0, so the
                ' parameter goes in at index 0.
                If i > List.Count Then i = List.Count
                List.Insert(i, Parameter)
                Parameter.Order = i
                Parameter.CollectionID = Me.myID
                'rinumeriamo gli Ordini
                i = 0
                For Each p In List
                    p.Order = i
                    i = i + 1
                Next
            End If
        End Sub
        ''' <summary>
        ''' Creates and appends a new parameter from its parts. Its ParamType stays at the Fixed
        ''' default, and its Order is its index, with no renumbering of the others.
        ''' </summary>
        Sub Add(ByVal Column As AHDataSourceColumn, ByVal Caption As String, ByVal [Operator] As String,
                         ByVal Values As ArrayList, ByVal BitCmd As String,
                        ByVal ControlType As String, ByVal ParamDisplayMode As Byte, ByVal Ask As Boolean, ByVal IgnoreTime As Boolean, Optional ByVal Level As Integer = 0, Optional ByVal bOfferAllOption As Boolean = False, Optional ByVal cfBinding As Dictionary(Of Integer, ahCascadeFilterLevelParam) = Nothing)
            Dim id As Integer = 0
            Dim idTmp As Integer = 0
            Dim myParameter As ngParameter
            Dim myOperators As ahOperators
            Dim newIndex As Integer

            ' The new ID is one more than the largest existing ID. For IDs 3 and 7 it is 8, and
            ' for an empty list it is 1, so gaps left by removals are never reused.
            For Each myParameter In List
                idTmp = myParameter.ID
                If id < idTmp Then id = idTmp
            Next

            myParameter = New ngParameter
            myParameter.ID = id + 1
            myParameter.CollectionID = Me.myID
            myParameter.Column = Column
            myParameter.IgnoreTime = IgnoreTime
            myOperators = New ahOperators()
            ' The operator object is looked up in a fresh ahOperators using the Operator string
            ' passed in.
            myParameter.Operator = myOperators([Operator])
            ' The caller's ArrayList becomes the parameter's Values, so later changes made through
            ' either reference are seen by both. Passing Nothing leaves Values as Nothing.
            myParameter.Values = Values
            myParameter.BitCmd = BitCmd

            myParameter.ControlType = ControlType
            myParameter.ParamDisplayMode = ParamDisplayMode

            myParameter.Ask = Ask
            myParameter.Caption = Caption
            myParameter.OfferAllOption = bOfferAllOption
            myParameter.Level = Level
            myParameter.CascadeFilterBinding = cfBinding

            newIndex = List.Add(myParameter)
            myParameter.Order = newIndex
        End Sub

        Sub Remove(ByVal index As Integer)
            'Check to see if there is a widget at the supplied index.
            If Not (index > Count - 1 Or index < 0) Then
                List.RemoveAt(index)
            End If
        End Sub

        Public Sub RemoveParameter(ByVal ParameterID As Integer)
            ' An unknown ID removes nothing. Order values are not
            ' renumbered after removal.
            Dim oParameter As ngParameter = Find(ParameterID)
            If oParameter IsNot Nothing Then List.Remove(oParameter)
        End Sub
        Public Sub RemoveParameter(ByVal DataStructureID As String, ByVal ParameterID As Integer)
            Dim oParameter As ngParameter = Find(DataStructureID, ParameterID)
            If oParameter IsNot Nothing Then List.Remove(oParameter)
        End Sub

        ''' <summary>
        ''' Elimina tutti i parametri associati alla collezione
        ''' </summary>
        Public Sub RemoveParameters()
            List.Clear()
        End Sub

        Property ID() As Integer
            Get
                Return myID
            End Get
            Set(ByVal Val As Integer)
                myID = Val
            End Set
        End Property
        ReadOnly Property Item(ByVal index As Integer) As ngParameter
            Get
                Return CType(List(index), ngParameter)
            End Get
        End Property
        ''' <summary>
        ''' Returns the first position whose ID matches. When nothing matches, the function ends
        ''' without a Return and yields the Integer default 0.
        ''' </summary>
        Public Function FindIndex(ByVal ParameterID As Integer) As Integer
            For inx = 0 To List.Count - 1
                If CType(List(inx), ngParameter).ID = ParameterID Then
                    Return inx
                End If
            Next
        End Function
        ''' <summary>
        ''' Both the ID and the DataStructureID must match. As in the other overload, no match
        ''' yields 0.
        ''' </summary>
        Public Function FindIndex(ByVal DataStructureID As String, ByVal ParameterID As Integer) As Integer
            For inx = 0 To List.Count - 1
                If CType(List(inx), ngParameter).ID = ParameterID _
                    AndAlso CType(List(inx), ngParameter).DataStructureID = DataStructureID Then
                    Return inx
                End If
            Next
        End Function
        ''' <summary>
        ''' Returns the position of the parameter among the Fixed parameters only. For [Required,
        ''' Fixed ID 5, Required, Fixed ID 9] and ID 9 the result is 1. A non-Fixed match or no
        ''' match yields 0.
        ''' </summary>
        Public Function FindIndexForFixedParameter(ByVal ParameterID As Integer) As Integer
            Dim i As Integer
            Dim j As Integer
            j = 0
            For i = 0 To List.Count - 1
                If Item(i).ParamType = ngParameter.ParameterType.Fixed Then
                    If CType(List(i), ngParameter).ID = ParameterID Then
                        Return j
                    Else
                        j = j + 1
                    End If

                End If
            Next
        End Function
        ''' <summary>
        ''' Counts the Fixed parameters, which is the range of indexes FindIndexForFixedParameter
        ''' can return.
        ''' </summary>
        Public Function FixedParamsCount() As Integer
            Dim ret As Integer = 0
            Dim p As ngParameter
            For Each p In List
                If p.ParamType = ngParameter.ParameterType.Fixed Then
                    ret = ret + 1
                End If
            Next
            Return ret
        End Function
        ''' <summary>
        ''' Rstituisce il parametro con ID
        ''' </summary>
        ''' <param name="ParameterID">Indica l'ID del parametro da trovare </param>
        ''' <remarks>Es.nome logico colonna dello stesso datasource
        ''' ricavabile nella sottoselect da tab0.Column</remarks>
        Public Function Find(ByVal ParameterID As Integer) As ngParameter
            For inx = 0 To List.Count - 1
                If CType(List(inx), ngParameter).ID = ParameterID Then
                    Return CType(List(inx), ngParameter)
                End If
            Next
        End Function
        ''' <summary>
        ''' Matches on both data structure and ID, so the same ID in different data structures stays
        ''' separate.
        ''' </summary>
        Public Function Find(ByVal sDataStructID As String, ByVal ParameterID As Integer) As ngParameter
            For inx = 0 To List.Count - 1
                If CType(List(inx), ngParameter).ID = ParameterID _
                    AndAlso CType(List(inx), ngParameter).DataStructureID = sDataStructID Then
                    Return CType(List(inx), ngParameter)
                End If
            Next
        End Function

        ''' <summary>
        ''' Adds RelativeLevel to the current level. The Level setter clamps the result, so level 1
        ''' with -3 gives 0. An unknown ID makes Find return Nothing, and reading its Level then
        ''' throws a NullReferenceException.
        ''' </summary>
        Public Sub SetLevel(ByVal ParameterID As Integer, ByVal RelativeLevel As Integer)
            Dim oParameter As ngParameter
            oParameter = Find(ParameterID)
            oParameter.Level = CInt(oParameter.Level) + RelativeLevel
        End Sub
        ''' <summary>
        ''' Moves a parameter by RelativeOrder positions and clamps at either end of the list.
        ''' Afterwards every Order is rewritten to the list position, and the first Fixed parameter
        ''' gets Level 0.
        ''' </summary>
        Public Sub SetOrder(ByVal ParameterID As Integer, ByVal RelativeOrder As Integer)
            Dim i, index, lastIndex As Integer
            Dim myParameter As ngParameter
            ' lastIndex is taken before the removal. After RemoveAt the list holds exactly
            ' lastIndex items, so inserting at lastIndex is the same as appending.
            lastIndex = List.Count - 1

            'trovo la posizione di ParameterID
            index = FindIndex(ParameterID)
            myParameter = Find(ParameterID)
            'l'ordine è relativo, nei casi più tipici varrà 1 o -1
            'ma posso accettare una posizione relativa qualsiasi
            'e spostare l'oggetto in una posizione anche non adiacente
            'per i valori della relativeposition verifico se la posizione è all'inizio o alla fine
            'in casi più complessi (es. relazione 0 o +/- N) provo prima a rimuovere l'oggetto
            'con i controlli indicati inserirlo nuovamente in coda o in testa
            Select Case RelativeOrder
                Case Is < 0
                    ' For [A, B, C, D], moving C by -1 removes it to give [A, B, D] and inserts it
                    ' at 1, giving [A, C, B, D]. Moving it by -5 puts it at the front.
                    List.RemoveAt(index)
                    If index + RelativeOrder < 0 Then List.Insert(0, myParameter) Else List.Insert(index + RelativeOrder, myParameter)
                Case Is > 0
                    ' Moving C (index 2) by +1 targets index 3, which is not past lastIndex 3, so
                    ' it is inserted at 3 of [A, B, D], giving [A, B, D, C]. Moving it by +5
                    ' appends it. A RelativeOrder of 0 moves nothing and only renumbers.
                    List.RemoveAt(index)
                    If index + RelativeOrder > lastIndex Then List.Add(myParameter) Else List.Insert(index + RelativeOrder, myParameter)
            End Select

            ' Only the first Fixed parameter found in the new sequence is reset to Level 0. Later
            ' Fixed parameters keep their levels.
            Dim primoFix As Boolean = True
            'ora sono certo che la collection ha ancora lo stesso numero di elementi
            'ma fra loro alcuni potrebbero essere inconsistenti
            For i = 0 To lastIndex
                If Me.Item(i).ParamType = ngParameter.ParameterType.Fixed Then
                    If primoFix Then
                        Me.Item(i).Level = 0
                        primoFix = False
                    End If

                End If
                Me.Item(i).Order = i
            Next

        End Sub
    End Class

    ''' <summary>
    ''' A named string value with an ID that is assigned by ahSessionParameterCollection.Add.
    ''' </summary>
    <Serializable()>
    Public Class ahSessionParameter
        Private myID As Integer
        Private myName As String
        Private myValue As String

        Property ID() As Integer
            Get
                Return myID
            End Get
            Set(ByVal Val As Integer)
                myID = Val
            End Set
        End Property

        Property Name() As String
            Get
                Return myName
            End Get
            Set(ByVal Val As String)
                myName = Val
            End Set
        End Property

        Property Value() As String
            Get
                Return myValue
            End Get
            Set(ByVal Val As String)
                myValue = Val
            End Set
        End Property
    End Class

    <Serializable()>
    Public Class ahSessionParameterCollection
        Inherits CollectionBase
        ''' <summary>
        ''' The ID is the list index at the moment of adding. IDs are not renumbered after a
        ''' removal, so a later Add can give a new entry the same ID as an existing one. Find and
        ''' FindIndex then return the first of them.
        ''' </summary>
        Sub Add(ByVal Parameter As ahSessionParameter)
            Dim newIndex As Integer
            newIndex = List.Add(Parameter)
            Parameter.ID = newIndex
        End Sub

        Sub Add(ByVal Name As String, ByVal Value As String)
            Dim newIndex As Integer
            Dim myParameter As New ahSessionParameter()
            myParameter.Value = Value
            myParameter.Name = Name
            newIndex = List.Add(myParameter)
            myParameter.ID = newIndex
        End Sub

        Sub Remove(ByVal index As Integer)
            'Check to see if there is a widget at the supplied index.
            If Not (index > Count - 1 Or index < 0) Then
                List.RemoveAt(index)
            End If
        End Sub

        ''' <summary>
        ''' Removes the entry at the position found by FindIndex. An unmatched ID gives 0 from
        ''' FindIndex, so the first entry is removed, or RemoveAt throws when the list is empty.
        ''' </summary>
        Public Sub RemoveParameter(ByVal ParameterID As Integer)
            List.RemoveAt(FindIndex(ParameterID))
        End Sub
        Public Sub RemoveParameters()
            List.Clear()
        End Sub

        ReadOnly Property Item(ByVal index As Integer) As ahSessionParameter
            Get
                Return CType(List(index), ahSessionParameter)
            End Get
        End Property
        Public Function FindIndex(ByVal ParameterID As Integer) As Integer
            For inx = 0 To List.Count - 1
                If CType(List(inx), ahSessionParameter).ID = ParameterID Then
                    Return inx
                End If
            Next
        End Function

        Public Function Find(ByVal ParameterID As Integer) As ahSessionParameter
            For inx = 0 To List.Count - 1
                If CType(List(inx), ahSessionParameter).ID = ParameterID Then
                    Return CType(List(inx), ahSessionParameter)
                End If
            Next
        End Function

        ''' <summary>
        ''' Checks names with the = operator, so a duplicate name can be added through Add and this
        ''' still reports True for it.
        ''' </summary>
        Public Function ParamExists(ByVal ParameterName As String) As Boolean
            For inx = 0 To List.Count - 1
                If (CType(List(inx), ahSessionParameter).Name = ParameterName) Then
                    Return True
                End If
            Next

            Return False
        End Function
    End Class
    <Serializable()>
    Public Class ahCascadeFilterLevelParam
        Private myFilterColumnId As Integer
        Private myFilterLevelCaption As String

        Property FilterColumnId As Integer
            Get
                Return myFilterColumnId
            End Get
            Set(value As Integer)
                myFilterColumnId = value
            End Set
        End Property

        Property FilterLevelCaption As String
            Get
                Return myFilterLevelCaption
            End Get
            Set(value As String)
                myFilterLevelCaption = value
            End Set
        End Property

    End Class
#End Region
