''' <summary>
''' Kinds of search hit: none, group, table, column or method.
''' </summary>
Public Enum SearchResultTypes As Integer
    None
    Group
    Table
    Column
    Method
End Enum
