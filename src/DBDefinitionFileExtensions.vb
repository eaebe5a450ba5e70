' Naming helpers for relations and tables. An entity class name is derived from a table name, and
' a relation name joins the two entity names with an optional column suffix. GetAllTableNames
' collects the table names of every version of a definition file without duplicates.
Imports System.Runtime.CompilerServices
Imports System.Text

Module DBDefinitionFileExtensions

	<Extension>
	Friend Function GenerateRelationName(relation As Relation, Optional colName As String = "") As String
		If relation Is Nothing Then
			Throw New ArgumentNullException(NameOf(relation))
		End If

		' With PkTable "tblCustomer", FkTable "tblOrder" and colName "CustId", the result is
		' "relCustomerToOrder_CustId". A blank colName adds no suffix.
		Dim sb As New StringBuilder
		sb.Append("rel")
		sb.Append(CreateEntityClassName(relation.PkTable))
		sb.Append("To")
		sb.Append(CreateEntityClassName(relation.FkTable))
		If Not String.IsNullOrWhiteSpace(colName) Then
			sb.Append("_")
			sb.Append(colName)
		End If
		Return sb.ToString()
	End Function

	<Extension>
	Friend Function GetFirstFkColName(relation As Relation) As String
		If relation Is Nothing Then
			Throw New ArgumentNullException(NameOf(relation))
		End If
		If relation.RelationColumns.Count = 0 Then Return ""
		' Ordering by FK column number, then PkColumnId, makes the chosen column independent of
		' collection order. A pair without an FK column sorts first.
		Dim relCol = relation.RelationColumns.OrderBy(Function(itm) itm.FkColumn?.Number).ThenBy(Function(itm) itm.PkColumnId).FirstOrDefault()
		If relCol Is Nothing Then Return ""
		If relCol.FkColumn Is Nothing Then Return ""
		Return relCol.FkColumn.Name
	End Function

	<Extension>
	Friend Function CreateEntityClassName(table As Table) As String
		If table Is Nothing Then
			Throw New ArgumentNullException(NameOf(table))
		End If
		' The replacements run in this order and apply anywhere in the name, not only at its
		' start. For example, "tblASUser_Log" becomes "UserLog" and "tblmArt" becomes "Art".
		Return table.Name.Replace("tblAS", "").Replace("tblm", "").Replace("tbl", "").Replace("_", "")
	End Function

	<Extension>
	Friend Function GetAllTableNames(DbDf As DBDefinitionFile) As ObjectModel.ReadOnlyCollection(Of String)
		If DbDf Is Nothing Then
			Throw New ArgumentNullException(NameOf(DbDf))
		End If
		Dim names As New List(Of String)
		For Each ver In DbDf.Versions
			For Each t In ver.Tables
				' Names are compared case-sensitively and keep the order in which they are first
				' seen across versions.
				If Not names.Contains(t.Name) Then
					names.Add(t.Name)
				End If
			Next
		Next
		Return New ObjectModel.ReadOnlyCollection(Of String)(names)
	End Function

End Module
