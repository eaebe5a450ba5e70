' Extension helpers for Column and Columns. One finds a column by its name with everything up to
' the first underscore removed. One compares two columns field by field to decide whether a change
' needs a new database version. One builds the default-value text for a column definition, and one
' checks the owning table's relations for foreign-key use. GetDefaultValueWhenRequired builds on
' the private GetDefaultValue, which uses TryParseToNetType and GetNetType from DataTypeExtensions
' to turn a literal default into quoted or unquoted text.
Imports System.Runtime.CompilerServices
Imports System.Globalization
Imports System.Text
Imports Ixtelix.Core


Module ColumnExtensions

#Region "FindByPartialName"

	''' <summary>
	''' Findet Columns in der Collection columns, welches dem partialName entsprechen.
	''' </summary>
	<Extension>
	Friend Function FindByPartialName(columns As Columns, partialName As String) As Column
		If columns Is Nothing Then
			Throw New ArgumentNullException(NameOf(columns))
		End If

		' Each name is compared ordinally and case-insensitively after its prefix is stripped, so
		' a partialName of "Name" matches "abc_Name". A name without an underscore is compared
		' whole. The first match in collection order is returned, or Nothing when no column
		' matches.
		Return columns.Where(Function(itm) String.Equals(RemovePrefix(itm.Name, "_"c), partialName, StringComparison.OrdinalIgnoreCase)).FirstOrDefault()
	End Function

	''' <summary>
	''' Removes everything up to and including the first delimiter, so "a_b_c" with '_' becomes
	''' "b_c". A value without the delimiter comes back unchanged.
	''' </summary>
	Private Function RemovePrefix(value As String, delimiter As Char) As String
		Dim idx = value.IndexOf(delimiter)
		Dim result As String
		If idx > -1 Then
			result = value.Substring(idx + 1)
		Else
			result = value
		End If
		Return result
	End Function

#End Region

#Region "IsNewVersionRequired"

	''' <summary>
	''' Stellt fest, ob eine neue Version zum Aktualisieren der Datenbakn notwendig ist.
	''' </summary>
	<Extension>
	Friend Function IsNewVersionRequired(column As Column, other As Column) As Boolean
		If column Is Nothing Then
			Throw New ArgumentNullException(NameOf(column))
		End If
		If other Is Nothing Then
			Throw New ArgumentNullException(NameOf(other))
		End If

		With other
			' Returns True at the first difference found. Key and Name compare case-insensitively,
			' so a change in letter case alone does not require a new version.
			If Not .Key.Equals(column.Key, StringComparison.OrdinalIgnoreCase) Then
				Return True
			End If
			If .Number <> column.Number Then
				Return True
			End If
			If Not .Name.Equals(column.Name, StringComparison.OrdinalIgnoreCase) Then
				Return True
			End If
			If .DataType <> column.DataType Then
				Return True
			End If
			' Size counts only for VarChar and Decimal, and Scale only for Decimal, so for other
			' types a changed Size or Scale alone returns False. The equality check above lets
			' this use other's DataType for both columns.
			Select Case .DataType
				Case DataType.VarChar
					If .Size <> column.Size Then
						Return True
					End If
				Case DataType.Decimal
					If .Size <> column.Size Then
						Return True
					End If
					If .Scale <> column.Scale Then
						Return True
					End If
			End Select
			If .AllowNull <> column.AllowNull Then
				Return True
			End If
			If .Deleted <> column.Deleted Then
				Return True
			End If
		End With

		Return False
	End Function

#End Region

