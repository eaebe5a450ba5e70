' Maps between the DataType enumeration and .NET types, supplies a default-value string per type,
' and parses string literals into the matching .NET value. GetNetType and GetDataType are only
' partly inverse: SmallDateTime and AutoNumber map to DateTime and Int32, which map back to
' DateTime and Int. TryParseToNetType is the parser that CanParseToNetType wraps and that column
' default formatting relies on.
Imports System.Runtime.CompilerServices
Imports System.Globalization

Public Module DataTypeExtensions

	''' <summary>Liefert zum <see cref="DataType"/> den entsprechenden .NET Type</summary>
	<Extension()>
	Public Function GetNetType(dataType As DataType) As Type
		Select Case dataType
			Case DataType.VarChar
				Return GetType(String)
			Case DataType.Int
				Return GetType(Int32)
			Case DataType.Double
				Return GetType(Double)
			Case DataType.[Single]
				Return GetType(Single)
			Case DataType.SmallDateTime, DataType.DateTime
				Return GetType(DateTime)
			Case DataType.Image
				Return GetType(Byte())
			Case DataType.AutoNumber
				Return GetType(Int32)
			Case DataType.Guid
				Return GetType(Guid)
			Case DataType.Boolean
				Return GetType(Boolean)
			Case DataType.Decimal
				Return GetType(Decimal)
			' Members not listed above, None among them, map to Object.
			Case Else
				Return GetType([Object])
		End Select
	End Function

	''' <summary>Liefert zum .NET Type den entsprechenden <see cref="DataType"/>.</summary>
	<Extension()>
	Public Function GetDataType(type As Type) As DataType
		Select Case type
			Case GetType(String)
				Return DataType.VarChar
			Case GetType(Int32)
				Return DataType.Int
			Case GetType(Double)
				Return DataType.Double
			Case GetType([Single])
				Return DataType.[Single]
			Case GetType([DateTime])
				Return DataType.DateTime
			Case GetType(Byte())
				Return DataType.Image
			Case GetType(Guid)
				Return DataType.Guid
			Case GetType(Boolean)
				Return DataType.Boolean
			Case GetType(Decimal)
				Return DataType.Decimal
			' Any other type, Object and nullable types included, maps to None.
			Case Else
				Return DataType.None
		End Select
	End Function

	''' <summary>Liefert zum <see cref="DataType"/> den Default-Wert als string.</summary>
	<Extension()>
	Public Function GetDefaultValue(dataType As DataType) As String

		' Image, Guid and unlisted types return Nothing rather than text. The date default here
		' carries no quotes, unlike the quoted fallback in GetDefaultValueWhenRequired.
		Select Case dataType

			Case DataType.VarChar
				Return ""

			Case DataType.Int
				Return "0"

			Case DataType.Double
				Return "0"

			Case DataType.[Single]
				Return "0"

			Case DataType.Decimal
				Return "0"

			Case DataType.SmallDateTime, DataType.DateTime
				Return #1/1/1900#.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)

			Case DataType.Image
				Return Nothing

			Case DataType.AutoNumber
				Return "0"

			Case DataType.Guid
				Return Nothing

			Case DataType.Boolean
				Return "0"

			Case Else
				Return Nothing

		End Select
	End Function

	''' <summary> Konvertiert den übergebenen Wert in den relevanten .NET Type von <see cref="DataType"/> </summary>
	<Extension()>
	Public Function TryParseToNetType(dataType As DataType, value As String, ByRef result As Object) As Boolean

		Dim _result As Boolean = False

		' Blank input fails for every type except VarChar, so an empty or whitespace string parses
		' as VarChar but never as a number, date or Guid.
		If dataType <> DataType.VarChar AndAlso String.IsNullOrWhiteSpace(value) Then
			result = Nothing
			Return _result
		End If

		result = Nothing

		Select Case dataType

			Case DataType.VarChar

				If value Is Nothing Then
					result = Nothing
				Else
					result = CTypeDynamic(value, dataType.GetNetType)
				End If

				_result = True

			Case DataType.Int, DataType.AutoNumber
				Dim tmp As Int32
				' The numeric and date TryParse calls follow the current culture, because no
				' format provider is passed.
				_result = Int32.TryParse(value, tmp)
				If _result Then
					result = tmp
				End If

			Case DataType.Double
				Dim tmp As Double
				_result = Double.TryParse(value, tmp)
				If _result Then
					result = tmp
				End If

			Case DataType.[Single]
				Dim tmp As Single
				_result = [Single].TryParse(value, tmp)
				If _result Then
					result = tmp
				End If

			Case DataType.Decimal
				Dim tmp As Decimal
				_result = [Decimal].TryParse(value, tmp)
				If _result Then
					result = tmp
				End If

			Case DataType.SmallDateTime, DataType.DateTime
				Dim tmp As DateTime
				_result = DateTime.TryParse(value, tmp)
				If _result Then
					result = tmp
				End If

			Case DataType.Boolean
				' IsNumeric text is converted with CInt, which rounds, so "0.4" gives False and
				' "2" fails. Non-numeric text goes to Boolean.TryParse, which accepts "True" or
				' "False" in any letter case.
				If IsNumeric(value) Then
					If CInt(value) = 1 OrElse CInt(value) = -1 Then
						result = True
						_result = True
					ElseIf CInt(value) = 0 Then
						result = False
						_result = True
					Else
						result = Nothing
						_result = False
					End If
				Else
					Dim tmp As Boolean
					_result = [Boolean].TryParse(value, tmp)
					If _result Then
						result = tmp
					End If
				End If

			Case DataType.Guid
				Dim tmp As New Guid()
				_result = [Guid].TryParse(value, tmp)
				If _result Then
					result = tmp
				End If

			Case DataType.Image
				' Image throws instead of returning False, so callers must not pass Image here.
				Throw New NotImplementedException("Konvertieren in den Typ Image (varbinary) ist nicht möglich")

		End Select

		' Types without a case, None among them, return False with result Nothing.
		Return _result
	End Function

	''' <summary>Bestimmt, ob der übergebene Wert in den entsrechenden Typ konvertiert werden kann.</summary>
	<Extension()>
	Public Function CanParseToNetType(datatype As DataType, value As String) As Boolean
		Dim _result As Boolean = False

		' Unlike TryParseToNetType, this rejects blank input even for VarChar.
		If String.IsNullOrWhiteSpace(value) Then
			Return _result
		End If

		Dim tmp As Object = Nothing

		_result = TryParseToNetType(datatype, value, tmp)

		Return _result
	End Function

End Module
