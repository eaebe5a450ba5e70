' Describes a column type through DataType, Size and Scale, and converts it to and from text such
' as "VarChar(50)", "VarChar(max)" or "Decimal(18,2)". The string constructor parses through
' FromString, which records problems as messages in ErrList instead of throwing. ErrText joins
' those messages one per line. A Size of -1 stands for max: VarChar prints "(max)" and Decimal
' prints a precision of 38.
Imports System.Text

''' <summary>
''' Diese Struktur stellt die verschiedenen Datentypen von Spalten dar.
''' </summary>
Public Structure DataTypeInfo

	Public Sub New(dataType As DataType, size As Int32, scale As Int32)
		' Each constructor creates ErrList. A default-constructed structure has a Nothing list,
		' which ErrText handles, and copies of the structure share the same list.
		ErrList = New List(Of String)
		Me.DataType = dataType
		Me.Size = size
		Me.Scale = scale
	End Sub

	Public Sub New(value As String)
		ErrList = New List(Of String)
		If String.IsNullOrWhiteSpace(value) Then
			Throw New ArgumentNullException(NameOf(value))
		End If

		Me.FromString(value)

	End Sub

	''' <summary>
	''' Der effektive Datentyp wie er für die Datenbank Feld-Definition  verwendet wird.
	''' </summary>
	''' <remarks>
	''' Siehe auch <see cref="DataType"/>
	''' </remarks>
	Public Property DataType As DataType

	''' <summary>
	''' Grösse des Datentypes,
	''' für VarChar: <![CDATA[Größe in Zeichen]]>,
	''' für Numeric: Gesamt-Stellenanzahl
	''' </summary>
	Public Property Size As Int32

	''' <summary>
	''' Gibt bei Numeric-Typen die Anzahl der Nachkommastellen an.
	''' </summary>
	Public Property Scale As Int32

	Public ReadOnly Property ErrList As List(Of String)

	Public ReadOnly Property ErrText As String
		Get
			If ErrList Is Nothing OrElse ErrList.Count = 0 Then Return ""
			Dim result As New StringBuilder
			For Each s In ErrList
				result.AppendLine(s)
			Next
			Return result.ToString
		End Get
	End Property

	''' <summary>
	''' Types other than VarChar and Decimal print only their name, so Size and Scale are dropped.
	''' None prints as an empty string.
	''' </summary>
	Public Overrides Function ToString() As String
		Select Case DataType
			Case DataType.VarChar
				If Size = -1 Then
					Return DataType.ToString & "(max)"
				Else
					Return DataType.ToString & "(" & Size.ToString & ")"
				End If

			Case DataType.Decimal
				If Size = -1 Then
					Return DataType.ToString & "(" & 38.ToString & "," & Scale.ToString & ")"
				Else
					Return DataType.ToString & "(" & Size.ToString & "," & Scale.ToString & ")"
				End If

			Case DataType.None
				Return ""

			Case Else
				Return DataType.ToString()
		End Select
	End Function

	''' <summary>
	''' Accepts "Type" or "Type(args)", matching the type name case-insensitively. DataType, Size
	''' and Scale are assigned even when errors were recorded, and an unknown name leaves DataType
	''' at the enumeration's zero value.
	''' </summary>
	Public Sub FromString(value As String)
		Dim tmp As DataType
		Dim size As Int32 = 0
		Dim scale As Int32 = 0

		If value Is Nothing OrElse String.IsNullOrEmpty(value) Then
			ErrList.Add("Der Datentyp darf nicht Leer sein!")
		Else
			Dim idx As Int32 = value.IndexOf("(", StringComparison.OrdinalIgnoreCase)

			If idx > -1 Then
				Dim typetext = value.Substring(0, idx)
				If Not [Enum].TryParse(Of DataType)(typetext, True, tmp) Then
					ErrList.Add("Der angegebene Datentyp """ & typetext & """ ist ungültig!")
				End If

				If tmp = DataType.VarChar Then
					' The argument text lies between "(" and a closing parenthesis assumed to be
					' the last character. For "VarChar(100)", idx is 7, so the substring starts at
					' 8 with length 12-7-2 = 3, giving "100".
					If String.Equals(value.Substring(idx + 1, value.Length - typetext.Length - 2), "max", StringComparison.CurrentCultureIgnoreCase) Then
						size = -1
					Else
						If Not Int32.TryParse(value.Substring(idx + 1, value.Length - typetext.Length - 2), size) Then
							ErrList.Add("Innerhalb der Klammer muss eine Zahl angegeben werden!")
						End If
						' A failed parse leaves size at 0, so text that is not a number adds both
						' messages.
						If size = 0 Then
							ErrList.Add("Die grösse des Datentyps muss mind. 1 oder -1 für ""max"" sein!")
						End If
					End If
				ElseIf tmp = DataType.Decimal Then
					' For "Decimal(18,2)" the arguments are "18" and "2". With one argument Scale
					' stays 0, and any arguments after the second are ignored.
					Dim args As String() = value.Substring(idx + 1, value.Length - typetext.Length - 2).Split(","c)
					If args.Length >= 1 Then
						If Not Int32.TryParse(args(0).Trim(), size) Then
							ErrList.Add("Innerhalb der Klammer muss eine Zahl angegeben werden!")
						End If
						If size <= 0 Then
							ErrList.Add("Beim Dezimal-Typ muss die Genauigkeit mindestens 1 sein!")
						End If
					End If
					If args.Length >= 2 Then
						If Not Int32.TryParse(args(1).Trim(), scale) Then
							ErrList.Add("Innerhalb der Klammer muss eine Zahl angegeben werden!")
						End If
						If scale < 0 Then
							ErrList.Add("Beim Dezimal-Typ muss der Dezimalstellenwert mindestens 0 sein!")
						End If
					End If
				End If

			Else
				Dim typetext = value
				If Not [Enum].TryParse(Of DataType)(typetext, True, tmp) Then
					ErrList.Add("Der angegebene Datentyp """ & typetext & """ ist ungültig!")
				End If

				' Without parentheses, VarChar defaults to size 50, Image to -1 (max) and every
				' other type to 0.
				If tmp = DataType.VarChar Then
					size = 50
				Else
					If tmp = DataType.Image Then
						size = -1
					Else
						size = 0
					End If
				End If
			End If
		End If

		Me.DataType = tmp
		Me.Size = size
		Me.Scale = scale
	End Sub

End Structure
