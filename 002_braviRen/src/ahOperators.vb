''' <summary>
''' Holds the fixed set of 24 filter operators. Each operator pairs a type with an English invariant
''' name, a display name read from the GarlanixAdHoc resource file, the SQL keyword or symbol, a
''' category bitmask and a value count. The constructor fills the read-only list in display order,
''' and every lookup and filter works on that list. Items can be fetched by position or by name,
''' where FindOperator tries invariant names before SQL syntax. GetOperators trims a copy of the
''' list by data category, database type and context, and GetConditionalOperators keeps only the six
''' plain comparisons.
''' </summary>
<Serializable()> _
Public Class ahOperators
    Inherits ReadOnlyCollectionBase

#Region " Public instance declarations "

    ''' <summary>
    ''' Enum values are stable IDs and do not match list positions, because the constructor adds
    ''' operators in a different order.
    ''' </summary>
    Public Enum OperatorType
        OP_EQUALTO = 1
        OP_LESSTHAN = 2
        OP_GREATERTHAN = 3
        OP_LESSTHANOREQUALTO = 4
        OP_GREATERTHANOREQUALTO = 5
        OP_NOTEQUALTO = 6
        OP_STARTSWITH = 7
        OP_ENDSWITH = 8
        OP_CONTAINS = 9
        OP_ISNULL = 10
        OP_ISNOTNULL = 11
        OP_BETWEEN = 12
        OP_INLIST = 13
        OP_NOTINLIST = 14
        OP_INDATAENTRYLIST = 15
        OP_NOTINDATAENTRYLIST = 16
        OP_INCASCADINGLIST = 17
        OP_DOESNOTSTARTWITH = 18
        OP_DOESNOTENDWITH = 19
        OP_DOESNOTCONTAIN = 20
        OP_NOTBETWEEN = 21
        OP_NOTINCASCADINGLIST = 22
        OP_LIKE = 23
        OP_NOTLIKE = 24
    End Enum

#End Region

#Region " Public constructor "

    Public Sub New()
        ' One resource lookup is made per operator each time the collection is built; a missing
        ' key gives an empty display name, because GetResourceObject returns String.Empty.
        Dim resourceManager As ahResourceManager = New ahResourceManager("GarlanixAdHoc")
        ' The fifth argument is a bitmask tested against DataCategory with And in GetOperators
        ' (95, 7, 50, 127 and 19 are used). The sixth is NumberOfValues: 0 for the null tests, 1
        ' for single-value operators, 2 for the BETWEEN forms, and 3, 4 or 5 for the list
        ' operators.
        Dim opEqualTo As ahOperator = New ahOperator(OperatorType.OP_EQUALTO, "Equal to", resourceManager.GetResourceObject("Operator_EqualTo"), "=", 95, 1)
        Dim opLessThan As ahOperator = New ahOperator(OperatorType.OP_LESSTHAN, "Less than", resourceManager.GetResourceObject("Operator_LessThan"), "<", 7, 1)
        Dim opGreaterThan As ahOperator = New ahOperator(OperatorType.OP_GREATERTHAN, "Greater than", resourceManager.GetResourceObject("Operator_GreaterThan"), ">", 7, 1)
        Dim opLessThanOrEqualTo As ahOperator = New ahOperator(OperatorType.OP_LESSTHANOREQUALTO, "Less than or equal to", resourceManager.GetResourceObject("Operator_LessThanOrEqualTo"), "<=", 7, 1)
        Dim opGreaterThanOrEqualTo As ahOperator = New ahOperator(OperatorType.OP_GREATERTHANOREQUALTO, "Greater than or equal to", resourceManager.GetResourceObject("Operator_GreaterThanOrEqualTo"), ">=", 7, 1)
        Dim opNotEqualTo As ahOperator = New ahOperator(OperatorType.OP_NOTEQUALTO, "Not equal to", resourceManager.GetResourceObject("Operator_NotEqualTo"), "<>", 95, 1)
        Dim opStartsWith As ahOperator = New ahOperator(OperatorType.OP_STARTSWITH, "Starts with", resourceManager.GetResourceObject("Operator_StartsWith"), "LIKE", 50, 1)
        Dim opEndsWith As ahOperator = New ahOperator(OperatorType.OP_ENDSWITH, "Ends with", resourceManager.GetResourceObject("Operator_EndsWith"), "LIKE", 50, 1)
        Dim opContains As ahOperator = New ahOperator(OperatorType.OP_CONTAINS, "Contains", resourceManager.GetResourceObject("Operator_Contains"), "LIKE", 50, 1)
        Dim opIsNull As ahOperator = New ahOperator(OperatorType.OP_ISNULL, "Is null", resourceManager.GetResourceObject("Operator_IsNull"), "IS NULL", 127, 0)
        Dim opIsNotNull As ahOperator = New ahOperator(OperatorType.OP_ISNOTNULL, "Is not null", resourceManager.GetResourceObject("Operator_IsNotNull"), "IS NOT NULL", 127, 0)
        Dim opBetween As ahOperator = New ahOperator(OperatorType.OP_BETWEEN, "Between", resourceManager.GetResourceObject("Operator_Between"), "BETWEEN", 7, 2)
        Dim opInList As ahOperator = New ahOperator(OperatorType.OP_INLIST, "In list", resourceManager.GetResourceObject("Operator_InList"), "IN", 19, 3)
        Dim opNotInList As ahOperator = New ahOperator(OperatorType.OP_NOTINLIST, "Not in list", resourceManager.GetResourceObject("Operator_NotInList"), "NOT IN", 19, 3)
        Dim opInDataEntryList As ahOperator = New ahOperator(OperatorType.OP_INDATAENTRYLIST, "In data entry list", resourceManager.GetResourceObject("Operator_InDataEntryList"), "IN", 19, 4)
        Dim opNotInDataEntryList As ahOperator = New ahOperator(OperatorType.OP_NOTINDATAENTRYLIST, "Not in data entry list", resourceManager.GetResourceObject("Operator_NotInDataEntryList"), "NOT IN", 19, 4)
        Dim opInCascadingList As ahOperator = New ahOperator(OperatorType.OP_INCASCADINGLIST, "In cascading list", resourceManager.GetResourceObject("Operator_InCascadingList"), "IN", 19, 5)
        Dim opDoesNotStartWith As ahOperator = New ahOperator(OperatorType.OP_DOESNOTSTARTWITH, "Does not start with", resourceManager.GetResourceObject("Operator_DoesNotStartWith"), "NOT LIKE", 50, 1)
        Dim opDoesNotEndWith As ahOperator = New ahOperator(OperatorType.OP_DOESNOTENDWITH, "Does not end with", resourceManager.GetResourceObject("Operator_DoesNotEndWith"), "NOT LIKE", 50, 1)
        Dim opDoesNotContain As ahOperator = New ahOperator(OperatorType.OP_DOESNOTCONTAIN, "Does not contain", resourceManager.GetResourceObject("Operator_DoesNotContain"), "NOT LIKE", 50, 1)
        Dim opNotBetween As ahOperator = New ahOperator(OperatorType.OP_NOTBETWEEN, "Not between", resourceManager.GetResourceObject("Operator_NotBetween"), "NOT BETWEEN", 7, 2)
        Dim opNotInCascadingList As ahOperator = New ahOperator(OperatorType.OP_NOTINCASCADINGLIST, "Not in cascading list", resourceManager.GetResourceObject("Operator_NotInCascadingList"), "NOT IN", 19, 5)
        Dim opLike As ahOperator = New ahOperator(OperatorType.OP_LIKE, "Like", resourceManager.GetResourceObject("Operator_Like"), "LIKE", 50, 1)
        Dim opNotLike As ahOperator = New ahOperator(OperatorType.OP_NOTLIKE, "Not like", resourceManager.GetResourceObject("Operator_NotLike"), "NOT LIKE", 50, 1)

        ' Insertion order sets the index order and the order of every list returned below, with
        ' each negated operator following its positive form. Several operators share a syntax, so
        ' this order also decides which one a syntax lookup finds.
        InnerList.Add(opEqualTo)
        InnerList.Add(opNotEqualTo)
        InnerList.Add(opLessThan)
        InnerList.Add(opGreaterThan)
        InnerList.Add(opLessThanOrEqualTo)
        InnerList.Add(opGreaterThanOrEqualTo)
        InnerList.Add(opStartsWith)
        InnerList.Add(opDoesNotStartWith)
        InnerList.Add(opEndsWith)
        InnerList.Add(opDoesNotEndWith)
        InnerList.Add(opContains)
        InnerList.Add(opDoesNotContain)
        InnerList.Add(opLike)
        InnerList.Add(opNotLike)
        InnerList.Add(opIsNull)
        InnerList.Add(opIsNotNull)
        InnerList.Add(opBetween)
        InnerList.Add(opNotBetween)
        InnerList.Add(opInList)
        InnerList.Add(opNotInList)
        InnerList.Add(opInDataEntryList)
        InnerList.Add(opNotInDataEntryList)
        InnerList.Add(opInCascadingList)
        InnerList.Add(opNotInCascadingList)
    End Sub

    ''' <summary>
    ''' Case-insensitive lookup in two passes, invariant names first and then syntax. Example: "NOT
    ''' LIKE" lowers to "not like", the invariant name of opNotLike, so the first pass returns it.
    ''' "IN" matches no invariant name, so the syntax pass returns opInList, the first "IN" in list
    ''' order. A Nothing argument throws NullReferenceException at ToLower.
    ''' </summary>
    Private Function FindOperator(ByVal str As String) As ahOperator
        For Each operat As ahOperator In InnerList
            If operat.InvariantName.ToLower(Globalization.CultureInfo.InvariantCulture) = str.ToLower(Globalization.CultureInfo.InvariantCulture) Then Return operat
        Next

        For Each operat As ahOperator In InnerList
            If operat.Syntax.ToLower(Globalization.CultureInfo.InvariantCulture) = str.ToLower(Globalization.CultureInfo.InvariantCulture) Then Return operat
        Next

        ' When neither pass matches, the lookup throws here instead of returning Nothing.
        Throw New ArgumentException("Invalid operator name: " & str)
    End Function

    Default Public ReadOnly Property Item(ByVal index As Integer) As ahOperator
        Get
            Return DirectCast(InnerList(index), ahOperator)
        End Get
    End Property
    ''' <summary>
    ''' An unknown name throws ArgumentException; the integer overload throws for an index outside 0
    ''' to 23.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal name As String) As ahOperator
        Get
            Return FindOperator(name)
        End Get
    End Property
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Returns a shallow copy holding the same ahOperator objects. Operators are removed from the
    ''' copy while the loop walks InnerList, so removal never disturbs the enumeration.
    ''' ArrayList.Remove ignores an item that is already gone, so two branches may remove the same
    ''' operator.
    ''' </summary>
    Public Function GetOperators(ByVal Category As ahUtility.DataCategory, ByVal DatabaseType As ahUtility.DatabaseType, Optional ByVal Count As Integer = 0, Optional ByVal bConditionalOperators As Boolean = False) As ArrayList
        Dim arList As ArrayList = CType(InnerList.Clone(), ArrayList)
        For Each op As ahOperator In InnerList
            ' Data-entry list operators are never returned by this method.
            If op.ID = OperatorType.OP_INDATAENTRYLIST Or op.ID = OperatorType.OP_NOTINDATAENTRYLIST Then
                arList.Remove(op)
            ElseIf bConditionalOperators And (op.ID = OperatorType.OP_INCASCADINGLIST Or op.ID = OperatorType.OP_NOTINCASCADINGLIST Or _
                                              op.ID = OperatorType.OP_INDATAENTRYLIST Or op.ID = OperatorType.OP_NOTINDATAENTRYLIST Or _
                                              op.ID = OperatorType.OP_INLIST Or op.ID = OperatorType.OP_NOTINLIST Or _
                                              op.ID = OperatorType.OP_ISNULL Or op.ID = OperatorType.OP_ISNOTNULL Or _
                                              op.ID = OperatorType.OP_LIKE Or op.ID = OperatorType.OP_NOTLIKE) Then
                ' In conditional mode, the cascading, list, null and LIKE/NOT LIKE operators are
                ' dropped whatever the category. That leaves comparisons, the BETWEEN forms and
                ' the starts/ends/contains family, which still go through the category and Count
                ' tests.
                arList.Remove(op)
            Else
                ' Keeps an operator only if its bitmask shares a bit with Category. Example:
                ' Category 8 And Between's 7 gives 0, so Between is removed; 8 And IsNull's 127
                ' gives 8, so IsNull stays.
                If (op.CategoryFlag And Category) < 1 Then
                    arList.Remove(op)
                ElseIf Category = ahUtility.DataCategory.LongText And Not bConditionalOperators Then
                    Select Case op.ID
                        Case OperatorType.OP_ISNULL, OperatorType.OP_ISNOTNULL 'Is null, Is not null
                            If DatabaseType = ahUtility.DatabaseType.DB_TYPE_SYBASE Then
                                arList.Remove(op)
                            End If
                        Case Else
                            If DatabaseType = ahUtility.DatabaseType.DB_TYPE_ORACLE Then
                                arList.Remove(op)
                            End If
                    End Select
                End If
                ' Cascading list operators are returned only when a non-zero Count is passed; the
                ' default of 0 removes them.
                If Count = 0 And (op.ID = OperatorType.OP_INCASCADINGLIST Or op.ID = OperatorType.OP_NOTINCASCADINGLIST) Then arList.Remove(op)
            End If
        Next

        Return arList
    End Function

    ''' <summary>
    ''' Keeps the six operators whose syntax is a plain comparison, in list order: =, &lt;&gt;,
    ''' &lt;, &gt;, &lt;=, &gt;=.
    ''' </summary>
    Public Function GetConditionalOperators(ByVal Category As ahUtility.DataCategory, ByVal DatabaseType As ahUtility.DatabaseType) As ArrayList
        Dim arList As ArrayList = CType(InnerList.Clone(), ArrayList)
        For Each op As ahOperator In InnerList
            Select Case op.Syntax
                Case "=", "<", ">", "<=", ">=", "<>"
                Case Else
                    arList.Remove(op)
            End Select
        Next
        Return arList
    End Function
