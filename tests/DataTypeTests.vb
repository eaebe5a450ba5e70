''' <summary>
''' Checks the layer that handles type text. DataTypeInfo writes a type with size and scale as text
''' such as "Decimal(18,2)" and parses it back, collecting messages for bad content. The DataType
''' extensions map to .NET types and back, give per-type defaults and parse text into typed values.
''' UpdateName accepts a new name only as a case change.
''' </summary>
Public Class DataTypeTests

    <Fact>
    Public Sub DataTypeInfoWritesAndReadsTypeText()
        ' Size -1 is written as "max", but for Decimal it becomes precision 38.
        Assert.Equal("VarChar(max)", New DataTypeInfo(DataType.VarChar, -1, 0).ToString())
        Assert.Equal("Decimal(38,2)", New DataTypeInfo(DataType.Decimal, -1, 2).ToString())
        ' None writes nothing, and Guid has no size part, so its 5 is dropped.
        Assert.Equal("", New DataTypeInfo(DataType.None, 5, 0).ToString())
        Assert.Equal("Guid", New DataTypeInfo(DataType.Guid, 5, 0).ToString())

        ' Parsing ignores case and the space after the comma.
        Dim parsed As New DataTypeInfo("decimal(18, 2)")
        Assert.Equal((DataType.Decimal, 18, 2), (parsed.DataType, parsed.Size, parsed.Scale))
        Assert.Equal("", parsed.ErrText)
        ' A missing scale becomes 0. A missing size becomes 50 for VarChar and -1 for Image.
        parsed = New DataTypeInfo("Decimal(12)")
        Assert.Equal((12, 0), (parsed.Size, parsed.Scale))
        Assert.Equal(50, New DataTypeInfo("VarChar").Size)
        Assert.Equal(-1, New DataTypeInfo("Image").Size)
        ' The constructor throws on blank text, whereas FromString on an existing instance records
        ' the problem in ErrText.
        Assert.Throws(Of ArgumentNullException)(Function() New DataTypeInfo(" "))
    End Sub

    <Fact>
    Public Sub FromStringCollectsErrors()
        Dim errors = Function(text As String) New DataTypeInfo(text).ErrList
        Assert.Equal({"Der angegebene Datentyp ""Text"" ist ungültig!"}, errors("Text"))
        ' A non-numeric size gives two messages. Size 0 is refused; only sizes of 1 and up, or -1,
        ' pass.
        Assert.Equal(2, errors("VarChar(abc)").Count)
        Assert.Equal({"Die grösse des Datentyps muss mind. 1 oder -1 für ""max"" sein!"}, errors("VarChar(0)"))
        Assert.Equal({"Beim Dezimal-Typ muss die Genauigkeit mindestens 1 sein!"}, errors("Decimal(0,2)"))
        Assert.Equal({"Beim Dezimal-Typ muss der Dezimalstellenwert mindestens 0 sein!"}, errors("Decimal(18,-1)"))
        Dim info As New DataTypeInfo(DataType.Int, 0, 0)
        ' Nothing resets the type to None and leaves one message ending in a line break.
        info.FromString(Nothing)
        Assert.Equal("Der Datentyp darf nicht Leer sein!" & Environment.NewLine, info.ErrText)
        Assert.Equal(DataType.None, info.DataType)
    End Sub

    <Fact>
    Public Sub NetTypesAndDefaultValuesPerDataType()
        ' AutoNumber maps to Integer just as Int does. Without a mapping, None gives Object and
        ' Long gives None.
        Assert.Equal(GetType(Integer), DataType.AutoNumber.GetNetType())
        Assert.Equal(GetType(Date), DataType.SmallDateTime.GetNetType())
        Assert.Equal(GetType(Byte()), DataType.Image.GetNetType())
        Assert.Equal(GetType(Object), DataType.None.GetNetType())
        Assert.Equal(DataType.Int, GetType(Integer).GetDataType())
        Assert.Equal(DataType.Guid, GetType(Guid).GetDataType())
        Assert.Equal(DataType.None, GetType(Long).GetDataType())
        ' Defaults are SQL-ready text. Guid has no default and gives Nothing.
        Assert.Equal("1900-01-01 00:00:00", DataType.DateTime.GetDefaultValue())
        Assert.Equal("0", DataType.Boolean.GetDefaultValue())
        Assert.Equal("", DataType.VarChar.GetDefaultValue())
        Assert.Null(DataType.Guid.GetDefaultValue())
    End Sub

    <Fact>
    Public Sub TryParseToNetTypePerType()
        ' Yields the parsed value, or "failed" when parsing returns False.
        Dim parse = Function(type As DataType, text As String)
                        Dim result As Object = Nothing
                        Return If(type.TryParseToNetType(text, result), result, "failed")
                    End Function
        Assert.Equal(12, parse(DataType.Int, "12"))
        Assert.Equal(12, parse(DataType.AutoNumber, "12"))
        Assert.Equal("failed", parse(DataType.Int, "abc"))
        ' Whitespace fails for numbers. VarChar passes any text through, and Nothing stays
        ' Nothing.
        Assert.Equal("failed", parse(DataType.Int, " "))
        Assert.Equal(" ", parse(DataType.VarChar, " "))
        Assert.Null(parse(DataType.VarChar, Nothing))
        ' Accepts 1, -1, 0 and "true"; other numbers such as 2 fail.
        Assert.Equal(True, parse(DataType.Boolean, "1"))
        Assert.Equal(True, parse(DataType.Boolean, "-1"))
        Assert.Equal(False, parse(DataType.Boolean, "0"))
        Assert.Equal("failed", parse(DataType.Boolean, "2"))
        Assert.Equal(True, parse(DataType.Boolean, "true"))
        Assert.Equal(New Date(2024, 1, 31), parse(DataType.DateTime, "2024-01-31"))
        Assert.Equal(Guid.Empty, parse(DataType.Guid, Guid.Empty.ToString()))
        Assert.Equal(3D, parse(DataType.Decimal, "3"))
        ' Image throws rather than returning False.
        Assert.Throws(Of NotImplementedException)(Sub() parse(DataType.Image, "0x00"))

        ' For VarChar, CanParseToNetType is stricter than TryParseToNetType and rejects
        ' whitespace-only text.
        Assert.False(DataType.VarChar.CanParseToNetType(" "))
        Assert.True(DataType.VarChar.CanParseToNetType("x"))
        Assert.False(DataType.Double.CanParseToNetType("x"))
    End Sub

    <Fact>
    Public Sub UpdateNameTakesOnlyACaseChange()
        ' The new name is taken only if it equals the old one ignoring case. An empty old name
        ' takes the new one, and a blank new name keeps the old one.
        Assert.Equal("KUNDE", "Kunde".UpdateName("KUNDE"))
        Assert.Equal("Kunde_", "Kunde_".UpdateName("Kunde"))
        Assert.Equal("Kunde", "".UpdateName("Kunde"))
        Assert.Equal("Kunde", "Kunde".UpdateName(" "))
    End Sub

End Class
