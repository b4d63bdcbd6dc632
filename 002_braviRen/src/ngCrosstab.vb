' Models a query as a tree of joined database objects, and a crosstab layout as label and value
' columns. Each ngDataSource node owns its child nodes, and each child is reached through one
' relation. Recursive methods walk the tree from each node down to its children, in insertion
' order. They add or prune joins, switch the Used flags, flatten IDs and keys into string arrays,
' align join rows in a DataSet, and convert to and from XML. Relation details for the XML come
' from ahMetadata.SelectJoin. ngCrosstab gives each value column a unique ID and keeps the
' conditional formats that point at those IDs in step when columns are removed or relabelled.
Imports System.Xml
Imports System.Collections
Imports System.Data
Imports System.Data.OleDb
#Region "Administration Data Source"

''' <summary>
''' One node of the join tree. A node built with the New defaults has RelationID 0, and ToXML does
''' no join lookup for such a node.
''' </summary>
<Serializable()>
Public Class ngDataSource
    Private myObjectID As Integer
    Private myObjectName As String
    Private myObjectSchema As String
    Private myRelationID As Integer
    Private myRelationDirection As Integer
    Private myObjectKey As String
    ''' <summary>
    ''' Holds only ngDataSource nodes, because Item and every recursive loop cast its entries to
    ''' that type.
    ''' </summary>
    Private myChildren As ArrayList = New ArrayList
    ''' <summary>
    ''' Starts True. SetUnused clears it for matching relations, and UseDataSource sets it again on
    ''' a whole subtree.
    ''' </summary>
    Private myUsed As Boolean = True
    Public Broken As Boolean = False
    Public Property Used() As Boolean
        Get
            Used = myUsed
        End Get
        Set(ByVal Value As Boolean)
            myUsed = Value
        End Set
    End Property
    Public ReadOnly Property ObjectID() As Integer
        Get
            Return myObjectID
        End Get
    End Property
    Public ReadOnly Property ObjectName() As String
        Get
            ObjectName = myObjectName
        End Get
    End Property
    Public ReadOnly Property ObjectKey() As String
        Get
            ObjectKey = myObjectKey
        End Get
    End Property
    Public ReadOnly Property RelationID() As Integer
        Get
            Return myRelationID
        End Get
    End Property
    Public ReadOnly Property RelationDirection() As Integer
        Get
            Return myRelationDirection
        End Get
    End Property
    Public ReadOnly Property HasChildren() As Boolean
        Get
            Return myChildren.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' Indexes direct children only, so grandchildren are reached through the returned node. An
    ''' index out of range throws from ArrayList.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As ngDataSource
        Get
            Return CType(myChildren.Item(index), ngDataSource)
        End Get
    End Property
    Public Sub New(Optional ByVal ObjectID As Integer = 0, Optional ByVal ObjectSchema As String = "", Optional ByVal ObjectName As String = "", Optional ByVal RelationID As Integer = 0, Optional ByVal ObjectKey As String = "", Optional ByVal RelationDirection As Integer = 0)
        myObjectID = ObjectID
        myObjectSchema = ObjectSchema
        myObjectName = ObjectName
        myRelationID = RelationID
        myObjectKey = ObjectKey
        myRelationDirection = RelationDirection
    End Sub
    ''' <summary>
    ''' This class does not override Equals, so the check is reference equality: it is True only
    ''' when ds is this same instance.
    ''' </summary>
    Friend Function IsCopy(ByRef ds As ngDataSource) As Boolean
        Return Me.Equals(CObj(ds))
    End Function
    ''' <summary>
    ''' Searches the tree depth-first: this node is tested first, then each child in insertion
    ''' order, and the first node whose ObjectID equals ParentObjectID receives the new child. If
    ''' nothing matches, the function falls through and returns False. Example: root ID 5 has a
    ''' child with ID 7. AddJoin(7, 9, …) fails the test at the root, then recurses, and node 7
    ''' appends node 9.
    ''' </summary>
    Public Function AddJoin(ByVal ParentObjectID As Integer, ByVal ObjectID As Integer, ByVal ObjectSchema As String, ByVal ObjectName As String, ByVal RelationID As Integer, ByVal RelationDirection As Integer, ByVal ObjectKey As String, ByVal IsBroken As Boolean) As Boolean
        If myObjectID = ParentObjectID Then
            Dim ds As New ngDataSource(ObjectID, ObjectSchema, ObjectName, RelationID, ObjectKey, RelationDirection)
            ds.Broken = IsBroken
            myChildren.Add(ds)
            Return True
        Else
            Dim ds As ngDataSource
            For Each ds In myChildren
                If ds.AddJoin(ParentObjectID, ObjectID, ObjectSchema, ObjectName, RelationID, RelationDirection, ObjectKey, IsBroken) Then
                    Return True
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Only descendants are tested, never this node itself. When a child with a matching RelationID
    ''' is found, the method removes that child's whole subtree and returns its object keys. It
    ''' returns Nothing if no node matches.
    ''' </summary>
    Public Function RemoveJoin(ByVal RelationID As Integer) As String()
        Dim Keys As String() = Nothing
        Dim ds As ngDataSource
        For Each ds In myChildren
            If ds.RelationID = RelationID Then
                Keys = ds.GetObjectKeys
                ' The Exit For right after Remove matters: an ArrayList enumerator throws
                ' InvalidOperationException if it moves on after the list has changed.
                myChildren.Remove(ds)
                Exit For
            Else
                ' Keys is overwritten on each pass, so a Nothing from one subtree just lets the
                ' search go on to the next child.
                Keys = ds.RemoveJoin(RelationID)
                If Not Keys Is Nothing Then
                    Exit For
                End If
            End If
        Next
        Return Keys
    End Function
    ''' <summary>
    ''' Marks every descendant with this RelationID as unused and does not stop at the first match.
    ''' It does not descend below a matching node, so that node's children keep their own flags.
    ''' </summary>
    Public Sub SetUnused(ByVal RelationID As Integer)
        Dim ds As ngDataSource
        For Each ds In myChildren
            If ds.RelationID = RelationID Then
                ds.Used = False
            Else
                ds.SetUnused(RelationID)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Tests this node's Broken flag and then only its direct children's Broken flags; deeper nodes
    ''' are not examined.
    ''' </summary>
    Friend Function IsBroken() As Boolean
        IsBroken = Broken
        If Not IsBroken Then
            Dim ds As ngDataSource
            For Each ds In myChildren
                IsBroken = ds.Broken
                If IsBroken Then
                    Exit For
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Sets Used to True on this node and every node below it, children first.
    ''' </summary>
    Friend Sub UseDataSource()
        Dim ds As ngDataSource
        For Each ds In myChildren
            ds.UseDataSource()
        Next
        Used = True
    End Sub
    ''' <summary>
    ''' Returns relation IDs in preorder. This node's own ID always comes first, even when the node
    ''' itself is unused. With Used = True, unused children are skipped along with their whole
    ''' subtrees. Example: root rel 0 has children rel 3 (used) and rel 4 (unused). True gives
    ''' {"0","3"} and False gives {"0","3","4"}.
    ''' </summary>
    Public Function GetRelationIDs(ByVal Used As Boolean) As String()
        Dim RelID As String() = {CStr(RelationID)}
        Dim aRelID As String()
        Dim ubnd, lbnd As Integer
        Dim ds As ngDataSource
        For Each ds In myChildren
            If Used Then
                If ds.Used Then
                    aRelID = ds.GetRelationIDs(Used)
                    If Not IsNothing(aRelID) Then
                        lbnd = aRelID.Length
                        If lbnd > 0 Then
                            ubnd = RelID.Length
                            ' Grows the array to hold the child's IDs, then copies them in
                            ' starting at the old length. Example: RelID has length 1 and the
                            ' child returns 2 items, so ReDim sets the upper bound to 2 (length 3)
                            ' and CopyTo writes at index 1.
                            ReDim Preserve RelID(ubnd + lbnd - 1)
                            aRelID.CopyTo(RelID, ubnd)
                        End If
                    End If
                End If
            Else
                aRelID = ds.GetRelationIDs(Used)
                If Not IsNothing(aRelID) Then
                    lbnd = aRelID.Length
                    If lbnd > 0 Then
                        ubnd = RelID.Length
                        ReDim Preserve RelID(ubnd + lbnd - 1)
                        aRelID.CopyTo(RelID, ubnd)
                    End If
                End If
            End If
        Next
        Return RelID
    End Function
    ''' <summary>
    ''' Preorder search for the node that matches both ObjectID and ObjectKey; -1 means no node
    ''' matched. And is not short-circuiting, so both comparisons always run.
    ''' </summary>
    Friend Function GetRelationID(ByVal ObjectKey As String, ByVal ObjectID As Integer) As Integer
        Dim RelID As Integer = -1
        If (myObjectID = ObjectID) And (Me.myObjectKey = ObjectKey) Then
            RelID = myRelationID
        Else
            Dim ds As ngDataSource
            For Each ds In myChildren
                RelID = ds.GetRelationID(ObjectKey, ObjectID)
                If RelID > -1 Then
                    Exit For
                End If
            Next
        End If
        Return RelID
    End Function
    ''' <summary>
    ''' Checks all direct children before recursing into any of them, so a match nearer this node
    ''' wins. On a match, Object1Key is this parent's key, Object2Key is the child's key, and
    ''' Direction is the child's RelationDirection. On a miss, the ByRef arguments are left
    ''' untouched.
    ''' </summary>
    Private Function GetObjectKeyInfo(ByVal RelationID As Integer, ByRef Object1Key As String, ByRef Object2Key As String, ByRef Direction As Integer) As Boolean
        Dim Found As Boolean = False
        Dim ds As ngDataSource
        For Each ds In myChildren
            If RelationID = ds.RelationID Then
                Object1Key = myObjectKey
                Object2Key = ds.ObjectKey
                Direction = ds.RelationDirection
                Found = True
                Exit For
            End If
        Next
        If Not Found Then
            For Each ds In myChildren
                Found = ds.GetObjectKeyInfo(RelationID, Object1Key, Object2Key, Direction)
                If Found Then
                    Exit For
                End If
            Next
        End If
        Return Found
    End Function
    ''' <summary>
    ''' Needs table 0 to have the join columns used below and a DataRelation named
    ''' "RelationToColumns" to its column-pair rows; both are changed in place.
    ''' </summary>
    Public Sub FillJoinTable(ByRef ds As DataSet)
        Dim r As DataRow
        Dim RelID As Integer
        Dim s1key, s2key As String
        Dim Dir As Integer
        For Each r In ds.Tables(0).Rows
            RelID = CInt(r.Item("JoinRelationID"))
            ' The Boolean result is not checked. s1key, s2key and Dir live outside the loop, so a
            ' relation missing from the tree leaves the previous row's values in place.
            GetObjectKeyInfo(RelID, s1key, s2key, Dir)
            ' With direction 1, every 1/2 column pair is exchanged, so the row's Object1 columns
            ' describe the same side as Object1Key, which is the parent node.
            If Dir = 1 Then ' direction is reversed
                ' swap the objects
                Dim lID As Integer = CInt(r.Item("ObjectID1"))
                Dim rID As Integer = CInt(r.Item("ObjectID2"))
                r.Item("ObjectID1") = rID
                r.Item("ObjectID2") = lID

                Dim lVal As String = r.Item("Object1Name").ToString
                Dim rVal As String = r.Item("Object2Name").ToString
                r.Item("Object1Name") = rVal
                r.Item("Object2Name") = lVal

                lVal = r.Item("Object1Description").ToString
                rVal = r.Item("Object2Description").ToString
                r.Item("Object1Description") = rVal
                r.Item("Object2Description") = lVal

                ' swap the columns
                Dim RelToColumn As DataRow
                For Each RelToColumn In r.GetChildRows("RelationToColumns")

                    lID = CInt(RelToColumn.Item("ColumnID1"))
                    rID = CInt(RelToColumn.Item("ColumnID2"))
                    RelToColumn.Item("ColumnID1") = rID
                    RelToColumn.Item("ColumnID2") = lID

                    lVal = RelToColumn.Item("Column1Name").ToString
                    rVal = RelToColumn.Item("Column2Name").ToString
                    RelToColumn.Item("Column1Name") = rVal
                    RelToColumn.Item("Column2Name") = lVal

                    lVal = RelToColumn.Item("Column1Description").ToString
                    rVal = RelToColumn.Item("Column2Description").ToString
                    RelToColumn.Item("Column1Description") = rVal
                    RelToColumn.Item("Column2Description") = lVal

                    lVal = RelToColumn.Item("Column1Type").ToString
                    rVal = RelToColumn.Item("Column2Type").ToString
                    RelToColumn.Item("Column1Type") = rVal
                    RelToColumn.Item("Column2Type") = lVal

                    lVal = RelToColumn.Item("Column1Definition").ToString
                    rVal = RelToColumn.Item("Column2Definition").ToString
                    RelToColumn.Item("Column1Definition") = rVal
                    RelToColumn.Item("Column2Definition") = lVal
                Next

                ' swap the join type "LEFT OUTER JOIN" to "RIGHT OUTER JOIN" and visa versa
                Dim JoinType As String = r.Item("Relation").ToString
                ' These are exact, case-sensitive matches. Any other join text, such as an inner
                ' join, is written back unchanged.
                If JoinType = "Left Outer Join" Then
                    JoinType = "Right Outer Join"
                ElseIf JoinType = "Right Outer Join" Then
                    JoinType = "Left Outer Join"
                End If
                r.Item("Relation") = JoinType

            End If
            ' Keys are written to every row, whether or not it was swapped.
            r.Item("Object1Key") = s1key.ToString
            r.Item("Object2Key") = s2key.ToString
        Next
    End Sub
    ''' <summary>
    ''' Preorder list of every object ID in the tree, with no regard to the Used flags.
    ''' </summary>
    Public Function GetObjectIDs() As String()
        Dim ObjID As String() = {CStr(ObjectID)}
        Dim aObjId As String()
        Dim ubnd, lbnd As Integer
        Dim ds As ngDataSource
        For Each ds In myChildren
            aObjId = ds.GetObjectIDs()
            lbnd = aObjId.Length
            If lbnd > 0 Then
                ubnd = ObjID.Length
                ReDim Preserve ObjID(ubnd + lbnd - 1)
                aObjId.CopyTo(ObjID, ubnd)
            End If
        Next
        Return ObjID
    End Function
    ''' <summary>
    ''' Preorder list of every object key. RemoveJoin uses it to report the keys of a pruned
    ''' subtree.
    ''' </summary>
    Private Function GetObjectKeys() As String()
        Dim ObjKey As String() = {myObjectKey}
        Dim aObjId As String()
        Dim ubnd, lbnd As Integer
        Dim ds As ngDataSource
        For Each ds In myChildren
            aObjId = ds.GetObjectKeys()
            lbnd = aObjId.Length
            If lbnd > 0 Then
                ubnd = ObjKey.Length
                ReDim Preserve ObjKey(ubnd + lbnd - 1)
                aObjId.CopyTo(ObjKey, ubnd)
            End If
        Next
        Return ObjKey
    End Function
    ''' <summary>
    ''' Returns False when there are no children, and exits with True as soon as a direct child's
    ''' Used flag is set.
    ''' </summary>
    Private Function HasUsedChild() As Boolean
        Dim ds As ngDataSource
        HasUsedChild = False
        For Each ds In myChildren
            HasUsedChild = ds.Used
            If HasUsedChild Then Exit For
            HasUsedChild = ds.HasUsedChild()
        Next
    End Function
    ''' <summary>
    ''' Collects the keys of the deepest nodes reachable through used children. A node with no used
    ''' path below it contributes its own key. Example: root A has a used leaf B and an unused child
    ''' C, so the result is {B}. If A had only unused children, the result would be {A}.
    ''' </summary>
    Friend Function GetLastLayerKeys() As String()
        Dim ObjKey As String()
        Dim aObjKey As String()
        Dim ubnd, lbnd As Integer
        Dim ds As ngDataSource
        If Me.HasChildren And HasUsedChild() Then
            For Each ds In myChildren
                If ds.Used Then
                    aObjKey = ds.GetLastLayerKeys()
                    lbnd = aObjKey.Length
                    If lbnd > 0 Then
                        If Not IsNothing(ObjKey) Then
                            ubnd = ObjKey.Length
                        Else
                            ubnd = 0
                        End If
                        ' When ObjKey is still Nothing, ReDim Preserve simply allocates it with
                        ' ubnd treated as 0.
                        ReDim Preserve ObjKey(ubnd + lbnd - 1)
                        aObjKey.CopyTo(ObjKey, ubnd)
                    End If
                End If
            Next
            ' Each recursive call returns at least one key, so ObjKey is still Nothing here only
            ' when HasUsedChild was True but no direct child is Used.
            If IsNothing(ObjKey) Then
                ReDim Preserve ObjKey(0)
                ObjKey(0) = myObjectKey
            End If
        Else
            ReDim Preserve ObjKey(0)
            ObjKey(0) = myObjectKey
        End If
        Return ObjKey
    End Function
    Public Function ToXML(ByRef DBInfo As ahMetadata) As XmlElement ' this function is not only producing the xml representation of this data source,
        ' but it also adds the join info in this xml based on the DBInfo

        Dim Object1Schema As String = String.Empty
        Dim Object1Name As String = String.Empty
        Dim Column1Name As String = String.Empty
        Dim Object2Schema As String = String.Empty
        Dim Object2Name As String = String.Empty
        Dim Column2Name As String = String.Empty
        Dim JoinType As String = String.Empty

        Dim JoinColumnInfo As DataTable = Nothing
        Dim ji As DataRow
        ' A node with RelationID 0 gets empty join attributes and no database lookup. Otherwise
        ' SelectJoin must return the join row in table 0 and its column pairs in table 1.
        If myRelationID <> 0 Then
            With DBInfo.SelectJoin(myRelationID.ToString)
                Dim JoinInfo As DataTable = .Tables(0)
                JoinColumnInfo = .Tables(1)

                If JoinInfo.Rows.Count = 0 Then
                    Throw New Exception("Relationship with ID=" & myRelationID.ToString & ", or any similar relationship cannot be found in the database.")
                End If

                Dim ExactJoinInfo As DataRow = JoinInfo.Rows(0)
                ' Column pair row 0 fills the Column1Name and Column2Name attributes, and later
                ' rows become JoinOn elements. Example: three column pairs give one attribute pair
                ' plus two JoinOn children.
                ji = JoinColumnInfo.Rows(0)

                Object1Schema = ExactJoinInfo.Item("Object1Schema").ToString
                Object1Name = ExactJoinInfo.Item("Object1Name").ToString
                Column1Name = ji.Item("Column1Name").ToString
                Object2Schema = ExactJoinInfo.Item("Object2Schema").ToString
                Object2Name = ExactJoinInfo.Item("Object2Name").ToString
                Column2Name = ji.Item("Column2Name").ToString
                JoinType = ExactJoinInfo.Item("Relation").ToString
            End With
        End If

        ' Each call builds its own XmlDocument. A child's element therefore has to be imported
        ' before it can be appended, because appending a node owned by another document throws
        ' ArgumentException.
        Dim xd As New XmlDocument
        Dim xe As XmlElement = xd.CreateElement("DataSource")
        xe.SetAttribute("ObjectID", CStr(myObjectID))
        xe.SetAttribute("ObjectSchema", myObjectSchema)
        xe.SetAttribute("ObjectName", myObjectName)

        xe.SetAttribute("Object1Schema", Object1Schema)
        xe.SetAttribute("Object1Name", Object1Name)
        xe.SetAttribute("Column1Name", Column1Name)
        xe.SetAttribute("Object2Schema", Object2Schema)
        xe.SetAttribute("Object2Name", Object2Name)
        xe.SetAttribute("Column2Name", Column2Name)
        xe.SetAttribute("Relation", JoinType)

        xe.SetAttribute("RelationID", CStr(myRelationID))
        xe.SetAttribute("RelationDirection", CStr(myRelationDirection))

        If Not IsNothing(JoinColumnInfo) Then
            If JoinColumnInfo.Rows.Count > 1 Then

                Dim jci As Integer

                Dim JoinCols As XmlElement = xd.CreateElement("JoinColumns")
                xe.AppendChild(JoinCols)

                For jci = 1 To JoinColumnInfo.Rows.Count - 1
                    ji = JoinColumnInfo.Rows(jci)

                    Dim xOn As XmlElement = xd.CreateElement("JoinOn")
                    xOn.SetAttribute("Column1Name", ji.Item("Column1Name").ToString)
                    xOn.SetAttribute("Column2Name", ji.Item("Column2Name").ToString)

                    JoinCols.AppendChild(xOn)
                Next
            End If
        End If

        Dim ds As ngDataSource
        For Each ds In myChildren
            ' A deep import copies the child's whole subtree, including its JoinColumns and nested
            ' DataSource elements.
            xe.AppendChild(xd.ImportNode(ds.ToXML(DBInfo), True))
        Next

        Return xe
    End Function
    ''' <summary>
    ''' Fills this instance in place and returns Me so the result can be chained. Missing numeric
    ''' attributes become 0, and non-numeric text makes CInt throw. ObjectKey is not read, so it
    ''' keeps its current value. Existing children are kept, and new ones are appended after them.
    ''' </summary>
    Public Function FromXML(ByVal Xml As XmlElement) As ngDataSource
        Dim sObjectID As String = Xml.GetAttribute("ObjectID")
        Dim sObjectSchema As String = Xml.GetAttribute("ObjectSchema")
        Dim sObjectName As String = Xml.GetAttribute("ObjectName")
        Dim sRelationID As String = Xml.GetAttribute("RelationID")
        Dim sRelationDirection As String = Xml.GetAttribute("RelationDirection")

        If sObjectID = String.Empty Then sObjectID = "0"
        If sRelationID = String.Empty Then sRelationID = "0"
        If sRelationDirection = String.Empty Then sRelationDirection = "0"

        myObjectID = CInt(sObjectID)
        myObjectSchema = sObjectSchema
        myObjectName = sObjectName
        myRelationID = CInt(sRelationID)
        myRelationDirection = CInt(sRelationDirection)

        Dim xe As XmlElement
        ' A relative "DataSource" path selects direct child elements only; deeper levels are
        ' handled by each child's own FromXML call.
        For Each xe In Xml.SelectNodes("DataSource")
            Dim ds As New ngDataSource
            myChildren.Add(ds.FromXML(xe))
        Next
        Return Me

    End Function
End Class
#End Region

''' <summary>
''' Crosstab definition. ValueColumns holds ngCrosstabValueColumn items and LabelColumns holds label
''' column entries, and both lists are created in New.
''' </summary>
<Serializable()>
Public Class ngCrosstab

#Region "Properties"

    Private myCrosstabColumn As AHDataSourceColumn
    Public Property CrosstabColumn() As AHDataSourceColumn
        Get
            Return myCrosstabColumn
        End Get
        Set(ByVal Value As AHDataSourceColumn)
            myCrosstabColumn = Value
        End Set
    End Property

    Private myCrosstabFormat As String = ""
    Public Property CrosstabFormat() As String
        Get
            ' The getter returns the translated form while the setter stores the raw text, so
            ' reading a value and writing it back may store something different.
            Return ahUtility.TranslatedFormat(myCrosstabFormat)
        End Get
        Set(ByVal Value As String)
            myCrosstabFormat = Value
        End Set
    End Property

    Public CrosstabTitle As String
    Public CrosstabColumnHeader As String = ""
    Public CTHeaderTimePeriod As String = ""

    ' changed the type from ngCrosstabLabelColumn() to ArrayList
    Private myLabelColumns As ArrayList
    Public Property LabelColumns() As ArrayList
        Get
            Return myLabelColumns
        End Get
        Set(ByVal value As ArrayList)
            myLabelColumns = value
        End Set
    End Property

    Private myValueColumns As ArrayList
    Public Property ValueColumns() As ArrayList
        Get
            Return myValueColumns
        End Get
        Set(ByVal Value As ArrayList)
            myValueColumns = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True if any value column asks for a summary row; an empty list gives False.
    ''' </summary>
    Public ReadOnly Property IncludeSummaryRow() As Boolean
        Get
            Dim colValue As ngCrosstabValueColumn
            For Each colValue In ValueColumns
                If colValue.IncludeSummaryRow Then Return True
            Next
            Return False
        End Get
    End Property

    Public ReadOnly Property IncludeSummaryColumn() As Boolean
        Get
            Dim colValue As ngCrosstabValueColumn
            For Each colValue In ValueColumns
                If colValue.IncludeSummaryColumn Then Return True
            Next
            Return False
        End Get
    End Property

    ' this property returns true when there is more than one summary row where all of the summary rows have
    ' summary row caption
    Public ReadOnly Property MultipleSummaryRowCaptions() As Boolean
        Get
            Dim colValue As ngCrosstabValueColumn
            Dim i As Integer = 0

            ' Counts value columns that have a summary row and a non-empty caption. Example: three
            ' columns, two of which have a summary row with a caption, give i = 2 and so True.
            For Each colValue In ValueColumns
                If colValue.IncludeSummaryRow And (Not String.IsNullOrEmpty(colValue.SummaryRowCaption)) Then
                    i += 1
                End If
            Next

            If i > 1 Then Return True Else Return False
        End Get
    End Property

    ' this is being added to fix the condition issue when the value column being used
    ' for different situation (like quartile and normal value)
    ' this property return columns being used as the value
    Public ReadOnly Property GetAvailableValueColumns() As ArrayList
        Get
            Dim cols As New ArrayList
            Dim ct As ngCrosstabValueColumn

            For Each ct In ValueColumns
                Dim col As New AHDataSourceColumn
                col.ColumnLabel = ct.ValueColumn.ColumnLabel & " " & ahUtility.GetFunctionDisplayString(ct.ValueFunction)
                col.ColumnID = ct.ValueColumnUniqueID
                col.DataType = OleDbType.Double
                ' copy the parent of this column
                col.ParentObject = ct.ValueColumn.ParentObject

                cols.Add(col)
            Next

            Return cols
        End Get
    End Property