#End Region

End Class

''' <summary>
''' Immutable description of one operator. The Friend constructor means only code in this assembly,
''' such as the ahOperators constructor, creates instances.
''' </summary>
<Serializable()> _
Public Class ahOperator
#Region " Internal instance declarations "
    Private myID As ahOperators.OperatorType
    Private myName As String
    Private myInvariantName As String
    Private mySyntax As String

    ''' <summary>
    ''' Bitmask combined with ahUtility.DataCategory values by And in ahOperators.GetOperators.
    ''' </summary>
    Private myCategoryFlag As Integer
    Private myNumberOfValues As Integer
#End Region

#Region " Internal constructors "
    Friend Sub New(ByVal ID As ahOperators.OperatorType, ByVal InvariantName As String, ByVal Name As String, ByVal Syntax As String, ByVal CategoryFlag As Integer, ByVal NumberOfValues As Integer)
        myID = ID
        myInvariantName = InvariantName
        myName = Name
        mySyntax = Syntax
        myCategoryFlag = CategoryFlag
        myNumberOfValues = NumberOfValues
    End Sub
#End Region

#Region " Public properties "
    Public ReadOnly Property ID As ahOperators.OperatorType
        Get
            Return myID
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return myName
        End Get
    End Property
    Public ReadOnly Property InvariantName As String
        Get
            Return myInvariantName
        End Get
    End Property
    ''' <summary>
    ''' Upper-cased with the invariant culture on every read, so comparisons against keywords like
    ''' "NOT IN" do not depend on how the constructor spelled them.
    ''' </summary>
    Public ReadOnly Property Syntax As String
        Get
            Return mySyntax.ToUpper(Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property

    Public ReadOnly Property CategoryFlag As Integer
        Get
            Return myCategoryFlag
        End Get
    End Property
    Public ReadOnly Property NumberOfValues As Integer
        Get
            Return myNumberOfValues
        End Get
    End Property
#End Region
End Class
