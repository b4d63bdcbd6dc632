''' <summary>
''' One column pair of a join: Column1 of the first table equals Column2 of the joined one.
''' A type "U" marks a user-defined expression, "D" (or empty) a database column name.
''' </summary>
<Serializable()> Public Class JoinOn
    Public Column1 As String = ""
    Public Column2 As String = ""
    Public Column1Type As String = ""
    Public Column2Type As String = ""
End Class

''' <summary>
''' The column pairs of one join, in the order they are written into the ON clause.
''' </summary>
<Serializable()> Public Class JoinColumns
    Inherits System.Collections.ObjectModel.Collection(Of JoinOn)
End Class
