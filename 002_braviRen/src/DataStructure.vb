' Holds one report query definition. It has a primary data source object with its tree of joined
' objects, optional calculated, statistical and custom column objects, a sort list, filter
' parameters, a row limit and a distinct flag. A DataSet of "Tb" object rows and "Cl" column rows,
' linked by the "ObjectsToColumns" relation, mirrors those objects for the designer, and each add
' and remove method edits both sides together. Formulas refer to columns by «objectkey».«columnid»
' tokens, which the Resolve and Repair methods rewrite into labels, aliases, data tokens or stored
' definitions. Objects must be added before GetOrderAndParamFromXML runs, because sort and filter
' entries resolve their columns against them; ToXML writes the same OrderBy and Parameter layout
' back.
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Xml
''' <summary>
''' Serializable is needed because CloneImp deep-copies the instance with BinaryFormatter. Every
''' object reachable from these fields must also be serializable, or Clone throws a
''' SerializationException.
''' </summary>
<Serializable()> _
Public Class DataStructure
    Implements ICloneable

    ''' <summary>
    ''' Within this class it is set to True by each editing method and by loading sort or parameter
    ''' data from XML, and set back to False only by New and Reset.
    ''' </summary>
    Public Modified As Boolean = False
    Private myIndex As Int32
    Private myID As String    'ReportID-DataStructure.Name- The first datastructure Name = "1" 
    Private myFriendlyName As String
    Private myName As String   '1,2,3
    Private myActiveStepIndex As Integer
    ''' <summary>
    ''' Holds seven flags, indexes 0 to 6, because a VB array bound gives the upper index.
    ''' IsStepInitialized hands out this same array, so callers change these flags directly.
    ''' </summary>
    Private myIsStepInitialized(6) As Boolean
    Private myCategoryID As Int32

    ''' <summary>
    ''' Holds the "Tb" table of object rows and the "Cl" table of column rows. Rows.Find is called
    ''' on "Tb" with object keys such as "-1", so that table's primary key must be its ObjectKey
    ''' column. Children are reached through the "ObjectsToColumns" relation or through
    ''' Relations(0).
    ''' </summary>
    Private myObjectsAndColumns As DataSet
    ''' <summary>
    ''' Root of the join tree. Ordinary objects other than the three special ones are reached only
    ''' through its GetAvailableObjects, GetAllObjects and AddJoin, so most lookups fail with a
    ''' NullReferenceException while it is Nothing.
    ''' </summary>
    Private myPrimaryObject As AHDataSourceObject
    ''' <summary>
    ''' The three special objects use keys "-1" (calculated), "-2" (statistical) and "-3" (custom).
    ''' The Add*Object methods create each one with a matching "Tb" row, and the Remove*Object
    ''' methods drop both again.
    ''' </summary>
    Private myDSCalculatedObject As AHDataSourceObject
    Private myDSStatisticalObject As AHDataSourceObject
    Private myDSCustomObject As AHDataSourceObject

    ''' <summary>
    ''' Contains OrderColumn entries in sort order. Most edits renumber their Key values to 0..n-1,
    ''' so GetOrderByColumn can find an entry by its position.
    ''' </summary>
    Private mySQLOrderColumns As ArrayList
    Private mySQLParameters As ngParameterCollection
    ''' <summary>
    ''' The value -1, set by the constructor, means no limit. ToXML writes the TopNRows attribute
    ''' only when the value is above -1.
    ''' </summary>
    Private myTopNRows As Integer
    Private myIsDistinct As Boolean

    Private mySteps As ArrayList

    Public Property Steps() As ArrayList
        Get
            Return mySteps
        End Get
        Set(ByVal value As ArrayList)
            mySteps = value
        End Set
    End Property


    ''' <summary>
    ''' Builds one HTML list item per problem found and returns an empty string when there is none.
    ''' It checks a broken join tree, broken sort columns, broken parameter columns or cascading
    ''' filters, and long text columns under DISTINCT.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Dim sb As New StringBuilder
            If Not IsNothing(myPrimaryObject) Then
                If myPrimaryObject.GetBroken Then

                    sb.Append("<li>An object or relationship is broken. " & _
                              "Suggestion: Remove the object(s) that are marked as broken.</li>")
                End If
            End If
            ' The loop reads oc.DataColumn.Broken with no null check, so every sort entry must
            ' hold a column.
            For Each oc As OrderColumn In mySQLOrderColumns
                If oc.DataColumn.Broken Then

                    sb.Append("<li>Order column is broken. " & _
                              "Suggestion: Remove or replace it.</li>")
                End If
            Next

            Dim parm As ngParameter
            For Each parm In mySQLParameters
                ' For a fixed parameter whose column is broken, only the column message is added.
                ' The ElseIf reports parm.Broken when that first test fails. For example, a fixed
                ' parameter with a sound column but a filter that GetOrderAndParamFromXML marked
                ' broken gets the cascading filter message.
                If parm.ParamType = ngParameter.ParameterType.Fixed AndAlso parm.Column.Broken Then

                    sb.Append("<li>Parameter column is broken. " & _
                              "Suggestion: Remove or replace it.</li>")
                ElseIf parm.Broken Then

                    sb.Append("<li>A Cascading Filter is broken. " & _
                              "Suggestion: Remove or replace the parameter using it.</li>")
                End If
            Next

            ' DISTINCT cannot compare long text values. The code adds one item for each used
            ' LongVarChar or LongVarWChar column found in a used object, so two such columns give
            ' two items.
            If myIsDistinct Then
                For Each dso As AHDataSourceObject In GetAllAvailableSelectedObjects()
                    If dso.Used Then
                        For Each col As AHDataSourceColumn In dso.Columns
                            If col.Used AndAlso (col.DataType = OleDb.OleDbType.LongVarChar Or col.DataType = OleDb.OleDbType.LongVarWChar) Then
                                sb.Append("<li>DISTINCT cannot be applied to " & col.QualifiedLabel & " column. " & _
                                          "Suggestion: Remove the column or uncheck 'Exclude duplicate rows'.</li>")
                            End If
                        Next
                    End If

                Next
            End If

            Return sb.ToString
        End Get
    End Property

    Public Property ID() As String
        Get
            Return myID
        End Get
        Set(ByVal Value As String)
            ' The parameter collection carries the same ID. Reset copies myID into its new
            ' collection for the same reason, so the ID setter needs mySQLParameters to exist,
            ' which the constructor ensures.
            myID = Value
            mySQLParameters.ID = myID
        End Set
    End Property

    Public Property Index() As Int32
        Get
            Return myIndex
        End Get
        Set(ByVal value As Int32)
            myIndex = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return myName
        End Get
        Set(ByVal Value As String)
            myName = Value
        End Set
    End Property

    ''' <summary>
    ''' ADDED SO WE CAN USE FRIENDLYNAME FIELD FOR DATASTRUCTURE LABEL
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FriendlyName() As String
        Get
            Return myFriendlyName
        End Get
        Set(ByVal Value As String)
            myFriendlyName = Value
        End Set
    End Property

    Public ReadOnly Property Title() As String
        Get
            ' A non-empty FriendlyName wins. Otherwise Name is used, with ID appended unless ID is
            ' "1". For example, Name "2" with ID "5" gives "2 5", and with ID "1" gives just "2".
            Dim sTitle As String = myFriendlyName
            If sTitle = String.Empty Then
                sTitle = myName
                If myID <> "1" Then
                    sTitle &= " " & myID
                End If
            End If

            Return sTitle
        End Get
    End Property
    Public Property ActiveStepIndex() As Integer
        Get
            ' The initial state of a DataStructure is supposed
            ' to be on the first step, but this won't be the case
            ' until the entire report parses the SESSION variable
            ' and ends up calling the NextStep() method to initially
            ' set the active step index.
            '
            If myActiveStepIndex < 1 Then
                ' Reading the property also writes 1 back into the field when the stored value is
                ' 0 or negative, so a later read gives the same 1.
                myActiveStepIndex = 1
            End If

            Return myActiveStepIndex
        End Get
        Set(ByVal Value As Integer)
            myActiveStepIndex = Value
        End Set
    End Property

    Public Property CategoryID() As Int32
        Get
            Return myCategoryID
        End Get
        Set(ByVal Value As Int32)
            myCategoryID = Value
        End Set
    End Property

    Public Property ObjectsAndColumns() As DataSet
        Get
            Return myObjectsAndColumns
        End Get
        Set(ByVal Value As DataSet)
            myObjectsAndColumns = Value
        End Set
    End Property

    Friend ReadOnly Property DSCalculatedObject() As AHDataSourceObject
        Get
            Return myDSCalculatedObject
        End Get
    End Property

    Friend ReadOnly Property DSStatisticalObject() As AHDataSourceObject
        Get
            Return myDSStatisticalObject
        End Get
    End Property
    Friend ReadOnly Property DSCustomObject() As AHDataSourceObject
        Get
            Return myDSCustomObject
        End Get
    End Property

    Public ReadOnly Property PrimaryObject() As AHDataSourceObject
        Get
            Return myPrimaryObject
        End Get
    End Property

    Public ReadOnly Property ParameterColumns() As ArrayList
        Get
            ' Collects the columns that filters may use. Each object is asked with the same
            ' arguments, and objects are visited in GetAllAvailableSelectedObjects order.
            Dim alColumns As New ArrayList
            Dim componentColumns As ArrayList
            For Each dso As AHDataSourceObject In GetAllAvailableSelectedObjects()
                ' ObjectID -2 is the statistical object built by AddStatisticalObject, so
                ' statistical columns are never offered as parameter columns.
                If dso.ObjectID <> -2 Then 'remove statistical columns
                    componentColumns = dso.AvailableColumns(False, False, ahUtility.DataCategory.All, AHDataSourceColumn.ColumnDefinitionType.CT_ALL, False)

                    If componentColumns.Count > 0 Then
                        alColumns.AddRange(componentColumns)
                    End If
                End If
            Next
            Return alColumns
        End Get
    End Property

    Default Public ReadOnly Property AvailableColumns(ByVal Used As Boolean, Optional ByVal AsList As Boolean = False, Optional ByVal Category As ahUtility.DataCategory = ahUtility.DataCategory.All, Optional ByVal ColumnType As AHDataSourceColumn.ColumnDefinitionType = AHDataSourceColumn.ColumnDefinitionType.CT_ALL, Optional ByVal ExcludeCalcStatExplanation As Boolean = False, Optional ByVal bQualifiedLabel As Boolean = True, Optional ByVal IncludeCustomObject As Boolean = True) As ArrayList
        Get
            ' This is the default property. It concatenates each object's AvailableColumns in the
            ' order primary tree, calculated, statistical, custom, and passes the arguments
            ' through unchanged. IncludeCustomObject only decides whether the custom object is
            ' visited at all.
            Dim alColumns As New ArrayList
            Dim componentColumns As ArrayList

            For Each dso As AHDataSourceObject In GetAllAvailableSelectedObjects(IncludeCustomObject)
                componentColumns = dso.AvailableColumns(Used, AsList, _
                Category, _
                ColumnType, ExcludeCalcStatExplanation, bQualifiedLabel)

                If componentColumns.Count > 0 Then
                    alColumns.AddRange(componentColumns)
                End If
            Next
            Return alColumns
        End Get
    End Property

    Public Property TopNRows() As Integer
        Get
            Return myTopNRows
        End Get
        Set(ByVal Value As Integer)
            myTopNRows = Value
        End Set
    End Property

    Public Property IsDistinct() As Boolean
        Get
            Return myIsDistinct
        End Get
        Set(ByVal Value As Boolean)
            myIsDistinct = Value
        End Set
    End Property

    Public ReadOnly Property UsedDatabases() As String
        Get
            ' Builds a comma list of distinct database IDs from used ordinary objects. Objects
            ' with ID 0 or below, including the special -1, -2 and -3 objects, are skipped.
            Dim sDbs As String = ""
            For Each dso As AHDataSourceObject In GetAllAvailableSelectedObjects()
                ' The list is wrapped in commas before searching so that only whole IDs match. For
                ' example, with sDbs = "3,7," the test for ID 7 checks ",3,7," for ",7," and finds
                ' it, while ID 37 would not falsely match on 3 or 7.
                If dso.Used _
                AndAlso dso.ObjectID > 0 _
                AndAlso Not ("," & sDbs).Contains("," & dso.Database.ID & ",") Then

                    sDbs &= dso.Database.ID & ","
                End If
            Next
            ' The last ID is always followed by a comma, so that one character is removed. "3,7,"
            ' becomes "3,7", and an empty list stays empty.
            If sDbs.Length > 0 Then
                sDbs = sDbs.Remove(sDbs.Length - 1)
            End If
            Return sDbs
        End Get
    End Property

    Public ReadOnly Property UsedObjects() As String
        Get
            ' Lists the IDs of used ordinary objects. Unlike UsedDatabases it does no duplicate
            ' check, so two used objects with the same ObjectID both appear.
            Dim strUsedObjects As String = ""
            For Each dso As AHDataSourceObject In GetAllAvailableSelectedObjects()
                If dso.Used _
                AndAlso dso.ObjectID > 0 Then

                    strUsedObjects &= dso.ObjectID & ","
                End If
            Next
            If strUsedObjects.Length > 0 Then
                strUsedObjects = strUsedObjects.Remove(strUsedObjects.Length - 1)
            End If
            Return strUsedObjects
        End Get
    End Property

    Public ReadOnly Property UsedColumns() As String
        Get
            Dim strUsedObjects As String = ""
            For Each dso As AHDataSourceObject In GetAllAvailableSelectedObjects()
                If dso.Used Then
                    ' Each used object's UsedColumns text is appended as returned, and the final
                    ' character of the combined text is removed afterwards.
                    strUsedObjects &= dso.UsedColumns
                End If
            Next
            If strUsedObjects.Length > 0 Then
                strUsedObjects = strUsedObjects.Remove(strUsedObjects.Length - 1)
            End If
            Return strUsedObjects
        End Get
    End Property

    Friend ReadOnly Property SQLOrderColumns() As ArrayList
        Get
            Return mySQLOrderColumns
        End Get
    End Property

    Public ReadOnly Property Parameters() As ngParameterCollection
        Get
            Return mySQLParameters
        End Get
    End Property
    Friend ReadOnly Property IsStepInitialized() As Boolean()
        Get
            ' Arrays are reference types, so this returns the field's own array and not a copy.
            Return Me.myIsStepInitialized
        End Get
    End Property


    ''Added this readonly property to avoid recalculating the count of selected objects continuously
    ''Use this function instead of getselectedobjectcount. If an object is added or removed from the datastructure,
    ''or if any code sets the Checked value of any child selected object to false,
    ''GetSelectedObjectCount will return a false value.
    ''Ex: last selected alias gets removed, all child selected aliases get unchecked when the parent object is removed.
    ''Hence GetSelectedObjectCount could return a false value.
    ''Array reuse concept replaced by GetAllAvailableSelectedObjects.
    Friend ReadOnly Property GetSelectedObjectsCount() As Integer
        Get
            ' Counts the calculated, custom and statistical objects that exist, plus however many
            ' objects the primary reports. GetOrderableColumns uses the total to decide whether
            ' column labels need the object name.
            Dim iCount As Integer = 0
            If Not IsNothing(Me.DSCalculatedObject) Then
                iCount += 1
            End If

            If Not IsNothing(Me.DSCustomObject) Then
                iCount += 1
            End If
            If Not IsNothing(Me.DSStatisticalObject) Then
                iCount += 1
            End If
            If Not IsNothing(Me.PrimaryObject) Then
                iCount += Me.PrimaryObject.GetObjectsCount()
            End If
            Return iCount
        End Get
    End Property

    'Too many calls to this function db object -> available objects function across the code.
    'Avoid and use standard functions
    Friend Function GetAllAvailableSelectedObjects(Optional ByVal IncludeCustomObject As Boolean = True) As ArrayList
        ' A new list is built on each call, so callers may add to or remove from it without
        ' changing the structure. The objects in it are the live instances.
        Dim list As New ArrayList
        If Not IsNothing(Me.PrimaryObject) Then
            ' Primary tree objects come first, then calculated, statistical and custom.
            ' AvailableColumns and the other callers keep this order in their output.
            list.AddRange(Me.PrimaryObject.GetAvailableObjects)
        End If

        If Not IsNothing(Me.DSCalculatedObject) Then
            list.Add(Me.DSCalculatedObject)
        End If

        If Not IsNothing(Me.DSStatisticalObject) Then
            list.Add(Me.DSStatisticalObject)
        End If
        If Not IsNothing(Me.DSCustomObject) Then
            If IncludeCustomObject Then
                list.Add(Me.DSCustomObject)
            End If
        End If
        Return list
    End Function

    Friend Function IsCopy(ByRef ds As DataStructure) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' returns all used and available RelationIDs
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetRelationIDs() As String()
        ' Needs a primary object; with none it throws a NullReferenceException.
        Return PrimaryObject.GetRelationIDs(False)
    End Function


    ''' <summary>
    ''' Builds the DataStructure element. It holds the root attributes, the primary's data source
    ''' element, the used objects, the OrderBy element and the Parameter element.
    ''' GetOrderAndParamFromXML reads the OrderBy and Parameter parts back.
    ''' </summary>
    Public Function ToXML(ByRef DBInfo As ahMetadata) As XmlElement
        ' The returned element belongs to this new private XmlDocument. By XmlDocument rules, a
        ' caller must ImportNode it before appending it to another document.
        Dim xmlDoc As New XmlDocument
        Dim nodRoot As XmlElement = xmlDoc.CreateElement("DataStructure")
        nodRoot.SetAttribute("ID", myID)
        If myFriendlyName <> String.Empty Then
            nodRoot.SetAttribute("FriendlyName", myFriendlyName)
        End If
        nodRoot.SetAttribute("Distinct", myIsDistinct.ToString)
        nodRoot.SetAttribute("CategoryID", myCategoryID.ToString)

        ' Without a primary object only the root attributes are written, with no Objects, OrderBy
        ' or Parameter children.
        If Not IsNothing(PrimaryObject) Then
            nodRoot.AppendChild(Me.PrimaryObject.GetDataSourceElement(xmlDoc, DBInfo))

            Dim nodObjects As XmlElement = xmlDoc.CreateElement("Objects")
            ' Objects from the primary tree are written only if used, but the special calculated,
            ' statistical and custom objects are written whenever they exist.
            For Each obj As AHDataSourceObject In Me.PrimaryObject.GetAllObjects
                If obj.Used Then
                    nodObjects.AppendChild(obj.ToXML(xmlDoc))
                End If
            Next
            If Not IsNothing(Me.DSCalculatedObject) Then
                nodObjects.AppendChild(Me.DSCalculatedObject.ToXML(xmlDoc))
            End If
            If Not IsNothing(Me.DSStatisticalObject) Then
                nodObjects.AppendChild(Me.DSStatisticalObject.ToXML(xmlDoc))
            End If

            If Not IsNothing(Me.DSCustomObject) Then
                nodObjects.AppendChild(Me.DSCustomObject.ToXML(xmlDoc))
            End If

            nodRoot.AppendChild(nodObjects)

            'create the OrderBy element
            Dim nodOrderBy As XmlElement = xmlDoc.CreateElement("OrderBy")

            If myTopNRows > -1 Then
                nodOrderBy.SetAttribute("TopNRows", myTopNRows.ToString)
            End If

            Dim nodOrderByColumn As XmlElement
            For Each oc As OrderColumn In mySQLOrderColumns
                nodOrderByColumn = xmlDoc.CreateElement("Column")
                ' The ObjectKey and ColumnID pair is what the loader hands to
                ' GetColumnByObjectKeyAndColumnID to find the column again.
                nodOrderByColumn.SetAttribute("ColumnID", oc.DataColumn.ColumnID.ToString)
                nodOrderByColumn.SetAttribute("ObjectKey", oc.DataColumn.ParentObject.ObjectKey)
                nodOrderByColumn.SetAttribute("Direction", oc.Direction)
                nodOrderBy.AppendChild(nodOrderByColumn)
            Next
            nodRoot.AppendChild(nodOrderBy)

            Dim nodParameter As XmlElement = xmlDoc.CreateElement("Parameter")
            Dim nodCriteriaColumn As XmlElement
            For Each parm As ngParameter In mySQLParameters
                nodCriteriaColumn = xmlDoc.CreateElement("Column")
                ' ParamType is stored as its integer value. On load, a missing ParamType attribute
                ' is read as Fixed.
                nodCriteriaColumn.SetAttribute("ParamType", CInt(parm.ParamType).ToString)
                If parm.ParamType = ngParameter.ParameterType.Fixed Then
                    nodCriteriaColumn.SetAttribute("ID", parm.ID)
                    nodCriteriaColumn.SetAttribute("ColumnID", parm.Column.ColumnID.ToString)
                    nodCriteriaColumn.SetAttribute("ObjectKey", parm.Column.ParentObject.ObjectKey)
                    ' The operator is stored by its invariant name, and the loader looks it up by
                    ' that name in ahOperators.
                    nodCriteriaColumn.SetAttribute("Operator", parm.Operator.InvariantName)
                    nodCriteriaColumn.SetAttribute("BitCmd", parm.BitCmd)
                    ' The three display settings are written only for parameters that prompt the
                    ' user. The loader keeps its defaults when they are absent.
                    If parm.Ask Then
                        nodCriteriaColumn.SetAttribute("ControlType", parm.ControlType)
                        nodCriteriaColumn.SetAttribute("ParamDisplayMode", parm.ParamDisplayMode.ToString)
                        nodCriteriaColumn.SetAttribute("OfferAllOption", parm.OfferAllOption)
                    End If

                    nodCriteriaColumn.SetAttribute("Ask", parm.Ask)
                    nodCriteriaColumn.SetAttribute("Caption", parm.Caption)

                    ' Level is always written for fixed parameters because the loader converts it
                    ' with CInt, which fails on an empty attribute.
                    nodCriteriaColumn.SetAttribute("Level", parm.Level)
                    Dim nodValue As XmlElement
                    Dim nodValueColumn As XmlElement
                    For Each pv As ngParamValue In parm.Values
                        nodValue = xmlDoc.CreateElement("Value")
                        nodValue.SetAttribute("Value", pv.Value)
                        nodValue.SetAttribute("ValueType", CInt(pv.ValueType).ToString)
                        nodCriteriaColumn.AppendChild(nodValue)
                        ' A value may compare against another column and not a literal. Calculated
                        ' and statistical columns also carry their label, formula and data type,
                        ' plus the function type for statistical ones. For those, the label
                        ' replaces the ColumnName attribute written just before.
                        If Not IsNothing(pv.Column) Then
                            nodValueColumn = xmlDoc.CreateElement("Column")
                            nodValueColumn.SetAttribute("ColumnID", pv.Column.ColumnID)
                            nodValueColumn.SetAttribute("ObjectKey", pv.Column.ParentObject.ObjectKey)
                            nodValueColumn.SetAttribute("ColumnName", pv.Column.ColumnName)

                            Select Case pv.Column.ColumnType
                                Case AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED
                                    nodValueColumn.SetAttribute("ColumnName", pv.Column.ColumnLabel)
                                    nodValueColumn.SetAttribute("Formula", pv.Column.ColumnExplanation)
                                    nodValueColumn.SetAttribute("DataType", CInt(pv.Column.DataType).ToString)
                                Case AHDataSourceColumn.ColumnDefinitionType.CT_STATISTICAL
                                    nodValueColumn.SetAttribute("ColumnName", pv.Column.ColumnLabel)
                                    nodValueColumn.SetAttribute("Formula", pv.Column.ColumnExplanation)
                                    nodValueColumn.SetAttribute("DataType", CInt(pv.Column.DataType).ToString)
                                    nodValueColumn.SetAttribute("FunctionType", CInt(pv.Column.FunctionType).ToString)
                            End Select
                            nodValue.AppendChild(nodValueColumn)
                        End If
                    Next

                    ' Bindings are keyed by the data value column ID. The loader rebuilds the same
                    ' dictionary from the Binding elements and rejects a repeated key.
                    Dim dicCascadeFilterDataColumn As Dictionary(Of Integer, ahCascadeFilterLevelParam) = parm.CascadeFilterBinding
                    If Not IsNothing(dicCascadeFilterDataColumn) AndAlso dicCascadeFilterDataColumn.Count > 0 Then
                        Dim nodCascadeFilterBinding As XmlElement = xmlDoc.CreateElement("CascadeFilterBinding")
                        Dim bindingXml As XmlElement
                        For Each cascadeFilterBind As KeyValuePair(Of Integer, ahCascadeFilterLevelParam) In dicCascadeFilterDataColumn
                            bindingXml = xmlDoc.CreateElement("Binding")
                            bindingXml.SetAttribute("DataValueColumnId", cascadeFilterBind.Key.ToString)
                            bindingXml.SetAttribute("FilterDataColumnId", cascadeFilterBind.Value.FilterColumnId.ToString)
                            bindingXml.SetAttribute("FilterLevelCaption", cascadeFilterBind.Value.FilterLevelCaption)
                            nodCascadeFilterBinding.AppendChild(bindingXml)
                        Next
                        nodCriteriaColumn.AppendChild(nodCascadeFilterBinding)
                    End If
                Else
                    ' Non-fixed parameters have no column. On load they are matched by ParamName
                    ' against parameters that already exist, so only their settings and values are
                    ' written.
                    nodCriteriaColumn.SetAttribute("ID", parm.ID)
                    nodCriteriaColumn.SetAttribute("ParamName", parm.ParamName)
                    If parm.Ask Then
                        nodCriteriaColumn.SetAttribute("ControlType", parm.ControlType)
                        nodCriteriaColumn.SetAttribute("ParamDisplayMode", parm.ParamDisplayMode.ToString)
                        nodCriteriaColumn.SetAttribute("OfferAllOption", parm.OfferAllOption)
                    End If

                    nodCriteriaColumn.SetAttribute("Ask", parm.Ask)
                    nodCriteriaColumn.SetAttribute("Caption", parm.Caption)

                    Dim nodValue As XmlElement
                    For Each pv As ngParamValue In parm.Values
                        nodValue = xmlDoc.CreateElement("Value")
                        nodValue.SetAttribute("Value", pv.Value)
                        nodValue.SetAttribute("ValueType", CInt(pv.ValueType).ToString)
                        nodCriteriaColumn.AppendChild(nodValue)
                    Next
                End If

                nodParameter.AppendChild(nodCriteriaColumn)
            Next

            nodRoot.AppendChild(nodParameter)
        End If

        Return nodRoot
    End Function


    ''' <summary>
    ''' Looks up an object by the identifier it had before renumbering. It checks the calculated,
    ''' statistical and custom objects first, then the primary tree. If none of the special objects
    ''' match, a primary object must exist.
    ''' </summary>
    Friend Function GetSelectedObjectByOldIdentifier(ByVal ObjectIdentifier As String) As AHDataSourceObject
        Dim dso As AHDataSourceObject = Nothing
        If Not IsNothing(Me.DSCalculatedObject) AndAlso Me.myDSCalculatedObject.GetOldObjectIdentifier = ObjectIdentifier Then
            dso = myDSCalculatedObject
        ElseIf Not IsNothing(Me.DSStatisticalObject) AndAlso Me.myDSStatisticalObject.GetOldObjectIdentifier = ObjectIdentifier Then
            dso = myDSStatisticalObject
        ElseIf Not IsNothing(Me.DSCustomObject) AndAlso Me.myDSCustomObject.GetOldObjectIdentifier = ObjectIdentifier Then
            dso = myDSCustomObject
        Else
            dso = myPrimaryObject.GetSelectedObjectByOldIdentifier(ObjectIdentifier)
        End If

        Return dso
    End Function
    Friend Function GetColumnByOldObjectIdentifierAndColumnID(ByVal ObjectIdentifier As String, ByVal ColumnID As Integer) As AHDataSourceColumn
        Dim dsc As AHDataSourceColumn = Nothing
        ' The result is Nothing when neither the object nor a column with that ID is found.
        Dim dso As AHDataSourceObject = GetSelectedObjectByOldIdentifier(ObjectIdentifier)
        If Not IsNothing(dso) Then
            If Not IsNothing(dso) Then
                dsc = dso.GetColumnByID(ColumnID)
            End If
        End If
        Return dsc
    End Function


    Friend Function GetSelectedDSObjectByKey(ByVal ObjectKey As String) As AHDataSourceObject
        Dim dso As AHDataSourceObject
        ' The lookup order is calculated, custom, statistical, then the primary itself, then the
        ' primary's tree. The first special object whose key matches wins.
        If Not IsNothing(Me.DSCalculatedObject) AndAlso (Me.DSCalculatedObject.ObjectKey = ObjectKey) Then
            dso = Me.DSCalculatedObject
        ElseIf Not IsNothing(Me.DSCustomObject) AndAlso (Me.DSCustomObject.ObjectKey = ObjectKey) Then
            dso = Me.DSCustomObject
        ElseIf Not IsNothing(Me.DSStatisticalObject) AndAlso (Me.DSStatisticalObject.ObjectKey = ObjectKey) Then
            dso = Me.DSStatisticalObject
        ElseIf IsNothing(PrimaryObject) Then
            dso = Nothing
        ElseIf PrimaryObject.ObjectIDChanged And PrimaryObject.OrigObjectKey = ObjectKey Then
            dso = PrimaryObject
        ElseIf Not PrimaryObject.ObjectIDChanged And PrimaryObject.ObjectKey = ObjectKey Then
            dso = PrimaryObject
        Else
            dso = PrimaryObject.GetSelectedDSObjectByKey(ObjectKey)
        End If

        Return dso
    End Function


    ''' <summary>
    ''' Returns the column 
    ''' </summary>
    ''' <param name="Key">Key must be in square brackets. e.g. [2_262]</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetColumnByKey(ByVal Key As String) As AHDataSourceColumn
        ' Tries each special object in turn and returns the first column found. Only then is the
        ' primary asked, so a key held by both a special object and the primary resolves to the
        ' special one. With no primary object that last call throws.
        Dim oc As AHDataSourceColumn = Nothing

        If Not IsNothing(Me.DSCalculatedObject) Then
            oc = Me.DSCalculatedObject.GetColumnByKey(Key)

            If Not IsNothing(oc) Then
                Return oc
            End If
        End If

        If Not IsNothing(Me.DSStatisticalObject) Then
            oc = Me.DSStatisticalObject.GetColumnByKey(Key)

            If Not IsNothing(oc) Then
                Return oc
            End If
        End If

        If Not IsNothing(Me.DSCustomObject) Then
            oc = Me.DSCustomObject.GetColumnByKey(Key)

            If Not IsNothing(oc) Then
                Return oc
            End If
        End If

        oc = myPrimaryObject.GetColumnByKey(Key)

        Return oc
    End Function

    ''' <summary>
    ''' Drops every sort entry and every fixed parameter bound to this exact column instance,
    ''' compared by reference and not by key.
    ''' </summary>
    Friend Sub RemoveColumn(ByRef oc As AHDataSourceColumn)
        Dim Ndx As Integer

        ' The loop runs backwards so that RemoveAt does not shift entries that have not been
        ' checked yet. Removing index 3 of 5 leaves indexes 0 to 2 as they were.
        For Ndx = mySQLOrderColumns.Count - 1 To 0 Step -1
            If CType(mySQLOrderColumns(Ndx), OrderColumn).DataColumn Is oc Then
                mySQLOrderColumns.RemoveAt(Ndx)
            End If
        Next

        ' Only a fixed parameter's own column is compared. Columns inside parameter values and
        ' non-fixed parameters are left alone.
        For Ndx = mySQLParameters.Count - 1 To 0 Step -1
            Dim parm As ngParameter = mySQLParameters(Ndx)
            If parm.ParamType = ngParameter.ParameterType.Fixed AndAlso parm.Column Is oc Then
                mySQLParameters.RemoveAt(Ndx)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Reports whether the column appears in sorting or in fixed parameters. As a side effect it
    ''' marks each column it looks at as used.
    ''' </summary>
    Friend Function UsesColumn(ByRef oc As AHDataSourceColumn) As Boolean
        Dim bUsed As Boolean = False
        For Each OrderColumn As OrderColumn In mySQLOrderColumns
            OrderColumn.DataColumn.Used = True
            If OrderColumn.DataColumn Is oc Then
                bUsed = True
            End If
        Next

        ' Parameters are scanned only when the column was not found among the sort entries. In
        ' that case the parameter columns and value columns it visits are also marked used.
        If Not bUsed Then 'didn't find in order columns

            Dim parm As ngParameter
            For Each parm In mySQLParameters
                If parm.ParamType = ngParameter.ParameterType.Fixed Then
                    parm.Column.Used = True
                    If parm.Column Is oc Then
                        bUsed = True
                    End If

                    For Each parmv As ngParamValue In parm.Values
                        If Not IsNothing(parmv.Column) Then
                            parmv.Column.Used = True
                            If parmv.Column Is oc Then
                                bUsed = True
                            End If
                        End If
                    Next
                End If
            Next

        End If
        Return bUsed
    End Function


    Friend Function IncludeColumnInSelectStatement(ByRef oc As AHDataSourceColumn, ByVal IsSP As Boolean) As Boolean

        ' A used statistical column whose definition, once unbracketed, equals this column's key
        ' forces the column into the SELECT list.
        If Not IsNothing(DSStatisticalObject) Then
            For Each stc As AHDataSourceColumn In DSStatisticalObject.Columns
                If stc.Used AndAlso
                    (UnBracket(stc.ColumnDefinition) = oc.ColumnKey) Then

                    Return True
                End If
            Next
        End If
        ' When building a stored procedure statement, a calculated or user-defined column is also
        ' included if sorting or a fixed parameter refers to it. UsesColumn marks columns used on
        ' the way.
        If IsSP Then
            If oc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_CALCULATED OrElse oc.ColumnType = AHDataSourceColumn.ColumnDefinitionType.CT_USERDEFINED Then
                If UsesColumn(oc) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Marks as used every column named by sorting, fixed parameters and their value columns. It
    ''' also marks every column referenced in the formulas of all calculated, statistical and custom
    ''' columns, whether or not those columns are themselves used.
    ''' </summary>
    Friend Sub MarkUsedColumns()
        Dim parm As ngParameter
        Dim oc As OrderColumn
        Dim parmv As ngParamValue

        For Each oc In mySQLOrderColumns
            oc.DataColumn.Used = True
        Next
        For Each parm In mySQLParameters
            If parm.ParamType = ngParameter.ParameterType.Fixed Then
                parm.Column.Used = True

                For Each parmv In parm.Values
                    If Not IsNothing(parmv.Column) Then
                        parmv.Column.Used = True
                    End If
                Next
            End If
        Next

        Dim dso As AHDataSourceObject = Me.DSCalculatedObject
        If Not IsNothing(dso) Then
            For Each aColumn As AHDataSourceColumn In dso.Columns
                MarkUsedColumnsFromDefinition(aColumn.ColumnDefinition)
            Next
        End If
        dso = Me.DSStatisticalObject
        If Not IsNothing(dso) Then
            For Each aColumn As AHDataSourceColumn In dso.Columns
                MarkUsedColumnsFromDefinition(aColumn.ColumnDefinition)
            Next
        End If
        dso = Me.DSCustomObject
        If Not IsNothing(dso) Then
            For Each aColumn As AHDataSourceColumn In dso.Columns
                MarkUsedColumnsFromDefinition(aColumn.ColumnDefinition)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Marks each column referenced in the formula as used. References to unknown objects or
    ''' columns are skipped. The formula text is not changed even though it is passed ByRef.
    ''' </summary>
    Public Sub MarkUsedColumnsFromDefinition(ByRef sFormula As String)
        Dim mc As MatchCollection

        ' Matches two «»-bracketed tokens joined by a dot, such as «12_5_30_1».«7». Each token
        ' must start with a word character after optional spaces, hyphens or underscores, and may
        ' not contain braces, angle brackets, backslash, quotes or other guillemets.
        mc = Regex.Matches(sFormula, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")

        Dim sColumnReference As String
        Dim iPoint As Integer
        Dim sObjectKey As String
        Dim iColumnID As Integer
        Dim oc As AHDataSourceColumn
        Dim dso As AHDataSourceObject

        For Each m As Match In mc
            sColumnReference = UnBracket(m.Value)

            ' After UnBracket, the text before the first dot is the object key and the rest is the
            ' column ID. The string-to-integer assignment throws an InvalidCastException if the ID
            ' is not numeric.
            iPoint = sColumnReference.IndexOf(".")
            sObjectKey = sColumnReference.Substring(0, iPoint)
            iColumnID = sColumnReference.Substring(iPoint + 1)

            dso = Me.GetSelectedDSObjectByKey(sObjectKey)
            If Not IsNothing(dso) Then
                oc = dso.GetColumnByID(iColumnID)
                If Not IsNothing(oc) Then
                    oc.Used = True
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Finds a column in two passes. The first pass prefers a column whose ID was renumbered and
    ''' whose original ID matches. For example, if column 5 became 9 and another column now has ID
    ''' 5, a saved reference to 5 still binds to the renumbered column.
    ''' </summary>
    Friend Function GetColumnByObjectKeyAndColumnID(ByVal ObjectKey As String, ByVal ColumnID As Integer) As AHDataSourceColumn
        Dim dsc As AHDataSourceColumn = Nothing
        Dim dso As AHDataSourceObject = GetSelectedDSObjectByKey(ObjectKey)
        If Not IsNothing(dso) Then
            For Each col As AHDataSourceColumn In dso.Columns
                If col.bColumnIDChanged And col.OrigColumnID = ColumnID Then
                    dsc = col
                    Exit For
                End If
            Next

            ' Only when no renumbered column claims the ID is the current ColumnID compared.
            If IsNothing(dsc) Then
                For Each col As AHDataSourceColumn In dso.Columns
                    If col.ColumnID = ColumnID Then
                        dsc = col
                        Exit For
                    End If
                Next
            End If
        End If
        Return dsc
    End Function

    ''' <summary>
    ''' Moves the entry one place later. idx must be below Count - 1, because after RemoveAt the
    ''' list is one shorter and Insert at idx + 1 would otherwise be out of range.
    ''' </summary>
    Friend Sub OrderColumnMoveDown(ByVal idx As Integer)
        Dim oc As OrderColumn = CType(mySQLOrderColumns(idx), OrderColumn)
        mySQLOrderColumns.RemoveAt(idx)
        mySQLOrderColumns.Insert(idx + 1, oc)

        Dim i As Integer = 0
        ' Keys are renumbered 0..n-1 after the move so that GetOrderByColumn still finds entries
        ' by position.
        For Each oc In mySQLOrderColumns
            oc.Key = i
            i += 1
        Next
    End Sub

    ''' <summary>
    ''' Moves the entry one place earlier. idx must be at least 1, or Insert receives -1 and throws.
    ''' </summary>
    Friend Sub OrderColumnMoveUp(ByVal idx As Integer)
        Dim oc As OrderColumn = CType(mySQLOrderColumns(idx), OrderColumn)
        mySQLOrderColumns.RemoveAt(idx)
        mySQLOrderColumns.Insert(idx - 1, oc)

        Dim i As Integer = 0
        For Each oc In mySQLOrderColumns
            oc.Key = i
            i += 1
        Next
    End Sub


    ''' <summary>
    ''' A negative OrdColKey appends a new sort entry for the first orderable column not yet sorted,
    ''' and ColKey is not used in that case. A key of 0 or more updates the entry with that key, or
    ''' appends one with that key if none exists.
    ''' </summary>
    Public Sub SetOrderByColumn(ByRef OrdColKey As Integer, ByRef ColKey As String, ByVal Direction As String, ByVal nRowOrder As Integer)
        Dim sColName As String = ""
        If OrdColKey < 0 Then   'Insert new order key. OrdColKey is zero base index. A negative value will force the addition of a new condition
            Dim oc As OrderColumn
            Dim ahco As ahListContent
            Dim alCols As ArrayList = GetOrderableColumns()
            Dim bUsed As Boolean = False
            ' For example, with orderable columns A, B and C and a sort list that already holds A,
            ' the scan stops at B and the new entry sorts on B.
            For Each ahco In alCols
                bUsed = False
                For Each oc In mySQLOrderColumns
                    If oc.DataColumn.ColumnKey = ahco.Key Then
                        bUsed = True
                        Exit For
                    End If
                Next
                If Not bUsed Then
                    sColName = ahco.Key
                    Exit For
                End If
            Next

            Dim dc As AHDataSourceColumn
            If Not String.IsNullOrEmpty(sColName) Then    'find 1st unused column
                dc = GetColumnByKey(sColName)
                dc.Used = True
            Else
                ' When every orderable column is already sorted, the first one is used again. This
                ' line throws if there are no orderable columns at all.
                ahco = CType(alCols(0), ahListContent)
                dc = GetColumnByKey(ahco.Key)
            End If


            oc = New OrderColumn
            oc.Key = OrdColKey
            oc.DataColumn = dc
            oc.Direction = Direction
            ' RowOrder is the count before adding, so a third entry gets RowOrder 2.
            oc.RowOrder = mySQLOrderColumns.Count
            mySQLOrderColumns.Add(oc)

            ' Renumbering replaces the negative key at once. The new entry's Key equals its index,
            ' for example 2 for the third entry.
            Dim i As Integer = 0
            For Each oc In mySQLOrderColumns
                oc.Key = i
                i += 1
            Next

        Else                'Update order key. If not found, a new one is added.
            ' ColKey must resolve to a column, because dc is dereferenced in both branches below.
            Dim dc As AHDataSourceColumn = GetColumnByKey(ColKey)
            Dim oc As OrderColumn = GetOrderByColumn(OrdColKey)
            If Not IsNothing(oc) Then
                dc.Used = True
                oc.Key = OrdColKey
                oc.DataColumn = dc
                oc.Direction = Direction
                oc.RowOrder = nRowOrder
            Else
                dc.Used = True
                oc = New OrderColumn
                oc.Key = OrdColKey
                oc.DataColumn = dc
                oc.Direction = Direction
                oc.RowOrder = nRowOrder
                mySQLOrderColumns.Add(oc)
            End If
        End If
        Modified = True
    End Sub
    Friend Sub ResetOrderByColumnsOrder()
        Dim oco As New OrderColumn.OrderColumnComparer
        ' The list is sorted with OrderColumn's own comparer, and then the keys are renumbered so
        ' that each key again matches its index.
        mySQLOrderColumns.Sort(oco)
        Dim i As Integer = 0
        For Each oc As OrderColumn In mySQLOrderColumns
            oc.Key = i
            i += 1
        Next
    End Sub
    Friend Function GetOrderByColumn(ByVal key As Integer) As OrderColumn
        ' Returns the first entry whose Key matches, or Nothing when no entry has that key.
        Dim rc As OrderColumn = Nothing
        For Each oc As OrderColumn In mySQLOrderColumns
            If oc.Key = key Then
                rc = oc
                Exit For
            End If
        Next

        Return rc
    End Function
    Friend Function GetOrderByColumns() As ArrayList
        ' Returns the live list, so changes made by callers affect this structure directly.
        Return mySQLOrderColumns
    End Function

    Friend Function GetOrderByTriplet() As ArrayList
        ' Returns one Triplet per entry holding the sort key, the column key and the direction, in
        ' list order.
        Dim alcols As New ArrayList
        For Each oc As OrderColumn In mySQLOrderColumns
            Dim alcol As New Web.UI.Triplet
            alcol.First = oc.Key
            alcol.Second = oc.DataColumn.ColumnKey
            alcol.Third = oc.Direction
            alcols.Add(alcol)
        Next
        Return alcols
    End Function

    ''' <summary>
    ''' This function is used to return all columns that can be used in the Sort Results UI
    ''' Measure, Dimension, Info, Calc, Custom, Statistical  bit, date, char, number
    ''' for now they should not be parameterizable, so we remove blobs and 
    ''' alternate types from the list
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetOrderableColumns() As ArrayList
        ' Builds the list of columns offered for sorting, as key and description pairs.
        ' Descriptions are qualified with the object label only when more than one object is
        ' selected, so a single-object report shows plain column labels.
        Dim alColumns As New ArrayList
        Dim oc As AHDataSourceColumn
        Dim bQualifyLabels As Boolean = True
        If GetSelectedObjectsCount() <= 1 Then
            bQualifyLabels = False
        End If

        ' The category flags are combined with Or so that date, time, number, text and bit columns
        ' pass and other categories are left out.
        Dim inColumnROles As DataCategory = DataCategory.DateTime Or _
                DataCategory.Numeric Or DataCategory.Text Or _
                DataCategory.Bit Or DataCategory.Time
        ' XOR with CT_ALL clears each of the alternate, transformed and annotation flags that
        ' CT_ALL contains, so those column kinds are not offered.
        Dim alCols As ArrayList = Me.AvailableColumns(False, False, _
                inColumnROles, _
                AHDataSourceColumn.ColumnDefinitionType.CT_ALL Xor _
                AHDataSourceColumn.ColumnDefinitionType.CT_ALTERNATE Xor _
                AHDataSourceColumn.ColumnDefinitionType.CT_TRANSFORMED Xor _
                AHDataSourceColumn.ColumnDefinitionType.CT_ANNOTATION, _
                False, True, True)

        For Each oc In alCols
            Dim ahco As New ahListContent
            ahco.Key = oc.ColumnKey
            If bQualifyLabels Then
                ahco.Description = oc.QualifiedLabel
            Else
                ahco.Description = oc.ColumnLabel
            End If
            alColumns.Add(ahco)
        Next
        Return alColumns
    End Function

    Friend Function RemoveDSObject(ByVal ObjectKey As String) As Boolean
        ' Delegates to the primary tree. The "Tb" rows and the sort and parameter lists are not
        ' touched here, unlike in RemoveSelectedDSObject.
        Return myPrimaryObject.RemoveDSObject(ObjectKey)
    End Function

    ''' <summary>
    ''' Returns list of objects to be removed from the data structure
    ''' </summary>
    ''' <param name="ObjectKey">Top object. All underlying objects will be included</param>
    ''' <returns>list of affected objects</returns>
    ''' <remarks>used by WebControlScript.vb DeleteObject()</remarks>
    Friend Function GetListOfObjectsToBeRemoved(ByVal ObjectKey As String) As String()
        Return myPrimaryObject.GetListOfObjectsToBeRemoved(ObjectKey)
    End Function
    ''' <summary>
    ''' Detaches an object from the query. It drops sort entries and fixed parameters whose column
    ''' belongs to the object, then updates the object's "Tb" row and its direct children.
    ''' </summary>
    Friend Sub RemoveSelectedDSObject(ByRef obj As AHDataSourceObject)
        Dim Ndx As Integer

        For Ndx = mySQLOrderColumns.Count - 1 To 0 Step -1
            Dim oc As OrderColumn = mySQLOrderColumns(Ndx)
            ' The parent object is compared by reference, so a duplicate of the same table, which
            ' is a separate instance, keeps its sort entries.
            If oc.DataColumn.ParentObject Is obj Then
                mySQLOrderColumns.Remove(oc)
            End If
        Next

        For Ndx = mySQLParameters.Count - 1 To 0 Step -1
            Dim parm As ngParameter = mySQLParameters(Ndx)
            ' Fixed parameters are removed through RemoveParameter by their ID, not by position.
            If parm.ParamType = ngParameter.ParameterType.Fixed AndAlso parm.Column.ParentObject Is obj Then
                mySQLParameters.RemoveParameter(parm.ID)
            End If
        Next


        ''Enable/Disable child objects
        Dim dtTb As DataTable = Me.ObjectsAndColumns.Tables("Tb")

        ' If the object has no "Tb" row, Find returns Nothing and the next assignment throws.
        Dim drObject As DataRow = dtTb.Rows.Find(obj.ObjectKey)
        drObject("Checked") = "0"
        ' An order of 0 marks the object as not placed, the same value AddDeletedObject and
        ' AddDuplicateObject use.
        drObject("OBJECTORDER") = 0   'reset the order to 0, meaning not set

        ' Only rows whose ParentObjectKey equals this object's key are disabled and unchecked.
        ' Deeper descendants keep their flags.
        For Each drChild As DataRow In dtTb.Rows
            If drChild("ParentObjectKey").ToString = obj.ObjectKey Then
                drChild("Enabled") = "0"
                drChild("Checked") = "0"
            End If
        Next
    End Sub

    ''' <summary>
    ''' Puts an object into the right slot by its ObjectType: "C", "S" and "CU" fill the special
    ''' slots, and any other type becomes the primary or a join. For ordinary objects it then
    ''' refreshes the "Tb" rows and adds the joins now reachable. Required editable filters of the
    ''' object are appended to the parameters.
    ''' </summary>
    Friend Function AddSelectedDSObject( _
        ByVal ObjectKey As String, _
        ByRef DBInfo As ahMetadata, _
        ByVal Roles As String, _
        ByRef obj As AHDataSourceObject, _
        ByVal ParentObjectKey As String) As Boolean

        Dim bSuccess As Boolean = True

        Dim RowFound As Boolean = False
        Dim bDriving As Boolean = False


        ' VB's And evaluates all three comparisons; the test is true only for types outside "C",
        ' "S" and "CU".
        If obj.ObjectType <> "C" And obj.ObjectType <> "S" And obj.ObjectType <> "CU" Then
            'non C & S objects
            If obj.RelationID = 0 Then
                myPrimaryObject = obj
                bDriving = True
            Else
                ' A joined object needs an existing primary; otherwise this call throws.
                myPrimaryObject.AddJoin(ParentObjectKey, obj)
            End If
            Me.RefreshDSDataSetForObject(DBInfo, Roles, obj.ObjectID, ObjectKey, bDriving, obj.RelationID.ToString, obj.Database.ID)
        ElseIf obj.ObjectType = "C" Then
            myDSCalculatedObject = obj
        ElseIf obj.ObjectType = "S" Then
            myDSStatisticalObject = obj
        ElseIf obj.ObjectType = "CU" Then
            myDSCustomObject = obj
        End If

        Dim parm As ngParameter
        ' Only RequiredEditable filters are taken. Each records its owning object, which the XML
        ' loader later uses for the database type check, and each is matched there by ParamName.
        If Not IsNothing(obj.RequiredFilters) Then
            For Each parm In obj.RequiredFilters
                If parm.ParamType = ngParameter.ParameterType.RequiredEditable Then
                    'property set. Used to check the certification of all fixed required parameter objects in Datastructure.AddJoin
                    parm.RequiredFilterObject = obj
                    Parameters.Add(parm)
                End If
            Next
        End If
        Modified = True
        ' Neither flag changes after it is initialised, so the result is True.
        Return (bSuccess And Not RowFound)
    End Function

    ''' <summary>
    ''' Copies a column's current label, definition, presentation and type into its "Cl" row. The
    ''' row is found among the child rows of the parent object's "Tb" row by ColumnID, and only the
    ''' first match is updated.
    ''' </summary>
    Friend Sub UpdateColumn(ByRef oc As AHDataSourceColumn)
        Dim drs As DataRowCollection = Me.ObjectsAndColumns.Tables("Tb").Rows
        Dim drObject As DataRow = drs.Find(oc.ParentObject.ObjectKey)
        Dim drChilds() As DataRow

        ' Relations(0) is taken to be the object-to-column relation.
        drChilds = drObject.GetChildRows(Me.ObjectsAndColumns.Relations(0))

        For Each drChild As DataRow In drChilds
            If oc.ColumnID = CInt(drChild("ColumnID")) Then
                drChild("ColumnName") = oc.ColumnLabel
                drChild("ColDesc") = oc.ColumnLabel
                drChild("Definition") = oc.ColumnDefinition
                drChild("Explanation") = oc.ColumnExplanation
                drChild("Presentation") = oc.Presentation
                ' Parsing the type's own name gives back the same OleDbType, so the row stores
                ' that type's integer code.
                drChild("DataType") = CInt(System.Enum.Parse(GetType(OleDb.OleDbType), oc.DataType.ToString))
                ' Display format and alignment are reset to the defaults for the data type, so any
                ' custom format on the row is replaced.
                drChild("DisplayFormat") = ahUtility.GetColumnDefaultDisplayFormat(oc.DataType)
                drChild("Alignment") = ahUtility.GetColumnDefaultAlignment(oc.DataType)
                drChild("ExplanationID") = oc.FunctionType
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates the calculated object and its "Tb" row the first time it is needed, and does nothing
    ''' if the object already exists. Needs a primary object for its Database.
    ''' </summary>
    Friend Sub AddCalculationObject()
        If IsNothing(myDSCalculatedObject) Then  '//-- add calculations object 
            Dim dtObjAndCol As DataTable = ObjectsAndColumns.Tables("Tb")
            Dim drNewObjRow As DataRow
            drNewObjRow = dtObjAndCol.NewRow()
            drNewObjRow("ObjectID") = -1
            drNewObjRow("JoinedByRelationID") = 0
            drNewObjRow("JoinDirection") = 0
            drNewObjRow("RelationName") = ""
            drNewObjRow("ObjectKey") = "-1"
            drNewObjRow("Tooltip") = "user-defined calculated columns"
            drNewObjRow("ObjectSchema") = ""
            drNewObjRow("ObjectName") = "MyCalc"
            drNewObjRow("ObjectLabel") = "Calculated Columns"
            drNewObjRow("ObjectAlias") = "MyCalc"
            drNewObjRow("ObjectType") = "C"
            drNewObjRow("Definition") = ""
            drNewObjRow("Deleted") = 0
            drNewObjRow("Enabled") = 1
            drNewObjRow("ShowMe") = 1
            drNewObjRow("Checked") = 1
            drNewObjRow("Expanded") = 0
            ' RefreshDSDataSetForObject gives added objects Integer.MaxValue - (count + 1) and the
            ' statistical row Integer.MaxValue - 1, so this row holds the highest order value.
            drNewObjRow("OBJECTORDER") = Integer.MaxValue
            drNewObjRow("HideObject") = 0
            drNewObjRow("IsCatalogue") = 1

            ' The row is inserted at position 0 and not appended.
            dtObjAndCol.Rows.InsertAt(drNewObjRow, 0) 'insert into object table to trigger update in report explorer.
            Dim dso As AHDataSourceObject
            dso = New AHDataSourceObject
            dso.Database = PrimaryObject.Database

            dso.ObjectID = -1
            dso.ObjectKey = "-1"
            dso.ObjectSchema = ""
            dso.ObjectName = "MyCalc"
            dso.ObjectLabel = "Calculated Columns"
            ' The alias is read back from the new row so the object and its row carry the same
            ' text.
            dso.SetObjectAlias(drNewObjRow("ObjectAlias").ToString())
            dso.ObjectDefinition = ""
            dso.ObjectType = "C"
            dso.RelationID = 0
            dso.RelationDirection = 0
            myDSCalculatedObject = dso
            Modified = True
        End If

    End Sub

    ''' <summary>
    ''' Returns the smallest positive ID not used by any column in the list. For example, IDs 1, 2
    ''' and 4 give 3, and an empty list gives 1. Each candidate scans the whole list, so the cost
    ''' grows with the square of the column count.
    ''' </summary>
    Private Function GetUniqueColumnID(ByRef alColumns As ArrayList) As Integer
        Dim iID As Integer = 0
        Dim bUnique As Boolean = False

        While Not bUnique
            bUnique = True
            iID += 1

            For Each dsc As AHDataSourceColumn In alColumns
                If dsc.ColumnID = iID Then
                    bUnique = False
                    Exit For
                End If
            Next

        End While
        Return iID
    End Function
    ''' <summary>
    ''' Adds a calculated column row to "Cl", creating the calculated object first if needed. A
    ''' ColumnID of 0 asks for the next free ID. Returns the ID used. Only the DataSet row is added
    ''' here; no AHDataSourceColumn is added to the object's Columns.
    ''' </summary>
    Friend Function AddCalculatedColumn( _
        ByVal ColumnID As Integer, _
        ByVal ColumnName As String, _
        ByVal sActualFormula As String, _
        ByVal sPresentation As String, _
        ByVal dtDataType As OleDb.OleDbType, _
        ByVal IsBroken As Boolean) As Integer

        AddCalculationObject()

        Dim iColumnID As Integer = ColumnID
        If iColumnID = 0 Then
            ' Free IDs are counted only among the calculated object's columns, so the first
            ' calculated column gets 1 even if other objects have a column 1.
            Dim AvailableColumns As ArrayList = myDSCalculatedObject.AvailableColumns(False, False)
            iColumnID = GetUniqueColumnID(AvailableColumns)
        End If

        Dim dtDSColumns As DataTable = ObjectsAndColumns.Tables("Cl")
        With dtDSColumns
            Dim drNewColRow As DataRow = dtDSColumns.NewRow()
            drNewColRow("ObjectID") = -1
            drNewColRow("ObjectKey") = -1
            drNewColRow("ColumnID") = iColumnID
            drNewColRow("ColumnName") = ColumnName
            ' The alias is built from the column name, for example "Net Sales" gives "Net_Sales".
            Dim sColumnAlias As String = GetValidColumnAlias("-1_" & iColumnID.ToString, ColumnName)
            drNewColRow("ColumnAlias") = sColumnAlias
            drNewColRow("ColumnType") = "C"
            drNewColRow("ColDesc") = ColumnName
            drNewColRow("ExplanationID") = 0
            drNewColRow("Definition") = sActualFormula
            drNewColRow("Explanation") = sPresentation
            drNewColRow("Presentation") = sPresentation
            drNewColRow("Checked") = 0
            drNewColRow("Used") = 0

            drNewColRow("DataType") = CInt(System.Enum.Parse(GetType(OleDb.OleDbType), dtDataType.ToString))
            drNewColRow("DisplayFormat") = ahUtility.GetColumnDefaultDisplayFormat(dtDataType)
            drNewColRow("Alignment") = ahUtility.GetColumnDefaultAlignment(dtDataType)
            drNewColRow("LinkRptID") = 0
            drNewColRow("LinkURL") = ""
            ' ColumnOrder equals the ID, so new columns sort after columns with lower IDs.
            drNewColRow("ColumnOrder") = iColumnID
            ' A broken formula is stored with Deleted = 1, the same flag AddDeletedColumn sets on
            ' placeholder rows.
            If IsBroken Then
                drNewColRow("Deleted") = 1
            Else
                drNewColRow("Deleted") = 0
            End If
            drNewColRow("AccessType") = 1

            .Rows.Add(drNewColRow)
        End With

        Modified = True
        Return iColumnID
    End Function


    ''' <summary>
    ''' References go first, then the column instance, then its "Cl" row. When the last calculated
    ''' column goes, the whole calculated object and its "Tb" row are removed too.
    ''' </summary>
    Friend Sub RemoveCalculatedColumn(ByRef oc As AHDataSourceColumn)
        RemoveColumn(oc)

        myDSCalculatedObject.Columns.Remove(oc)

        'remove column from datatable
        Dim drObject As DataRow = myObjectsAndColumns.Tables("Tb").Rows.Find("-1")
        Dim drCol As DataRow
        Dim dr As DataRow = Nothing

        ' Columns are found through the "ObjectsToColumns" relation from the "-1" row and matched
        ' by ColumnID. A missing row is skipped.
        Dim drs() As DataRow = drObject.GetChildRows("ObjectsToColumns")
        For Each drCol In drs
            If CInt(drCol("ColumnID")) = oc.ColumnID Then
                dr = drCol
                Exit For
            End If
        Next

        If Not IsNothing(dr) Then
            myObjectsAndColumns.Tables("Cl").Rows.Remove(dr)
        End If

        If myDSCalculatedObject.Columns.Count = 0 Then
            RemoveCalculatedObject()
        End If

        Modified = True

    End Sub

    ''' <summary>
    ''' RemoveSelectedDSObject runs while the "-1" row still exists, because it finds and edits that
    ''' row. Only afterwards is the row deleted. Reversing the two steps makes Find return Nothing
    ''' and the edit throw.
    ''' </summary>
    Friend Sub RemoveCalculatedObject()
        If Not IsNothing(myDSCalculatedObject) Then
            RemoveSelectedDSObject(myDSCalculatedObject)

            myDSCalculatedObject = Nothing
            With myObjectsAndColumns.Tables("Tb")
                Dim dr As DataRow = .Rows.Find("-1")
                .Rows.Remove(dr)
            End With
            Modified = True
        End If
    End Sub

    ''' <summary>
    ''' Works like RemoveCalculatedColumn but uses the custom object and its "-3" row.
    ''' </summary>
    Friend Sub RemoveCustomColumn(ByRef oc As AHDataSourceColumn)
        RemoveColumn(oc)

        myDSCustomObject.Columns.Remove(oc)

        'remove column from datatable
        Dim drObject As DataRow = myObjectsAndColumns.Tables("Tb").Rows.Find("-3")
        Dim drCol As DataRow
        Dim dr As DataRow = Nothing

        Dim drs() As DataRow = drObject.GetChildRows("ObjectsToColumns")
        For Each drCol In drs
            If CInt(drCol("ColumnID")) = oc.ColumnID Then
                dr = drCol
                Exit For
            End If
        Next

        If Not IsNothing(dr) Then
            myObjectsAndColumns.Tables("Cl").Rows.Remove(dr)
        End If

        If myDSCustomObject.Columns.Count = 0 Then
            RemoveCustomObject()
        End If

        Modified = True
    End Sub


    ''' <summary>
    ''' Works like RemoveCalculatedObject for the custom object. The "-3" row must still exist when
    ''' RemoveSelectedDSObject runs.
    ''' </summary>
    Friend Sub RemoveCustomObject()
        If Not IsNothing(myDSCustomObject) Then
            RemoveSelectedDSObject(myDSCustomObject)

            myDSCustomObject = Nothing
            With myObjectsAndColumns.Tables("Tb")
                Dim dr As DataRow = .Rows.Find("-3")
                .Rows.Remove(dr)
            End With
            Modified = True
        End If
    End Sub
    ''' <summary>
    ''' Works like RemoveCalculatedColumn but uses the statistical object and its "-2" row.
    ''' </summary>
    Friend Sub RemoveStatisticalColumn(ByRef oc As AHDataSourceColumn)
        RemoveColumn(oc)

        myDSStatisticalObject.Columns.Remove(oc)

        'remove column from datatable
        Dim drObject As DataRow = myObjectsAndColumns.Tables("Tb").Rows.Find("-2")
        Dim drCol As DataRow
        Dim dr As DataRow = Nothing

        Dim drs() As DataRow = drObject.GetChildRows("ObjectsToColumns")
        For Each drCol In drs
            If CInt(drCol("ColumnID")) = oc.ColumnID Then
                dr = drCol
                Exit For
            End If
        Next

        If Not IsNothing(dr) Then
            myObjectsAndColumns.Tables("Cl").Rows.Remove(dr)
        End If

        If myDSStatisticalObject.Columns.Count = 0 Then
            RemoveStatisticalObject()
        End If

        Modified = True

    End Sub


    ''' <summary>
    ''' Works like RemoveCalculatedObject for the statistical object, in the same order for the same
    ''' reason.
    ''' </summary>
    Friend Sub RemoveStatisticalObject()
        If Not IsNothing(myDSStatisticalObject) Then
            RemoveSelectedDSObject(myDSStatisticalObject)

            myDSStatisticalObject = Nothing
            With myObjectsAndColumns.Tables("Tb")
                Dim dr As DataRow = .Rows.Find("-2")
                .Rows.Remove(dr)
            End With
            Modified = True
        End If
    End Sub

    ''' <summary>
    ''' Creates the statistical object and its "-2" row once, in the same way as
    ''' AddCalculationObject, and needs a primary object for its Database.
    ''' </summary>
    Friend Sub AddStatisticalObject()

        If IsNothing(myDSStatisticalObject) Then  '//-- add statistical object 
            Dim dtObjAndCol As DataTable = myObjectsAndColumns.Tables("Tb")
            Dim drNewObjRow As DataRow
            drNewObjRow = dtObjAndCol.NewRow()
            drNewObjRow("ObjectID") = -2
            drNewObjRow("JoinedByRelationID") = 0
            drNewObjRow("JoinDirection") = 0
            drNewObjRow("RelationName") = ""
            drNewObjRow("ObjectKey") = "-2"
            drNewObjRow("Tooltip") = "user-defined statistical columns"
            drNewObjRow("ObjectSchema") = ""
            drNewObjRow("ObjectName") = "MyStat"
            drNewObjRow("ObjectLabel") = "Statistical Columns"
            drNewObjRow("ObjectAlias") = "MyStat"
            drNewObjRow("ObjectType") = "S"
            drNewObjRow("Definition") = ""
            drNewObjRow("Deleted") = 0
            drNewObjRow("Enabled") = 1
            drNewObjRow("ShowMe") = 1
            drNewObjRow("Checked") = 1
            drNewObjRow("Expanded") = 0
            ' The statistical row is placed one below the calculated row's Integer.MaxValue.
            ' RefreshDSDataSetForObject applies the same value again on each refresh.
            drNewObjRow("OBJECTORDER") = Integer.MaxValue - 1
            drNewObjRow("HideObject") = 0
            drNewObjRow("IsCatalogue") = 1

            dtObjAndCol.Rows.InsertAt(drNewObjRow, 0) 'insert into object table to trigger update in report explorer.
            Dim dso As AHDataSourceObject
            dso = New AHDataSourceObject()
            dso.Database = PrimaryObject.Database
            dso.ObjectID = -2
            dso.ObjectKey = "-2"
            dso.ObjectSchema = ""
            dso.ObjectName = "MyStat"
            dso.ObjectLabel = "Statistical Columns"
            dso.SetObjectAlias(drNewObjRow("ObjectAlias").ToString())
            dso.ObjectDefinition = ""
            dso.ObjectType = "S"
            dso.RelationID = 0
            dso.RelationDirection = 0
            myDSStatisticalObject = dso
            Modified = True
        End If

    End Sub
    ''' <summary>
    ''' Adds a statistical column row to "Cl", creating the statistical object if needed, and
    ''' returns the ID used. An inID of 0 picks the next free ID among statistical columns. Data
    ''' type and format depend on the function.
    ''' </summary>
    Friend Function AddStatisticalColumn( _
        ByVal ColumnName As String, _
        ByVal Presentation As String, _
        ByVal sActualFormula As String, _
        ByVal FunctionType As AHDataSourceColumn.StatisticalFunction, _
        ByVal IsBroken As Boolean, Optional ByVal inID As Integer = 0, Optional ByVal ColDataType As System.Data.OleDb.OleDbType = OleDb.OleDbType.Decimal, Optional ByVal ColDisplayType As String = "General Number") As Integer

        AddStatisticalObject()
        Dim iColumnID As Integer = inID
        If iColumnID = 0 Then
            Dim AvailableColumns As ArrayList = myDSStatisticalObject.AvailableColumns(False, False)
            iColumnID = GetUniqueColumnID(AvailableColumns)
        End If


        Dim dtDSColumns As DataTable = myObjectsAndColumns.Tables("Cl")
        With dtDSColumns
            Dim drNewColRow As DataRow = .NewRow
            drNewColRow("ObjectID") = -2
            drNewColRow("ObjectKey") = -2
            drNewColRow("ColumnID") = iColumnID
            drNewColRow("ColumnName") = ColumnName
            Dim sColumnAlias As String = GetValidColumnAlias("-2_" & iColumnID.ToString, ColumnName)
            drNewColRow("ColumnAlias") = sColumnAlias
            drNewColRow("ColumnType") = "S"
            drNewColRow("Definition") = sActualFormula
            drNewColRow("ColDesc") = ColumnName
            drNewColRow("ExplanationID") = FunctionType
            drNewColRow("Presentation") = Presentation
            drNewColRow("Explanation") = Presentation
            drNewColRow("Checked") = 0
            drNewColRow("Used") = 0
            ' Count, Sum and Average always give a Decimal with "General Number" format. Minimum
            ' and Maximum keep the type of what they measure, so the caller's type and format are
            ' used. For any other function, DataType and DisplayFormat are not set here.
            Select Case FunctionType
                Case AHDataSourceColumn.StatisticalFunction.Count, AHDataSourceColumn.StatisticalFunction.Sum, AHDataSourceColumn.StatisticalFunction.Average
                    drNewColRow("DataType") = CInt(OleDb.OleDbType.Decimal)
                    drNewColRow("DisplayFormat") = "General Number"
                Case AHDataSourceColumn.StatisticalFunction.Minimum, AHDataSourceColumn.StatisticalFunction.Maximum

                    drNewColRow("DataType") = CInt(ColDataType)
                    drNewColRow("DisplayFormat") = ColDisplayType
            End Select

            ' Alignment is always "Right" for statistical columns, whatever the data type.
            drNewColRow("Alignment") = "Right" 'should be numeric
            drNewColRow("LinkRptID") = 0
            drNewColRow("LinkURL") = ""
            drNewColRow("ColumnOrder") = iColumnID
            If IsBroken Then
                drNewColRow("Deleted") = 1
            Else
                drNewColRow("Deleted") = 0
            End If
            drNewColRow("AccessType") = 1

            .Rows.Add(drNewColRow)
        End With

        Modified = True
        Return iColumnID
    End Function

    ''' <summary>
    ''' Turns a column name into an alias. sColumnKey does not affect the result.
    ''' </summary>
    Private Function GetValidColumnAlias(ByVal sColumnKey As String, ByVal sColumnName As String) As String
        ' Each whitespace or non-word character becomes an underscore, so "Net Sales %" becomes
        ' "Net_Sales__".
        Dim sColumnLabel As String = Regex.Replace(sColumnName, "[\s\W]", "_")
        Dim tstName As New Regex("^\d{1}")
        ' A leading digit is removed one at a time. If one character is left it becomes "C", which
        ' ends the loop. For example, "2nd Total" gives "nd_Total", and "12" gives "2" and then
        ' "C".
        While tstName.IsMatch(sColumnLabel)
            sColumnLabel = sColumnLabel.Substring(1)
            If sColumnLabel.Length = 1 Then
                sColumnLabel = "C" 'arbitrary prefix to exit loop
            End If
        End While
        Return sColumnLabel
    End Function

    ''' <summary>
    ''' Adds a placeholder "Cl" row for a column that no longer exists, marked Deleted with a
    ''' VarChar type and empty presentation fields, and returns the row so the caller can fill in
    ''' more.
    ''' </summary>
    Friend Function AddDeletedColumn(ByRef obj As AHDataSourceObject, ByVal ID As Integer, ByVal ColumnName As String, ByVal ColumnType As String) As DataRow
        Dim dtDSColumns As DataTable = myObjectsAndColumns.Tables("Cl")
        Dim drNewColRow As DataRow

        drNewColRow = dtDSColumns.NewRow()
        drNewColRow("Deleted") = 1
        drNewColRow("ObjectID") = obj.ObjectID
        drNewColRow("ColumnID") = ID
        drNewColRow("ColumnName") = ColumnName
        drNewColRow("ColumnType") = ColumnType

        drNewColRow("ColDesc") = ColumnName
        drNewColRow("ColumnAlias") = ""

        drNewColRow("Checked") = 0
        drNewColRow("Used") = 0

        drNewColRow("DataType") = CInt(OleDb.OleDbType.VarChar)
        drNewColRow("ColumnOrder") = ID
        drNewColRow("AccessType") = 1
        drNewColRow("Explanation") = ""
        drNewColRow("Alignment") = ""
        drNewColRow("LinkRptID") = 0
        drNewColRow("LinkURL") = ""
        drNewColRow("DisplayFormat") = ""
        drNewColRow("Presentation") = ""
        ' Rows from this method are stored with ColumnType "D", the same letter AddDeletedObject
        ' uses for broken objects.
        drNewColRow("ColumnType") = "D"

        dtDSColumns.Rows.Add(drNewColRow)

        Modified = True

        Return drNewColRow
    End Function

    ''' <summary>
    ''' Adds a placeholder "Tb" row for an object that can no longer be found, and returns it. The
    ''' row stays enabled but unchecked, so the object is listed as broken without being part of the
    ''' query.
    ''' </summary>
    Friend Function AddDeletedObject(ByVal sObjectSchema As String, ByVal sObjectName As String, ByVal ID As Integer, ByVal ObjectKey As String, ByVal ObjectType As String, ByVal ParentObjectKey As String, ByVal DatabaseID As String) As DataRow
        Dim dtDSObjects As DataTable = myObjectsAndColumns.Tables("Tb")
        Dim drNewObjRow As DataRow

        drNewObjRow = dtDSObjects.NewRow()
        drNewObjRow("Deleted") = 1
        drNewObjRow("DatabaseID") = DatabaseID
        drNewObjRow("ObjectID") = ID
        drNewObjRow("JoinedByRelationID") = 0
        drNewObjRow("JoinDirection") = 0
        drNewObjRow("RelationName") = ""
        drNewObjRow("ObjectKey") = ObjectKey
        drNewObjRow("ParentObjectKey") = ParentObjectKey

        drNewObjRow("Tooltip") = "Broken object"
        drNewObjRow("ObjectSchema") = sObjectSchema
        ' The " (Broken)" suffix goes into both the name and the label, so the designer shows the
        ' marker wherever the object appears.
        drNewObjRow("ObjectName") = sObjectName & " (Broken)"    '// for sql statement name 
        drNewObjRow("ObjectLabel") = sObjectName & " (Broken)"  '// for display name on main screen
        drNewObjRow("ObjectAlias") = ""
        drNewObjRow("ObjectType") = "D"
        drNewObjRow("Definition") = ""
        drNewObjRow("Enabled") = 1    '//-- enabled ( can be added)
        drNewObjRow("ShowMe") = 1
        drNewObjRow("Checked") = 0
        drNewObjRow("Expanded") = 0
        drNewObjRow("OBJECTORDER") = 0    '-- 0 unknown not set - > if set it is multy selected objects
        drNewObjRow("HideObject") = 0    '// 0 not hidden 1 hidden
        drNewObjRow("IsCatalogue") = 1

        dtDSObjects.Rows.Add(drNewObjRow)

        Modified = True

        Return drNewObjRow
    End Function


    ''' <summary>
    ''' Works like AddCalculatedColumn for the custom object: it uses key "-3" and column type "CU",
    ''' and free IDs are counted among custom columns only.
    ''' </summary>
    Friend Function AddCustomColumn( _
        ByVal ColumnID As Integer, _
        ByVal ColumnName As String, _
        ByVal sActualFormula As String, _
        ByVal sPresentation As String, _
        ByVal dtDataType As OleDb.OleDbType, _
        ByVal IsBroken As Boolean) As Integer

        AddCustomObject()

        Dim iColumnID As Integer = ColumnID
        If iColumnID = 0 Then
            Dim AvailableColumns As ArrayList = myDSCustomObject.AvailableColumns(False, False)
            iColumnID = GetUniqueColumnID(AvailableColumns)
        End If

        Dim dtDSColumns As DataTable = ObjectsAndColumns.Tables("Cl")
        With dtDSColumns
            Dim drNewColRow As DataRow = dtDSColumns.NewRow()
            drNewColRow("ObjectID") = -3
            drNewColRow("ObjectKey") = -3
            drNewColRow("ColumnID") = iColumnID
            drNewColRow("ColumnName") = ColumnName
            Dim sColumnAlias As String = GetValidColumnAlias("-3_" & iColumnID.ToString, ColumnName)
            drNewColRow("ColumnAlias") = sColumnAlias
            drNewColRow("ColumnType") = "CU"
            drNewColRow("ColDesc") = ColumnName
            drNewColRow("ExplanationID") = 0
            drNewColRow("Definition") = sActualFormula
            drNewColRow("Explanation") = sPresentation
            drNewColRow("Presentation") = sPresentation
            drNewColRow("Checked") = 0
            drNewColRow("Used") = 0

            drNewColRow("DataType") = CInt(System.Enum.Parse(GetType(OleDb.OleDbType), dtDataType.ToString))
            drNewColRow("DisplayFormat") = ahUtility.GetColumnDefaultDisplayFormat(dtDataType)
            drNewColRow("Alignment") = ahUtility.GetColumnDefaultAlignment(dtDataType)
            drNewColRow("LinkRptID") = 0
            drNewColRow("LinkURL") = ""
            drNewColRow("ColumnOrder") = iColumnID
            If IsBroken Then
                drNewColRow("Deleted") = 1
            Else
                drNewColRow("Deleted") = 0
            End If
            drNewColRow("AccessType") = 1

            .Rows.Add(drNewColRow)
        End With

        Modified = True
        Return iColumnID
    End Function

    ''' <summary>
    ''' Creates the custom object and its "-3" row once, in the same way as AddCalculationObject,
    ''' and needs a primary object for its Database.
    ''' </summary>
    Friend Sub AddCustomObject()
        If IsNothing(myDSCustomObject) Then  '//-- add custom object 
            Dim dtObjAndCol As DataTable = ObjectsAndColumns.Tables("Tb")
            Dim drNewObjRow As DataRow
            drNewObjRow = dtObjAndCol.NewRow()
            drNewObjRow("ObjectID") = -3
            drNewObjRow("JoinedByRelationID") = 0
            drNewObjRow("JoinDirection") = 0
            drNewObjRow("RelationName") = ""
            drNewObjRow("ObjectKey") = "-3"
            drNewObjRow("Tooltip") = "user-defined custom columns"
            drNewObjRow("ObjectSchema") = ""
            drNewObjRow("ObjectName") = "MyCust"
            drNewObjRow("ObjectLabel") = "Custom Columns"
            drNewObjRow("ObjectAlias") = "MyCust"
            drNewObjRow("ObjectType") = "CU"
            drNewObjRow("Definition") = ""
            drNewObjRow("Deleted") = 0
            drNewObjRow("Enabled") = 1
            drNewObjRow("ShowMe") = 1
            drNewObjRow("Checked") = 1
            drNewObjRow("Expanded") = 0
            ' The custom row gets the same order value as the calculated row.
            ' RefreshDSDataSetForObject resets only the "-1" and "-2" rows, so this value is not
            ' set again there.
            drNewObjRow("OBJECTORDER") = Integer.MaxValue
            drNewObjRow("HideObject") = 0
            drNewObjRow("IsCatalogue") = 1

            dtObjAndCol.Rows.InsertAt(drNewObjRow, 0) 'insert into object table to trigger update in report explorer.
            Dim dso As AHDataSourceObject
            dso = New AHDataSourceObject
            dso.Database = PrimaryObject.Database

            dso.ObjectID = -3
            dso.ObjectKey = "-3"
            dso.ObjectSchema = ""
            dso.ObjectName = "MyCust"
            dso.ObjectLabel = "Custom Columns"
            dso.SetObjectAlias(drNewObjRow("ObjectAlias").ToString())
            dso.ObjectDefinition = ""
            dso.ObjectType = "CU"
            dso.RelationID = 0
            dso.RelationDirection = 0
            myDSCustomObject = dso
            Modified = True
        End If

    End Sub

    ''' <summary>
    ''' Reads the OrderBy and Parameter elements written by ToXML. Columns are resolved against the
    ''' objects already added, so objects must be in place first. Sort entries are appended, and
    ''' fixed parameters are added as new entries. Non-fixed parameters update the matching required
    ''' filters that AddSelectedDSObject already attached.
    ''' </summary>
    Friend Sub GetOrderAndParamFromXML(ByRef nodData As XmlNode, ByVal MaxRecords As Integer, ByRef DBInfo As ahMetadata)
        Dim nodOrderBy As XmlNode = nodData.SelectSingleNode("OrderBy")
        If Not IsNothing(nodOrderBy) Then
            If Not IsNothing(nodOrderBy.Attributes("TopNRows")) Then
                ' The attribute text is converted to an integer. A nonzero MaxRecords caps the
                ' value: TopNRows 500 with MaxRecords 100 becomes 100, while MaxRecords 0 leaves
                ' it at 500.
                myTopNRows = nodOrderBy.Attributes("TopNRows").Value
                If MaxRecords <> 0 And myTopNRows > MaxRecords Then
                    myTopNRows = MaxRecords
                End If

            End If

            Dim nodSortColumn As XmlElement
            Dim iColIndex As Integer = 0
            For Each nodSortColumn In nodOrderBy.SelectNodes("Column")

                Dim sColID As String = nodSortColumn.GetAttribute("ColumnID")
                Dim dsc As AHDataSourceColumn
                Dim sObjectKey As String
                ' Older files name the object by ObjectIdentifier instead of ObjectKey, so those
                ' entries are resolved through the old identifier lookup.
                If IsNothing(nodSortColumn.Attributes("ObjectKey")) Then
                    sObjectKey = nodSortColumn.GetAttribute("ObjectIdentifier")
                    dsc = GetColumnByOldObjectIdentifierAndColumnID(sObjectKey, sColID)
                Else
                    sObjectKey = nodSortColumn.GetAttribute("ObjectKey")
                    dsc = GetColumnByObjectKeyAndColumnID(sObjectKey, sColID)
                End If

                ' Keys are numbered 0, 1, 2 in document order and appended to the existing list,
                ' so this expects a list emptied by Reset or New. A column that cannot be resolved
                ' is left out of the sort.
                If IsNothing(dsc) Then Continue For
                Dim ocSort As New OrderColumn()
                ocSort.Key = iColIndex
                ocSort.DataColumn = dsc

                ocSort.Direction = nodSortColumn.GetAttribute("Direction")
                iColIndex += 1
                mySQLOrderColumns.Add(ocSort)
            Next

            Modified = True
        End If


        Dim nodParams As XmlNode = nodData.SelectSingleNode("Parameter")

        If Not IsNothing(nodParams) Then

            Dim nodParamColumn As XmlElement
            For Each nodParamColumn In nodParams.SelectNodes("Column")

                Dim PT As ngParameter.ParameterType
                ' Files without ParamType contain only fixed parameters, so a missing attribute is
                ' read as Fixed.
                If IsNothing(nodParamColumn.Attributes("ParamType")) Then
                    PT = ngParameter.ParameterType.Fixed
                Else
                    PT = CInt(nodParamColumn.GetAttribute("ParamType"))
                End If

                If PT = ngParameter.ParameterType.Fixed Then

                    Dim sColID As String = nodParamColumn.GetAttribute("ColumnID")

                    Dim dsc As AHDataSourceColumn

                    Dim sObjectKey As String
                    If IsNothing(nodParamColumn.Attributes("ObjectKey")) Then
                        sObjectKey = nodParamColumn.GetAttribute("ObjectIdentifier")
                        dsc = GetColumnByOldObjectIdentifierAndColumnID(sObjectKey, sColID)
                    Else
                        sObjectKey = nodParamColumn.GetAttribute("ObjectKey")
                        dsc = GetColumnByObjectKeyAndColumnID(sObjectKey, sColID)
                    End If

                    ' The new parameter is added even when its column could not be resolved. In
                    ' that case dsc is Nothing and the code below that reads .Column must cope
                    ' with it.
                    Dim sxml As New ngParameter()
                    With sxml
                        .ParamType = PT
                        .ID = nodParamColumn.GetAttribute("ID")
                        .Column = dsc
                        .Broken = False

                        'to support old id/operator relationship
                        Dim oo As New ahOperators
                        Dim sOperator As String = nodParamColumn.GetAttribute("Operator")
                        ' The two data entry list operator names are read as "In list" and "Not in
                        ' list" with control type "ta". Other names, including the invariant names
                        ' ToXML writes, are looked up as given.
                        If sOperator.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "in data entry list" Then  'json and xml report templates and other report templates
                            .Operator = oo("In list")
                            .ControlType = "ta"
                        ElseIf sOperator.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "not in data entry list" Then
                            .Operator = oo("Not in list")
                            .ControlType = "ta"
                        Else
                            .Operator = oo(sOperator)
                            .ControlType = nodParamColumn.GetAttribute("ControlType")
                        End If

                        ' CBool fails on an empty or non-Boolean text, so Ask must be present.
                        .Ask = CBool(nodParamColumn.GetAttribute("Ask"))
                        .Caption = nodParamColumn.GetAttribute("Caption")

                        .BitCmd = nodParamColumn.GetAttribute("BitCmd")

                        Dim sParamDispMod As String = nodParamColumn.GetAttribute("ParamDisplayMode")
                        If sParamDispMod <> String.Empty Then
                            .ParamDisplayMode = sParamDispMod
                        End If

                        sParamDispMod = nodParamColumn.GetAttribute("OfferAllOption")
                        If sParamDispMod <> String.Empty Then
                            .OfferAllOption = CBool(sParamDispMod)
                        End If

                        ' CInt fails on an empty text, so every fixed parameter entry needs a
                        ' Level attribute, which ToXML always writes.
                        .Level = CInt(nodParamColumn.GetAttribute("Level"))

                        Dim nodParamValues As XmlNodeList = nodParamColumn.SelectNodes("Value")
                        If Not nodParamValues Is Nothing AndAlso nodParamValues.Count > 0 Then
                            Dim nodpv As XmlElement
                            Dim atr As String
                            For Each nodpv In nodParamValues
                                Dim sxmlv As New ngParamValue()
                                atr = nodpv.GetAttribute("Value")
                                sxmlv.Value = atr

                                atr = nodpv.GetAttribute("ValueType")
                                ' A stored value type is parsed ignoring case. For PostgreSQL
                                ' columns, bit values "0" and "1" become "false" and "true". Any
                                ' other text is left unchanged.
                                If atr <> String.Empty Then
                                    sxmlv.ValueType = CType(System.Enum.Parse(GetType(E_ValueType), atr, True), E_ValueType)
                                    If sxmlv.ValueType = E_ValueType.EVT_Bit AndAlso Not IsNothing(dsc) AndAlso dsc.ParentObject.Database.DatabaseType = ahUtility.DatabaseType.DB_TYPE_POSTGRESQL Then
                                        'not a good solution. what happens if the bit parameter as 2 values?
                                        If sxmlv.Value = "0" Then
                                            sxmlv.Value = "false"
                                        ElseIf sxmlv.Value = "1" Then
                                            sxmlv.Value = "true"
                                        End If
                                    End If
                                Else    'CommandType
                                    ' Without a stored type, the operator's number of values
                                    ' decides. 1 or 2 gives Specific, raised to DateToken for a
                                    ' date column whose value contains "@Date.", or set to Bit for
                                    ' a bit column. 3 or 4 gives List, and 5 gives Filter. This
                                    ' path reads .Column.DataType, so the column must have
                                    ' resolved.
                                    Dim opNumOfValues As Integer = .Operator.NumberOfValues
                                    Select Case opNumOfValues
                                        Case 1, 2   'commandtypevalue
                                            sxmlv.ValueType = E_ValueType.EVT_Specific

                                            Dim dc As ahUtility.DataCategory = ahUtility.GetDataCategory(.Column.DataType)
                                            Select Case dc
                                                Case ahUtility.DataCategory.DateTime
                                                    'check if there is a tag -> GetDateRClauseTag
                                                    If InStr(sxmlv.Value, "@Date.") > 0 Then  'CommandType commandtypedatetagvalue
                                                        sxmlv.ValueType = E_ValueType.EVT_DateToken
                                                    End If
                                                Case ahUtility.DataCategory.Bit
                                                    sxmlv.ValueType = E_ValueType.EVT_Bit
                                            End Select
                                        Case 3, 4   'commandtypealphalist numericlist
                                            sxmlv.ValueType = E_ValueType.EVT_List
                                        Case 5   'commandtypefilter
                                            sxmlv.ValueType = E_ValueType.EVT_Filter
                                    End Select

                                End If

                                ' A value may refer to a column instead of a literal. It is
                                ' resolved the same two ways, by ObjectIdentifier or by ObjectKey.
                                Dim nodParamValueColumn As XmlElement = nodpv.SelectSingleNode("Column")
                                If Not IsNothing(nodParamValueColumn) Then
                                    sColID = nodParamValueColumn.GetAttribute("ColumnID")
                                    If IsNothing(nodParamValueColumn.Attributes("ObjectKey")) Then
                                        sObjectKey = nodParamValueColumn.GetAttribute("ObjectIdentifier")
                                        sxmlv.Column = GetColumnByOldObjectIdentifierAndColumnID(sObjectKey, sColID)
                                    Else
                                        sObjectKey = nodParamValueColumn.GetAttribute("ObjectKey")
                                        sxmlv.Column = GetColumnByObjectKeyAndColumnID(sObjectKey, sColID)
                                    End If
                                End If

                                .Values.Add(sxmlv)
                            Next

                            ' Cascading filters are checked only when the column resolved and is
                            ' not broken. The first value must name a FilterID that DBInfo still
                            ' returns for this column; otherwise the parameter is marked broken
                            ' for ErrorMessage.
                            If .Operator.ID = ahOperators.OperatorType.OP_INCASCADINGLIST OrElse .Operator.ID = ahOperators.OperatorType.OP_NOTINCASCADINGLIST Then
                                'check if the datasource will break. return false if the column
                                'is broken because a broken datasource will prevent the validation of column broken.
                                ' create broken datasource.
                                If Not IsNothing(.Column) AndAlso .Column.Broken = False Then
                                    If .Values.Count > 0 Then
                                        Dim parmv As ngParamValue = CType(.Values(0), ngParamValue)
                                        Dim dtFilters As DataTable = DBInfo.GetFiltersForNG(.Column.ParentObject.ObjectID, .Column.ColumnID)
                                        If dtFilters.Select("FilterID=" & parmv.Value).Length = 0 Then
                                            .Broken = True
                                        End If

                                        Dim dicCascadeFilterValue As New Dictionary(Of Integer, ahCascadeFilterLevelParam)

                                        Dim listOfBindingXml As XmlNodeList = nodParamColumn.SelectNodes(".//CascadeFilterBinding/Binding")
                                        If Not IsNothing(listOfBindingXml) AndAlso listOfBindingXml.Count > 0 Then
                                            Dim dataValueColumnId As String
                                            Dim filterColumnId As String
                                            Dim filterLevelCaption As String
                                            For Each bindingXml As XmlElement In listOfBindingXml
                                                dataValueColumnId = bindingXml.GetAttribute("DataValueColumnId")
                                                filterColumnId = bindingXml.GetAttribute("FilterDataColumnId")
                                                filterLevelCaption = bindingXml.GetAttribute("FilterLevelCaption")
                                                ' Dictionary.Add throws on a repeated
                                                ' DataValueColumnId, and CInt fails on empty IDs, so
                                                ' each binding must carry both IDs.
                                                dicCascadeFilterValue.Add(CInt(dataValueColumnId), New ahCascadeFilterLevelParam() With {.FilterColumnId = CInt(filterColumnId), .FilterLevelCaption = filterLevelCaption})
                                            Next
                                            .CascadeFilterBinding = dicCascadeFilterValue
                                        End If

                                    End If
                                End If
                            End If

                        End If
                    End With
                    ' Fixed parameters are appended in document order after any already present.
                    mySQLParameters.Add(sxml)
                Else 'optional or required editable parameters
                    Dim sParamName As String = nodParamColumn.GetAttribute("ParamName")

                    ' Non-fixed entries only update an existing parameter with the same ParamName.
                    ' An entry with no match is ignored, and only the first match is updated.
                    For Each parm As ngParameter In Parameters
                        If parm.ParamName = sParamName Then
                            With parm
                                .ControlType = nodParamColumn.GetAttribute("ControlType")
                                .Ask = CBool(nodParamColumn.GetAttribute("Ask"))
                                .Caption = nodParamColumn.GetAttribute("Caption")

                                Dim sParamDispMod As String = nodParamColumn.GetAttribute("ParamDisplayMode")
                                If sParamDispMod <> String.Empty Then
                                    .ParamDisplayMode = sParamDispMod
                                End If

                                sParamDispMod = nodParamColumn.GetAttribute("OfferAllOption")
                                If sParamDispMod <> String.Empty Then
                                    .OfferAllOption = CBool(sParamDispMod)
                                End If

                                Dim nodParamValues As XmlNodeList = nodParamColumn.SelectNodes("Value")
                                If Not nodParamValues Is Nothing AndAlso nodParamValues.Count > 0 Then
                                    ' Stored values replace the parameter's existing values
                                    ' entirely, but only when the entry holds at least one Value
                                    ' element.
                                    parm.Values = New ArrayList()
                                    Dim nodpv As XmlElement
                                    Dim atr As String
                                    For Each nodpv In nodParamValues
                                        Dim sxmlv As New ngParamValue()
                                        atr = nodpv.GetAttribute("Value")
                                        sxmlv.Value = atr

                                        atr = nodpv.GetAttribute("ValueType")
                                        If atr <> String.Empty Then
                                            sxmlv.ValueType = CType(System.Enum.Parse(GetType(E_ValueType), atr, True), E_ValueType)
                                            ' RequiredFilterObject is read without a check.
                                            ' AddSelectedDSObject sets it for every filter it
                                            ' attaches.
                                            If sxmlv.ValueType = E_ValueType.EVT_Bit AndAlso parm.RequiredFilterObject.Database.DatabaseType = ahUtility.DatabaseType.DB_TYPE_POSTGRESQL Then
                                                'not a good solution. what happens if the bit parameter as 2 values?
                                                If sxmlv.Value = "0" Then
                                                    sxmlv.Value = "false"
                                                ElseIf sxmlv.Value = "1" Then
                                                    sxmlv.Value = "true"
                                                End If
                                            End If
                                        Else    'CommandType
                                            ' Same inference as for fixed parameters, but the
                                            ' category comes from the parameter's own data type,
                                            ' because these parameters have no column.
                                            Dim opNumOfValues As Integer = .Operator.NumberOfValues
                                            Select Case opNumOfValues
                                                Case 1, 2   'commandtypevalue
                                                    sxmlv.ValueType = E_ValueType.EVT_Specific

                                                    Dim dc As ahUtility.DataCategory = ahUtility.GetDataCategory(.ParamDataType)
                                                    Select Case dc
                                                        Case ahUtility.DataCategory.DateTime
                                                            'check if there is a tag -> GetDateRClauseTag
                                                            If InStr(sxmlv.Value, "@Date.") > 0 Then  'CommandType commandtypedatetagvalue
                                                                sxmlv.ValueType = E_ValueType.EVT_DateToken
                                                            End If
                                                        Case ahUtility.DataCategory.Bit
                                                            sxmlv.ValueType = E_ValueType.EVT_Bit
                                                    End Select
                                                Case 3, 4   'commandtypealphalist numericlist
                                                    sxmlv.ValueType = E_ValueType.EVT_List
                                                Case 5   'commandtypefilter
                                                    sxmlv.ValueType = E_ValueType.EVT_Filter
                                            End Select

                                        End If

                                        parm.Values.Add(sxmlv)
                                    Next
                                End If

                            End With
                            Exit For
                        End If
                    Next
                End If
            Next

            ' Modified is set only when a Parameter element exists. A file with neither element
            ' leaves the flag as it was.
            Modified = True
        End If
    End Sub


    ''' <summary>
    ''' Updates the "Tb" rows after an ordinary object is added. It enables and checks that object's
    ''' row, gives it the next order value, and keeps the special rows at the top. It then asks
    ''' DBInfo for the joins from the object and adds the reachable objects as rows. Without a
    ''' primary object it does nothing.
    ''' </summary>
    Public Sub RefreshDSDataSetForObject(ByRef DBInfo As ahMetadata, ByVal Roles As String, _
        ByVal ObjectID As Integer, ByVal ObjectKey As String, ByVal bRefreshTable As Boolean, _
        ByVal RelationID As String, ByVal DatabaseID As Integer)

        If Not IsNothing(myPrimaryObject) Then
            '// find in joins to the AddObject
            Dim dt As DataTable = myObjectsAndColumns.Tables("Tb")
            Dim drNew As DataRow

            For Each drNew In dt.Rows ' find any object that is not enabled
                ' For the driving object every row is disabled first. Only the new object and the
                ' joins added below end up enabled, which clears what an earlier primary had
                ' enabled.
                If bRefreshTable Then
                    drNew.Item("Enabled") = 0
                End If
                If drNew.Item("ObjectKey").ToString = ObjectKey Then
                    drNew.Item("Enabled") = 1 'this is the object we just added to the report
                    drNew.Item("Checked") = 1 'check the object in the ListBox

                    Dim iCount As Integer = myPrimaryObject.GetObjectsCount()
                    ' With the primary reporting 3 objects, the new row's order becomes
                    ' Integer.MaxValue - 4, just below the statistical row's Integer.MaxValue - 1.
                    drNew.Item("OBJECTORDER") = Integer.MaxValue - (iCount + 1)
                End If
                If drNew.Item("ObjectKey").ToString() = "-1" Then
                    drNew.Item("OBJECTORDER") = Integer.MaxValue
                ElseIf drNew.Item("ObjectKey").ToString() = "-2" Then
                    drNew.Item("OBJECTORDER") = Integer.MaxValue - 1
                End If
            Next

            Dim dtJoins As DataTable = DBInfo.GetExtendedJoinsForObject(Roles, ObjectID.ToString, DatabaseID, RelationID)

            ' Joined objects get keys built from this object's key, so each level of the tree
            ' extends its parent's key.
            AddFoundDSObjects(DBInfo, Roles, dtJoins, ObjectKey)
        End If
    End Sub
    ''' <summary>
    ''' For each join row, a disabled "Tb" row for the same ObjectID is reused. If there is none,
    ''' the first row with that ObjectID is copied as a duplicate. If no row has that ObjectID, the
    ''' join is skipped.
    ''' </summary>
    Private Sub AddFoundDSObjects(ByRef DBInfo As ahMetadata, ByVal Roles As String, ByRef dtJoins As DataTable, ByVal ParentObjectKey As String)

        Dim dt As DataTable = myObjectsAndColumns.Tables("Tb")

        Dim drNew, drJoin As DataRow
        For Each drJoin In dtJoins.Rows
            ' A reused row becomes enabled below, so the next join to the same table finds no
            ' disabled row and gets a duplicate.
            Dim drs() As DataRow = dt.Select("ObjectID=" & drJoin("ObjectID").ToString & " AND Enabled=0")
            If drs.Length > 0 Then
                drNew = drs(0)
                AddExistingObject(drNew, ParentObjectKey, drJoin("JoinRelationID"), _
                drJoin("ObjectID"), drJoin("JoinDirection"), drJoin("RelationName").ToString, _
                drJoin("ObjectLabel"))
            Else
                drs = dt.Select("ObjectID=" & drJoin("ObjectID").ToString)
                If drs.Length > 0 Then
                    drNew = drs(0)
                    AddDuplicateObject(drNew, ParentObjectKey, drJoin("JoinRelationID"), drJoin("ObjectID"), drJoin("JoinDirection"), drJoin("RelationName").ToString, drJoin("ObjectLabel"))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebinds an existing "Tb" row to a join. It sets the relation, an optional label and the
    ''' enabled flag, and gives the row a new key and parent key.
    ''' </summary>
    Public Sub AddExistingObject(ByRef dr As DataRow, ByVal ParentObjectKey As String, ByVal RelationID As Integer, ByVal ObjectID As Integer, ByVal RelationDirection As Integer, ByVal sRelationName As String, ByVal lbl As Object)

        dr("JoinedByRelationID") = RelationID
        dr("JoinDirection") = RelationDirection
        dr("RelationName") = sRelationName
        ' A label overrides the row's own label only when it is neither DBNull nor empty.
        If Not TypeOf lbl Is DBNull AndAlso lbl.ToString <> String.Empty Then
            dr("ObjectLabel") = lbl
        End If
        ' Rows with HideObject = 1 keep their current Enabled value, so hidden objects are not
        ' shown by a join.
        If CInt(dr("HideObject")) <> 1 Then
            dr("Enabled") = 1
        End If

        Dim strKey As String

        ' The key joins the parent key, relation, object and direction with underscores. For
        ' example, parent "12", relation 5, object 30 and direction 1 give "12_5_30_1".
        strKey = ParentObjectKey & "_" & RelationID & "_" & ObjectID & "_" & RelationDirection
        dr("ObjectKey") = strKey
        dr("ParentObjectKey") = ParentObjectKey
    End Sub

    ''' <summary>
    ''' Copies a "Tb" row and all its "Cl" child rows under a new key for a second join to the same
    ''' table, and returns the new row. Aliases get a numeric suffix so the copies stay distinct in
    ''' SQL.
    ''' </summary>
    Public Function AddDuplicateObject(ByVal dr As DataRow, ByVal ParentObjectKey As String, ByVal RelationID As Integer, ByVal ObjectID As Integer, ByVal RelationDirection As Integer, ByVal sRelationName As String, ByVal lbl As Object) As System.Data.DataRow
        Dim dt As DataTable = myObjectsAndColumns.Tables("Tb")
        Dim strKey As String = String.Empty

        ' The suffix is the row count plus one. With 9 rows in "Tb", the duplicate's alias becomes
        ' "Orders_10" from "Orders", and its columns get "_10" too.
        Dim intNewIndex As Integer = dt.Rows.Count + 1

        strKey = ParentObjectKey & "_" & RelationID & "_" & ObjectID & "_" & RelationDirection

        Dim drNew As System.Data.DataRow = dt.NewRow

        drNew("ObjectID") = dr("ObjectID")
        drNew("DatabaseID") = dr("DatabaseID")
        drNew("DatabaseName") = dr("DatabaseName")
        drNew("JoinedByRelationID") = RelationID
        drNew("JoinDirection") = RelationDirection
        drNew("RelationName") = sRelationName
        drNew("ObjectKey") = strKey
        drNew("ParentObjectKey") = ParentObjectKey
        drNew("Tooltip") = ""
        drNew("ObjectSchema") = dr("ObjectSchema")
        drNew("ObjectName") = dr("ObjectName")
        drNew("ObjectLabel") = dr("ObjectLabel")
        If Not TypeOf lbl Is DBNull AndAlso lbl.ToString <> String.Empty Then
            drNew("ObjectLabel") = lbl
        End If
        drNew("ObjectAlias") = dr("ObjectAlias").ToString & "_" & intNewIndex.ToString
        drNew("ObjectType") = dr("ObjectType")
        drNew("Definition") = dr("Definition")
        drNew("Enabled") = 1
        drNew("ShowMe") = 1
        drNew("Checked") = 0
        drNew("Expanded") = 0
        drNew("OBJECTORDER") = 0
        drNew("HideObject") = dr("HideObject")
        drNew("IsCatalogue") = dr("IsCatalogue")
        drNew("Deleted") = 0
        ' An exception while adding the row or copying its columns is caught and discarded.
        ' Columns added before the failure stay, and the new row is still returned.
        Try
            dt.Rows.Add(drNew)

            ' add the duplicate object columns to our ds columns data table
            Dim drNewCol As DataRow
            Dim drCols() As DataRow

            With myObjectsAndColumns.Tables("Cl")
                ' find the child rows of the parent object in the ObjectsAndColumns data set
                ' and add them to the columns table
                drCols = dr.GetChildRows("ObjectsToColumns")

                For Each drCol As DataRow In drCols
                    drNewCol = .NewRow

                    drNewCol("ObjectID") = drCol("ObjectID")
                    drNewCol("ColumnID") = drCol("ColumnID")

                    drNewCol("ObjectKey") = strKey
                    drNewCol("ColumnName") = drCol("ColumnName")
                    drNewCol("ColumnAlias") = drCol("ColumnAlias").ToString & "_" & intNewIndex.ToString
                    drNewCol("ColumnType") = drCol("ColumnType")
                    drNewCol("Definition") = drCol("Definition")

                    drNewCol("ColDesc") = drCol("ColDesc")
                    drNewCol("ExplanationID") = drCol("ExplanationID")
                    drNewCol("Explanation") = drCol("Explanation")
                    drNewCol("Presentation") = drCol("Presentation")
                    drNewCol("Used") = 0
                    drNewCol("Checked") = 0

                    drNewCol("DataType") = drCol("DataType")
                    drNewCol("DisplayFormat") = drCol("DisplayFormat")
                    drNewCol("Alignment") = drCol("Alignment")
                    drNewCol("LinkRptID") = drCol("LinkRptID")
                    drNewCol("LinkURL") = drCol("LinkURL")
                    drNewCol("Deleted") = 0
                    drNewCol("ColumnOrder") = drCol("ColumnOrder")
                    drNewCol("AccessType") = drCol("AccessType")
                    .Rows.Add(drNewCol)
                Next
            End With
        Catch ex As Exception
        End Try
        Return drNew
    End Function

    ''' <summary>
    ''' Drops all objects, sort entries and parameters but keeps the ID, name, index, steps and
    ''' DataSet. The new parameter collection gets myID again, as the ID setter would.
    ''' </summary>
    Friend Sub Reset()
        myPrimaryObject = Nothing
        myDSCalculatedObject = Nothing
        myDSStatisticalObject = Nothing
        myDSCustomObject = Nothing

        mySQLOrderColumns = New ArrayList
        mySQLParameters = New ngParameterCollection
        mySQLParameters.ID = myID

        Modified = False
    End Sub

    ''' <summary>
    ''' Must run before ResolveObjectKeysToAlias, because the resolved definitions it stores depend
    ''' on the unique aliases set first. The same aliases list is passed to the calculated, custom,
    ''' statistical and primary objects in that order.
    ''' </summary>
    Public Sub ResolveAliasesAndDefinitions()
        'set unique aliases
        Dim aliases As New ArrayList
        Dim dso As AHDataSourceObject = Me.DSCalculatedObject
        If Not IsNothing(dso) Then
            dso.SetUniqueAliases(aliases)
        End If
        dso = Me.DSCustomObject
        If Not IsNothing(dso) Then
            dso.SetUniqueAliases(aliases)
        End If
        dso = Me.DSStatisticalObject
        If Not IsNothing(dso) Then
            dso.SetUniqueAliases(aliases)
        End If

        dso = Me.PrimaryObject
        If Not IsNothing(dso) Then
            dso.SetUniqueAliases(aliases)
        End If
        Dim bInfoNotation As Boolean = False   'default

        If Not IsNothing(PrimaryObject) Then
            ' The primary decides whether formulas use "@Data." tokens instead of full join
            ' notation, and that choice applies to calculated and custom columns.
            bInfoNotation = PrimaryObject.UseInfoJoins()
        End If

        If Not IsNothing(DSCalculatedObject) Then
            For Each dsc As AHDataSourceColumn In DSCalculatedObject.Columns
                dsc.ResolvedColumnDefinition = ResolveColumnDefinition(dsc.ColumnDefinition, , bInfoNotation)
            Next
        End If

        If Not IsNothing(DSCustomObject) Then
            For Each dsc As AHDataSourceColumn In DSCustomObject.Columns
                dsc.ResolvedColumnDefinition = ResolveColumnDefinition(dsc.ColumnDefinition, , bInfoNotation)
            Next
        End If

        If Not IsNothing(DSStatisticalObject) Then
            For Each dsc As AHDataSourceColumn In DSStatisticalObject.Columns
                ' Statistical formulas are always resolved to plain aliases, whatever the info
                ' notation flag is.
                dsc.ResolvedColumnDefinition = ResolveColumnDefinition(dsc.ColumnDefinition, True, bInfoNotation)
            Next
        End If

        If Not IsNothing(PrimaryObject) Then
            PrimaryObject.ResolveObjectColumnDefinitions()
        End If
    End Sub

    Private Function ResolveColumnDefinition(ByVal sFormula As String, Optional ByVal bStat As Boolean = False, Optional ByVal bInfoNotation As Boolean = False) As String
        Dim mc As MatchCollection

        mc = Regex.Matches(sFormula, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")

        Dim rsFormula As String = sFormula
        Dim sColumnReference As String
        Dim iPoint As Integer
        Dim sObjectKey As String
        Dim iColumnID As Integer
        Dim oc As AHDataSourceColumn
        Dim dso As AHDataSourceObject
        Dim sColumnAlias As String

        For Each m As Match In mc
            sColumnReference = UnBracket(m.Value)

            iPoint = sColumnReference.IndexOf(".")
            sObjectKey = sColumnReference.Substring(0, iPoint)
            iColumnID = sColumnReference.Substring(iPoint + 1)

            sColumnAlias = ""

            dso = Me.GetSelectedDSObjectByKey(sObjectKey)
            If Not IsNothing(dso) Then
                oc = dso.GetColumnByID(iColumnID)
                If Not IsNothing(oc) Then
                    If bStat Then 'column of a stat column can't be formula
                        sColumnAlias = oc.UniqueColumnAlias
                        ' String.Replace changes every copy of the token at once, so a reference
                        ' used twice is rewritten on its first match.
                        rsFormula = rsFormula.Replace(m.Value, sColumnAlias)
                    ElseIf bInfoNotation Then
                        sColumnAlias = "@Data." & oc.UniqueColumnAlias & "~"
                        rsFormula = rsFormula.Replace(m.Value, sColumnAlias)
                    Else   'complete join notation
                        '    pass column object and key will be resolved
                        sColumnAlias = dso.RecursiveResolveFormulaFromKeyToAlias(oc, bInfoNotation) 'result is in primary object notation
                        rsFormula = rsFormula.Replace(m.Value, sColumnAlias)
                    End If
                End If
            End If

        Next
        Return rsFormula
    End Function
    Friend Sub SetColumnsUnused()
        If Not IsNothing(PrimaryObject) Then
            ' Only the primary tree is reset. Calculated, statistical and custom columns keep
            ' their Used flags.
            PrimaryObject.SetColumnsUnused()
        End If
    End Sub

    ''' <summary>
    ''' used in wsWebService to export template
    ''' </summary>
    ''' <param name="sFormula"></param>
    ''' <param name="IsBroken">passed by reference</param>
    ''' <param name="bUseOldObjectIdentifier">when true sObjectIdentifier represents old Object ID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ResolveObjectKeysToLabel(ByVal sFormula As String, ByRef IsBroken As Boolean, Optional ByVal bUseOldObjectIdentifier As Boolean = False) As String
        ' Turns key references into object and column labels for export, and sets IsBroken if any
        ' reference fails. Setting IsBroken to False first keeps a value from an earlier call from
        ' carrying over.
        IsBroken = False
        Dim mc As MatchCollection

        mc = Regex.Matches(sFormula, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")
        ' Formulas without «» tokens are retried with square brackets converted to «», so
        ' "[2_262].[15]" is also recognised.
        If mc.Count = 0 Then
            sFormula = sFormula.Replace("[", "«").Replace("]", "»")
            mc = Regex.Matches(sFormula, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")
        End If

        Dim rsFormula As String = sFormula
        Dim sColumnReference As String
        Dim iPoint As Integer
        Dim sObjectKey As String
        Dim iColumnID As Integer
        Dim oc As AHDataSourceColumn
        Dim dso As AHDataSourceObject
        Dim sColumnAlias As String = String.Empty
        Dim columnFound As Boolean

        For Each m As Match In mc
            sColumnReference = UnBracket(m.Value)

            iPoint = sColumnReference.IndexOf(".")
            sObjectKey = sColumnReference.Substring(0, iPoint)
            iColumnID = sColumnReference.Substring(iPoint + 1)

            If bUseOldObjectIdentifier Then 'used by exportreporttemplate in wsWebService because DS are already updated with new object - column identifiers
                dso = Me.GetSelectedObjectByOldIdentifier(sObjectKey)
            Else
                dso = Me.GetSelectedDSObjectByKey(sObjectKey)
            End If


            If Not IsNothing(dso) Then
                ' IsBroken only accumulates. One unknown object, broken object or missing column
                ' anywhere sets it, even if every other reference resolves.
                IsBroken = IsBroken Or dso.Broken
                oc = dso.GetColumnByID(iColumnID)
                If IsNothing(oc) Then
                    columnFound = False
                Else
                    sColumnAlias = Bracket(oc.ParentObject.ObjectLabel, oc.ColumnLabel)
                    rsFormula = rsFormula.Replace(m.Value, sColumnAlias)
                    columnFound = True
                End If
                IsBroken = IsBroken Or (Not columnFound)
            Else
                IsBroken = True
            End If
        Next
        Return rsFormula
    End Function

    ''' <summary>
    ''' Expands each reference to that column's ResolvedColumnDefinition, so
    ''' ResolveAliasesAndDefinitions must run first. A reference to an unknown object or column
    ''' stays as it is.
    ''' </summary>
    Public Function ResolveObjectKeysToAlias(ByVal sFormula As String) As String
        Dim mc As MatchCollection

        mc = Regex.Matches(sFormula, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")

        Dim rsFormula As String = sFormula
        Dim sColumnReference As String
        Dim iPoint As Integer
        Dim sObjectKey As String
        Dim iColumnID As Integer
        Dim oc As AHDataSourceColumn

        For Each m As Match In mc
            sColumnReference = UnBracket(m.Value)

            iPoint = sColumnReference.IndexOf(".")
            sObjectKey = sColumnReference.Substring(0, iPoint)
            iColumnID = sColumnReference.Substring(iPoint + 1)

            Dim dso As AHDataSourceObject = Me.GetSelectedDSObjectByKey(sObjectKey)
            ' If evaluates only the chosen branch, so GetColumnByID is never called on a missing
            ' object.
            oc = If(IsNothing(dso), Nothing, dso.GetColumnByID(iColumnID))
            If Not IsNothing(oc) Then
                rsFormula = rsFormula.Replace(m.Value, oc.ResolvedColumnDefinition)
            End If
        Next
        Return rsFormula
    End Function
    ''' <summary>
    ''' Inverse of ResolveObjectKeysToLabel. References are found with AHDataSourceColumn.TokenFormat and
    ''' compared with each available column's QualifiedLabel. When labels repeat, the first column
    ''' in list order wins, since later matches find nothing left to replace.
    ''' </summary>
    Public Function ResolveObjectLabelToKeys(ByVal sFormula As String) As String
        Dim mc As MatchCollection

        mc = Regex.Matches(sFormula, AHDataSourceColumn.TokenFormat)
        Dim rsFormula As String = sFormula
        Dim resolvedLabel As String = String.Empty
        Dim sColumnReference As String
        Dim oc As AHDataSourceColumn
        ' The candidate list includes the custom object's columns, because IncludeCustomObject
        ' keeps its default of True.
        Dim avColOutputList As ArrayList = Me.AvailableColumns(False, False, _
                DataCategory.All, AHDataSourceColumn.ColumnDefinitionType.CT_ALL, False)
        For Each m As Match In mc
            sColumnReference = UnBracket(m.Value)
            For Each oc In avColOutputList
                If oc.QualifiedLabel = sColumnReference Then
                    resolvedLabel = Bracket(oc.ParentObject.ObjectKey, oc.ColumnID.ToString)
                    rsFormula = rsFormula.Replace(m.Value, resolvedLabel)
                End If
            Next
        Next
        Return rsFormula
    End Function

    Public Function ResolveObjectKeysToDataToken(ByVal sFormula As String) As String
        Dim mc As MatchCollection

        mc = Regex.Matches(sFormula, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")
        If mc.Count = 0 Then
            sFormula = sFormula.Replace("[", "«").Replace("]", "»")
            mc = Regex.Matches(sFormula, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")
        End If

        Dim rsFormula As String = sFormula
        Dim sColumnReference As String
        Dim iPoint As Integer
        Dim sObjectKey As String
        Dim iColumnID As Integer
        Dim oc As AHDataSourceColumn
        Dim sColumnAlias As String = String.Empty
        For Each m As Match In mc
            sColumnReference = UnBracket(m.Value)

            iPoint = sColumnReference.IndexOf(".")
            sObjectKey = sColumnReference.Substring(0, iPoint)
            iColumnID = sColumnReference.Substring(iPoint + 1)

            Dim dsObj As AHDataSourceObject = Me.GetSelectedDSObjectByKey(sObjectKey)
            oc = Nothing
            If Not IsNothing(dsObj) Then
                oc = dsObj.GetColumnByID(iColumnID)
            End If
            If Not IsNothing(oc) Then
                sColumnAlias = "@Data." & oc.UniqueColumnAlias & "~"
                rsFormula = rsFormula.Replace(m.Value, sColumnAlias)
            End If
        Next
        Return rsFormula
    End Function

    ''' <summary>
    ''' get Actual Formula based on Stat Formula -> Replace Aliases with AK only
    ''' -  and return Greek Key
    ''' </summary>
    ''' <param name="sFormula">Greek AK template Formula and on output resolved alias formula</param>
    ''' <returns>Greek Key formula</returns>
    ''' <remarks></remarks>
    Public Function GetBaseKeyForStat(ByRef sFormula As String, ByRef IsBroken As Boolean, Optional ByVal bUseOldObjectIdentifier As Boolean = False) As String
        ' Returns the formula rewritten to current key references, and also rewrites sFormula in
        ' place to label references. An unknown object or column sets IsBroken.
        Dim rsFormula As String = sFormula

        IsBroken = False
        Dim mc As MatchCollection

        mc = Regex.Matches(sFormula, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")
        If mc.Count = 0 Then
            sFormula = sFormula.Replace("[", "«").Replace("]", "»")
            mc = Regex.Matches(sFormula, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")
        End If

        Dim sColumnReference As String
        Dim iPoint As Integer
        Dim sObjectKey As String
        Dim iColumnID As Integer
        Dim oc As AHDataSourceColumn
        Dim sColumnAlias As String = String.Empty
        Dim columnFound As Boolean
        Dim baseColumnRef As String
        Dim dsObj As AHDataSourceObject
        For Each m As Match In mc
            sColumnReference = UnBracket(m.Value)

            iPoint = sColumnReference.IndexOf(".")
            sObjectKey = sColumnReference.Substring(0, iPoint)
            iColumnID = sColumnReference.Substring(iPoint + 1)
            If bUseOldObjectIdentifier Then
                dsObj = Me.GetSelectedObjectByOldIdentifier(sObjectKey)
            Else
                dsObj = Me.GetSelectedDSObjectByKey(sObjectKey)
            End If

            ' IsBroken accumulates over all references. A missing object, a broken object or a
            ' missing column sets it.
            IsBroken = IsBroken OrElse IsNothing(dsObj) OrElse dsObj.Broken
            oc = If(IsNothing(dsObj), Nothing, dsObj.GetColumnByID(iColumnID))

            If IsNothing(oc) Then
                columnFound = False
            Else
                ' Each found reference is rewritten twice. In sFormula it becomes the object and
                ' column labels, returned to the caller by reference. In the result it becomes the
                ' current key and column ID, for example «OldId».«4» becoming the primary-side key
                ' with ID 4 or a renumbered ID.
                sColumnAlias = Bracket(oc.ParentObject.ObjectLabel, oc.ColumnLabel)
                sFormula = sFormula.Replace(m.Value, sColumnAlias)
                baseColumnRef = Bracket(oc.ParentObject.ObjectKey, oc.ColumnID.ToString)
                rsFormula = rsFormula.Replace(m.Value, baseColumnRef)
                columnFound = True
            End If
            IsBroken = IsBroken Or (Not columnFound)
        Next
        Return rsFormula
    End Function
    ''' <summary>
    ''' on import replace newID with old necessary to recreate template in designer with aliases
    ''' </summary>
    ''' <param name="sFormula"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RepairActualFormula(ByVal sFormula As String, Optional ByVal bUseOldObjectIdentifier As Boolean = False) As String
        ' Rewrites references to the current object key and column ID, with old identifiers mapped
        ' when requested. Unknown objects and columns stay as they are.
        Dim mc As MatchCollection

        mc = Regex.Matches(sFormula, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")
        If mc.Count = 0 Then
            sFormula = sFormula.Replace("[", "«").Replace("]", "»")
            mc = Regex.Matches(sFormula, "«[\s-_]*\w[^{}<>\\""«»]*»\.«[\s-_]*\w[^{}<>\\""«»]*»")
        End If

        Dim rsFormula As String = sFormula
        Dim sColumnReference As String
        Dim iPoint As Integer
        Dim sObjectKey As String
        Dim iColumnID As Integer
        Dim oc As AHDataSourceColumn
        Dim sColumnAlias As String = String.Empty
        Dim dsObj As AHDataSourceObject
        For Each m As Match In mc
            sColumnReference = UnBracket(m.Value)

            iPoint = sColumnReference.IndexOf(".")
            sObjectKey = sColumnReference.Substring(0, iPoint)
            iColumnID = sColumnReference.Substring(iPoint + 1)

            ' With bUseOldObjectIdentifier set, the reference's object part is read as a
            ' pre-renumbering identifier. The reference is rewritten to that object's current key
            ' and the found column's current ID.
            If bUseOldObjectIdentifier Then
                dsObj = Me.GetSelectedObjectByOldIdentifier(sObjectKey)
            Else
                dsObj = Me.GetSelectedDSObjectByKey(sObjectKey)
            End If


            oc = If(IsNothing(dsObj), Nothing, dsObj.GetColumnByID(iColumnID))
            If Not IsNothing(oc) Then
                sColumnAlias = Bracket(oc.ParentObject.ObjectKey, oc.ColumnID.ToString)
                rsFormula = rsFormula.Replace(m.Value, sColumnAlias)
            End If
        Next
        Return rsFormula
    End Function
    ''' <summary>
    ''' used in wsWebService to export template
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetOriginalObjectIDs()
        ' Delegates to the primary tree, and does nothing when there is none.
        If Not IsNothing(PrimaryObject) Then
            PrimaryObject.ResetOriginalObjectIDs()
        End If
    End Sub

    ''' <summary>
    ''' TopNRows -1 means no limit, and ActiveStepIndex starts at 1. The two lists are created here,
    ''' so every later method may use them without a null check.
    ''' </summary>
    Public Sub New()
        Me.myPrimaryObject = Nothing
        Me.myDSCalculatedObject = Nothing
        Me.myDSStatisticalObject = Nothing
        Me.myDSCustomObject = Nothing
        Me.myTopNRows = -1
        Me.myIsDistinct = False
        Me.myID = String.Empty
        Me.myActiveStepIndex = 1
        Me.myFriendlyName = String.Empty
        Me.mySQLOrderColumns = New ArrayList
        Me.mySQLParameters = New ngParameterCollection
        Modified = False
    End Sub

    ''' <summary>
    ''' Make a deep copy of this object.
    ''' </summary>
    Public Function Clone() As DataStructure
        ' A typed wrapper over CloneImp, so callers get a DataStructure without casting.
        Return Me.CloneImp()
    End Function

    Public Function CloneImp() As Object Implements ICloneable.Clone
        Dim stream As New IO.MemoryStream()
        Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        ' Serializing Me copies every reachable object, including the DataSet and the object tree,
        ' so the clone shares nothing with the source.
        formatter.Serialize(stream, Me)
        ' Serialize leaves the stream at its end. Seeking back to the start lets Deserialize read
        ' the bytes just written.
        stream.Seek(0, IO.SeekOrigin.Begin)
        Return formatter.Deserialize(stream)
    End Function
End Class