#End Region

    Public Sub New()
        myValueColumns = New ArrayList
        myLabelColumns = New ArrayList
    End Sub

    ' using this for adding the columns
    ' here we need to make the unique id for value column
    Dim myUniqueCrosstabValueColumnID As Integer = 0
    ''' <summary>
    ''' An ID below 1 gets the next counter value. A larger preset ID raises the counter so that
    ''' later new IDs do not collide with it. Example: with the counter at 2, adding ID 5 sets the
    ''' counter to 5, and the next new column gets 6. A preset ID at or below the counter is kept as
    ''' is, without checking.
    ''' </summary>
    Public Sub AddValueColumn(ByRef ctValueCol As ngCrosstabValueColumn)
        If ctValueCol.ValueColumnUniqueID < 1 Then
            myUniqueCrosstabValueColumnID += 1
            ctValueCol.ValueColumnUniqueID = myUniqueCrosstabValueColumnID
        ElseIf ctValueCol.ValueColumnUniqueID > myUniqueCrosstabValueColumnID Then
            myUniqueCrosstabValueColumnID = ctValueCol.ValueColumnUniqueID
        End If

        If String.IsNullOrEmpty(ctValueCol.ValueHeader) And Not IsNothing(ctValueCol.ValueColumn) Then
            ' Builds the same label text that GetAvailableValueColumns and UpdateValueColumnLabels
            ' use, so the header and the condition labels match.
            ctValueCol.ValueHeader = ctValueCol.ValueColumn.ColumnLabel & " " & ahUtility.GetFunctionDisplayString(ctValueCol.ValueFunction)
        End If

        Me.ValueColumns.Add(ctValueCol)
    End Sub

    ''' <summary>
    ''' Before the column at idx is removed, conditional formats in the other value columns whose
    ''' condition column ID equals its unique ID are dropped. Its own Appearance list is not
    ''' scanned.
    ''' </summary>
    Public Sub RemoveValueColumn(ByVal idx As Integer)
        Dim valCol As ngCrosstabValueColumn = CType(ValueColumns(idx), ngCrosstabValueColumn)

        For Each ctValCol As ngCrosstabValueColumn In ValueColumns
            If ctValCol.ValueColumnUniqueID <> valCol.ValueColumnUniqueID Then
                Dim j As Integer = 0
                ' j is advanced only when nothing is removed, because RemoveAt shifts the next
                ' entry down into position j.
                While j < ctValCol.Appearance.Count
                    If CType(ctValCol.Appearance(j), ngConditionalClass).Condition.Column.ColumnID = valCol.ValueColumnUniqueID Then
                        ctValCol.Appearance.RemoveAt(j)
                    Else
                        j += 1
                    End If
                End While

            End If
        Next

        Me.ValueColumns.RemoveAt(idx)
    End Sub

    ' this function is being used when any changes have been made to the value header of
    ' value columns.  
    Public Sub UpdateValueColumnLabels(Optional ByRef col As ngCrosstabValueColumn = Nothing)
        ' With no argument, every condition in every value column is relabelled by matching
        ' ColumnID to a unique ID. With col given, only conditions in col.Appearance are
        ' refreshed.
        If col Is Nothing Then
            ' update every single value column labels
            For Each ctValCol As ngCrosstabValueColumn In ValueColumns
                ' update the condition for each value columns
                For Each ctValColRef As ngCrosstabValueColumn In ValueColumns
                    ' search all the appearances and update the label if the column is being used
                    For Each c As ngConditionalClass In ctValColRef.Appearance
                        If c.Condition.Column.ColumnID = ctValCol.ValueColumnUniqueID Then
                            c.Condition.Column.ColumnLabel = ctValCol.ValueColumn.ColumnLabel & " " & ahUtility.GetFunctionDisplayString(ctValCol.ValueFunction)
                        End If
                    Next
                Next
            Next
        Else
            ' only update the condition for this cols
            For Each c As ngConditionalClass In col.Appearance
                For Each ctValCol As ngCrosstabValueColumn In ValueColumns
                    If c.Condition.Column.ColumnID = ctValCol.ValueColumnUniqueID Then
                        c.Condition.Column.ColumnLabel = ctValCol.ValueColumn.ColumnLabel & " " & ahUtility.GetFunctionDisplayString(ctValCol.ValueFunction)
                    End If
                Next
            Next

        End If

    End Sub


End Class

''' <summary>
''' Settings for one crosstab label column; RowOrder sets its place when a list is sorted with the
''' nested comparer.
''' </summary>
<Serializable()> _
Public Class ngCrosstabLabelColumn
    Private myLabelColumn As AHDataSourceColumn
    Public Property LabelColumn() As AHDataSourceColumn
        Get
            Return myLabelColumn
        End Get
        Set(ByVal Value As AHDataSourceColumn)
            myLabelColumn = Value
        End Set
    End Property
    Public LabelColHeader As String
    ' keeps track of the sort for this column
    Private mySortLabelColumn As Boolean
    Public Property SortLabelColumn() As Boolean
        Get
            Return mySortLabelColumn
        End Get
        Set(ByVal value As Boolean)
            mySortLabelColumn = value
        End Set
    End Property

    Private myLabelFormat As String
    Public Property LabelFormat() As String
        Get
            Return myLabelFormat
        End Get
        Set(ByVal Value As String)
            myLabelFormat = Value
        End Set
    End Property

    Private myLabelAlignment As String
    Public Property LabelAlignment() As String
        Get
            Return myLabelAlignment
        End Get
        Set(ByVal Value As String)
            myLabelAlignment = Value
        End Set
    End Property

    Public LabelFormatBroken As Boolean
    Private myIsLinked As Boolean = False
    Public Property IsLinked() As Boolean
        Get
            Return myIsLinked
        End Get
        Set(ByVal Value As Boolean)
            myIsLinked = Value
        End Set
    End Property
    Private myLinkFrame As String
    Public Property LinkFrame() As String
        Get
            Return myLinkFrame
        End Get
        Set(ByVal Value As String)
            myLinkFrame = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so callers can add to it without creating one.
    ''' </summary>
    Private myLinkParams As ArrayList = New ArrayList
    Public Property LinkParams() As ArrayList
        Get
            Return myLinkParams
        End Get
        Set(ByVal Value As ArrayList)
            myLinkParams = Value
        End Set
    End Property
    ''' <summary>
    ''' Ordering key used by ngCrosstabLabelColumnComparer.
    ''' </summary>
    Public RowOrder As Integer

    ' this class will be used for sorting purposes
    Public Class ngCrosstabLabelColumnComparer
        Implements IComparer

        ''' <summary>
        ''' Sorts ascending by RowOrder. Passing something other than ngCrosstabLabelColumn makes
        ''' CType throw InvalidCastException. Because the values are Integers, the invariant culture
        ''' has no effect on the order.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim x1 As ngCrosstabLabelColumn = CType(x, ngCrosstabLabelColumn)
            Dim y1 As ngCrosstabLabelColumn = CType(y, ngCrosstabLabelColumn)

            Return New Comparer(System.Globalization.CultureInfo.InvariantCulture).Compare(x1.RowOrder, y1.RowOrder)

        End Function
    End Class

    ''' <summary>
    ''' LabelFormat starts as a single space rather than an empty string.
    ''' </summary>
    Public Sub New()
        myLabelFormat = " "
        mySortLabelColumn = False
        LabelFormatBroken = False
    End Sub

End Class