#Region "GetDefaultValueWhenRequired"

	''' <summary>
	''' Returns True with value set to DefaultValueExpression when that expression is not blank.
	''' Otherwise it returns False, and value holds the literal DefaultValue formatted for the
	''' column type, or an empty string when no literal is set.
	''' </summary>
	Private Function GetDefaultValue(column As Column, ByRef value As String) As Boolean
		If column Is Nothing Then
			Throw New ArgumentNullException(NameOf(column))
		End If
		If String.IsNullOrWhiteSpace(column.DefaultValueExpression) Then
			If String.IsNullOrWhiteSpace(column.DefaultValue) Then
				value = ""
				Return False
			End If
			Dim result As New System.Text.StringBuilder()

			Dim resval As Object = Nothing
			' A literal that does not parse for the column type yields an empty string. Dates are
			' quoted in invariant "yyyy-MM-dd HH:mm:ss", booleans become 1 or 0, numbers stay
			' unquoted in invariant form and everything else is single-quoted, with each quote
			' inside doubled.
			If column.DataType.TryParseToNetType(column.DefaultValue, resval) Then
				If column.DataType.GetNetType.IsDateType Then
					result.Append("'")
					result.Append(CDate(resval).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
					result.Append("'")
				ElseIf column.DataType = DataType.Boolean Then
					If CBool(resval) Then
						result.Append(1)
					Else
						result.Append(0)
					End If
				ElseIf column.DataType.GetNetType.IsNumericType Then
					result.Append(Convert.ToString(resval, CultureInfo.InvariantCulture))
				Else
					result.Append("'")
					result.Append(resval.ToString().Replace("'", "''"))
					result.Append("'")
				End If

			End If
			value = result.ToString
			Return False
		End If

		value = column.DefaultValueExpression
		Return True
	End Function

	<Extension>
	Friend Function GetDefaultValueWhenRequired(column As Column) As String
		If column Is Nothing Then
			Throw New ArgumentNullException(NameOf(column))
		End If

		Dim defVal As String = Nothing

		Try
			' The Boolean result is discarded, so an expression and a formatted literal are used
			' in the same way.
			GetDefaultValue(column, defVal)

			If defVal Is Nothing Then defVal = ""

			' Key columns get no fallback, so a key without a default yields an empty string.
			If column.IsKey Then
				Return defVal
			End If

			' For an empty default on a non-null column, numeric types and Boolean get "0", and
			' DateTime and SmallDateTime get '1900-01-01 00:00:00' with quotes. Every other type,
			' Guid included, gets an empty string.
			If String.IsNullOrWhiteSpace(defVal) AndAlso Not column.AllowNull Then
				Select Case column.DataType
					Case DataType.VarChar
						defVal = ""
					Case DataType.Int
						defVal = "0"
					Case DataType.Double
						defVal = "0"
					Case DataType.Single
						defVal = "0"
					Case DataType.Decimal
						defVal = "0"
					Case DataType.Boolean
						defVal = "0"
					Case DataType.DateTime, DataType.SmallDateTime
						Dim s = New System.Text.StringBuilder
						s.Append("'")
						s.Append(#1/1/1900#.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
						s.Append("'")
						defVal = s.ToString
					Case DataType.Guid
						Return ""
					Case DataType.Image
						defVal = ""
					Case DataType.AutoNumber
						defVal = ""
					Case Else
						defVal = ""
				End Select
			End If

		Catch ex As Exception
			Throw

		End Try

		Return defVal
	End Function

#End Region

#Region "IsForeignKey"

	''' <summary>Bestimmt, ob ColumnVersion ein Fremdschlüssel ist.</summary>
	<Extension()>
	Friend Function IsForeignKey(column As Column) As Boolean
		' Only the relations of the column's own table are searched. The result is True when any
		' of their relation columns has this column's Id as FkColumnId.
		If column Is Nothing Then
			Throw New ArgumentNullException(NameOf(column))
		End If

		If column.Table.Relations.Count = 0 Then ' Wenn es gar keine Relations gibt, braucht die DBColumnVersion auch keinen ForeignKey zu sein
			Return False
		End If

		For Each r In column.Table.Relations
			' ist die Column in der Relation als FK Columns enthalten?
			If r.RelationColumns.Where(Function(itm) itm.FkColumnId = column.Id).Count > 0 Then
				Return True
			End If
		Next

		Return False
	End Function

#End Region

End Module
