''' <summary>
''' Tests the column list and the Column object of a table in a newly saved file. The areas covered
''' are adding under version and duplicate checks, numbering, lookups, data type text and its
''' defaults, validation errors read through the column's string indexer, display texts and
''' composite keys. Each test starts from NewSavedFile, whose tblCustomer has Id (number 1,
''' AutoNumber, key) and Name (number 2, VarChar(50)), and extends it with the AddTable, AddColumn
''' and Validates helpers. NewCompositeTable supplies a composite-key table whose columns 0, 2 and 5
''' serve the key and foreign key tests.
''' </summary>
Public Class ColumnTests

    <Fact>
    Public Sub AddRefusesOtherVersionsAndDuplicates()
        Dim customer = NewSavedFile().Versions(100).Tables.Find("tblCustomer")
        Dim columns = customer.Columns

        ' The table belongs to version 100, so version 99 is refused. With the shared check off,
        ' 99 is let in while 101 still is not, and Finally restores the check for the other tests.
        Assert.Throws(Of InvalidOperationException)(Sub() columns.Add(New Column With {.Name = "Old", .Version = 99}))
        DBVersions.DisableStrongVersionCheck = True
        Try
            columns.Add(New Column With {.Name = "Old", .Version = 99})
            Assert.Throws(Of InvalidOperationException)(Sub() columns.Add(New Column With {.Name = "New", .Version = 101}))
        Finally
            DBVersions.DisableStrongVersionCheck = False
        End Try
        ' Adding the same object again, or a new one with an existing Id, throws
        ' ArgumentException. The final list shows that no refused add left a column behind.
        Assert.Throws(Of ArgumentException)(Sub() columns.Add(columns(0)))
        Assert.Throws(Of ArgumentException)(Sub() columns.Add(New Column With {.Id = columns(0).Id, .Name = "Other", .Version = 100}))
        Assert.Equal({"Id", "Name", "Old"}, columns.Select(Function(c) c.Name))
        Assert.Same(customer, columns(2).Table)
    End Sub

    <Fact>
    Public Sub AddNewNumbersAfterTheHighestNumberDeletedOnesIncluded()
        Dim customer = NewSavedFile().LastVersionWithAllTables.Tables.Find("tblCustomer")
        Dim old = AddColumn(customer, "Old", DataType.Int)
        old.Number = 7
        old.Deleted = True
        old.AcceptChanges()

        Dim added = AddColumn(customer, "Email", DataType.VarChar)

        ' Name has number 2, but the deleted Old was given 7, so the next number is 7 + 1 = 8:
        ' deleted columns still count.
        Assert.Equal(8, added.Number)
        Assert.Equal(100, added.Version)
        Assert.Equal({"Id", "Name", "Email"}, customer.ActiveColumns.Select(Function(c) c.Name))
    End Sub

    <Fact>
    Public Sub FindAndExistsByNameNumberAndId()
        Dim columns = NewSavedFile().Versions(100).Tables.Find("tblCustomer").Columns
        Dim name = columns.Find("NAME")
        name.Deleted = True

        Assert.Same(name, columns.Find(2))
        Assert.Null(columns.Find(9))
        Assert.Null(columns.Find(""))
        Assert.Same(name, columns.Find(New Column With {.Id = name.Id}))
        ' Exists without an index also finds the deleted Name, in any letter case. Given an index
        ' (-1 here), it skips deleted columns and the column with that Index, so Id does not clash
        ' with itself.
        Assert.True(columns.Exists("name"))
        Assert.False(columns.Exists(""))
        Assert.False(columns.Exists("Name", -1))
        Assert.True(columns.Exists("id", -1))
        Assert.False(columns.Exists("Id", columns.Find("Id").Index))
        Assert.False(columns.Exists(2, -1))
        Assert.True(columns.Exists(1, -1))
        Assert.True(columns.ExistsCaption("ID", -1))
        Assert.False(columns.ExistsCaption("Name", -1))
    End Sub

    <Fact>
    Public Sub DataTypeAsStringShowsAndParsesTheType()
        Dim col = NewSavedFile().LastVersionWithAllTables.Tables.Find("tblCustomer").Columns.Find("Name")

        For Each typeText In {"VarChar(max)", "Decimal(18,2)", "Int", "VarChar(50)"}
            col.DataTypeAsString = typeText
            Assert.Equal(typeText, col.DataTypeAsString)
        Next
        Assert.Equal(DataType.VarChar, col.DataType)
        Assert.Equal("", col("DataTypeAsString"))
        col.DataTypeAsString = "Text(10)"
        ' An unknown type name is reported at once, without AcceptChanges, and the text ends with
        ' a line break.
        Assert.Equal("Der angegebene Datentyp ""Text"" ist ungültig!" & Environment.NewLine, col("DataTypeAsString"))
    End Sub

    <Fact>
    Public Sub DataTypeChangeSetsTheTypeDefaultsOnceEventsRun()
        Dim col = NewSavedFile().LastVersionWithAllTables.Tables.Find("tblCustomer").Columns.Find("Name")
        Dim expected = {(DataType.Image, "Image"), (DataType.Int, "Int"), (DataType.VarChar, "VarChar(50)"), (DataType.Int, "Int"), (DataType.Decimal, "Decimal(19,4)")}

        For Each item In expected
            col.DataType = item.Item1
            ' Each type change resets the size to that type's default: VarChar 50, Decimal 19,4,
            ' and none for Int and Image.
            Assert.Equal(item.Item2, col.DataTypeAsString)
        Next
        col.DataType = DataType.Image
        Assert.Equal(-1, col.Size)
        col.Size = 10
        Assert.Equal(-1, col.Size)

        DBDefinitionFile.NoRunChangedEvent = True
        Try
            ' With the shared NoRunChangedEvent flag set, switching to Int keeps Image's -1, so
            ' the type defaults are not applied.
            col.DataType = DataType.Int
            Assert.Equal(-1, col.Size)
        Finally
            DBDefinitionFile.NoRunChangedEvent = False
        End Try
    End Sub

    <Fact>
    Public Sub ValidatingMarksEveryError()
        Dim customer = NewSavedFile().Versions(100).Tables.Find("tblCustomer")
        Dim col As New Column With {.Name = "", .DataType = DataType.None, .Number = -1, .Version = 100, .PKTableId = 3}
        Assert.Equal(DataType.None, col.DataType)
        ' The column is added while its Version is still 100, which passes the version check, and
        ' only then set to 101, so AcceptChanges can report a Version error.
        customer.Columns.Add(col)
        col.Version = 101
        col.AcceptChanges()
        Assert.Equal("Es muss ein Datentyp angegeben werden!", col("DataTypeAsString"))
        ' Of the nine names, those with a non-empty error are sorted and compared with the
        ' expected six; Id, Size and DefaultValue stay clean.
        Assert.Equal({"Caption", "DataTypeAsString", "Name", "Number", "PKColumnId", "Version"},
                     {"Id", "DataTypeAsString", "Size", "Version", "Number", "Name", "Caption", "PKColumnId", "DefaultValue"}.Where(Function(c) col(c) <> "").OrderBy(Function(c) c))

        ' The twin repeats Id's number and its name in other case; the Caption clash on "ID",
        ' though only Name was set, and the Size error for a VarChar without a size are both
        ' expected.
        Dim twin As New Column With {.Name = "ID", .Number = 1, .DataType = DataType.VarChar, .Version = 100, .DefaultValue = "frei"}
        customer.Columns.Add(twin)
        twin.AcceptChanges()
        Assert.Equal("Die Nummer ""1"" wird bereits verwendet!", twin("Number"))
        Assert.Equal("Der Name ""ID"" wird bereits verwendet!", twin("Name"))
        Assert.Equal("Die Bezeichnung ""ID"" wird bereits verwendet!", twin("Caption"))
        Assert.Equal("Die grösse des Datentyps muss mind. 1 oder -1 für ""max"" sein!", twin("Size"))
        Assert.Equal("", twin("DefaultValue"))
        Assert.False(Validates(twin))

        ' Each tuple is a type, a default text and whether no error is expected: Int refuses
        ' "abc", AutoNumber refuses even "1", and Guid refuses "x". AcceptChanges runs the check
        ' again each round.
        Dim defaults = {(DataType.Int, "abc", False), (DataType.Int, "12", True), (DataType.Boolean, "1", True), (DataType.AutoNumber, "1", False), (DataType.DateTime, "2024-01-31", True), (DataType.Guid, "x", False)}
        For Each item In defaults
            twin.DataType = item.Item1
            twin.DefaultValue = item.Item2
            twin.AcceptChanges()
            Assert.Equal(item.Item3, twin("DefaultValue") = "")
        Next
        customer.Columns.Find("Id").Deleted = True
        twin.AcceptChanges()
        Assert.Equal("", twin("Name"))
    End Sub

    <Fact>
    Public Sub DisplayTextsShowNumberKeyDeletedMarkAndType()
        Dim columns = NewSavedFile().Versions(100).Tables.Find("tblCustomer").Columns
        Dim name = columns.Find("Name")
        name.Deleted = True

        ' The display text is the four-digit number, [PK] for a key, GELÖSCHT for a deleted
        ' column, the name, the caption in parentheses and the type in brackets. ToString keeps
        ' only the last three, and an empty column gives "".
        Assert.Equal("0001 [PK] Id (Id) [AutoNumber]", columns.Find("Id").CboDisplayMember)
        Assert.Equal("0002 GELÖSCHT Name (Name) [VarChar(50)]", name.CboDisplayMember)
        Assert.Equal("Id (Id) [AutoNumber]", columns.Find("Id").ToString())
        Assert.Equal("", New Column().ToString())
    End Sub

    ''' <summary>
    ''' A saved composite-key table tblPosition with columns 0 (Key), 2 (Pos_OrderId) and 5 (Pos_Nr).
    ''' </summary>
    Private Shared Function NewCompositeTable(file As DBDefinitionFile) As Table
        Dim tbl = AddTable(file.LastVersionWithAllTables, "tblPosition")
        tbl.CompositeKey = True
        tbl.AcceptChanges()
        For Each item In {(0, "Key"), (2, "Pos_OrderId"), (5, "Pos_Nr")}
            Dim col = AddColumn(tbl, item.Item2, DataType.Int)
            col.Number = item.Item1
            col.AcceptChanges()
        Next
        Return tbl
    End Function

    <Fact>
    Public Sub CompositeKeyIsKeptInColumnZerosKey()
        Dim tbl = NewCompositeTable(NewSavedFile())
        Dim key = tbl.Columns.Find(0)

        ' Marking a key column writes its number into column 0's Key. With one number only, column
        ' 0 shows an error, which is gone once there are two.
        tbl.Columns.Find(2).IsKey = True
        Assert.Equal("2", key.Key)
        Assert.Contains("muss diese die Nr. 0 haben", key("Key"))
        tbl.Columns.Find(5).IsKey = True
        Assert.Equal("2,5", key.Key)
        Assert.Equal("", key("Key"))

        key.Key = "5"
        Assert.False(tbl.Columns.Find(2).IsKey)
        Assert.True(tbl.Columns.Find(5).IsKey)
        key.Key = "2,5"
        Assert.True(tbl.Columns.Find(2).IsKey)
        key.AcceptChanges()
        Assert.Equal("", key("Key"))
        Assert.True(Validates(key))
    End Sub

    <Fact>
    Public Sub CompositeKeyErrors()
        Dim file = NewSavedFile()
        Dim tbl = NewCompositeTable(file)
        Dim key = tbl.Columns.Find(0)

        ' Column 0 may not list itself, and each bad entry is reported: 9 is no column, x no
        ' number. The errors stay on column 0, so column 2 still validates.
        key.Key = "0,2"
        Assert.Contains("Nr. 0 darf nicht Teil", key("Key"))
        key.Key = "2,9,x"
        Assert.Contains("Die Spalte Nr. 9 ist nicht vorhanden!", key("Key"))
        Assert.Contains("""x"" ist keine Zahl!", key("Key"))
        Assert.False(Validates(key))
        Assert.True(Validates(tbl.Columns.Find(2)))

        Dim customer = file.LastVersionWithAllTables.Tables.Find("tblCustomer")
        ' tblCustomer has only the numbers 1 and 2, so marking a key in composite mode reports
        ' that column 0 is missing.
        customer.CompositeKey = True
        customer.Columns.Find("Name").IsKey = True
        Assert.Contains("Nr. 0 vorhanden sein", customer.Columns.Find("Name")("IsKey"))
    End Sub

    <Fact>
    Public Sub ForeignKeyToACompositeKeyTableMapsItsKeyColumns()
        Dim file = NewSavedFile()
        Dim position = NewCompositeTable(file)
        position.Columns.Find(0).Key = "2,5"
        Dim detail = AddTable(file.LastVersionWithAllTables, "tblDetail")
        AddColumn(detail, "Id", DataType.AutoNumber, True)
        Dim orderId = AddColumn(detail, "OrderId", DataType.Int)
        Dim reference = AddColumn(detail, "PositionRef", DataType.Int)

#Disable Warning BC40000
        reference.PKTableId = position.Id
        reference.PKColumnId = position.Columns.Find(0).Id
        ' With tblPosition's key "2,5", the expected Key has two entries: OrderId's number, then
        ' ?.
        Assert.Equal(orderId.Number & ",?", reference.Key)
        Assert.Same(position, reference.PKTable)
        reference.PKTableId = 0
        Assert.Equal(0, reference.PKColumnId)
        Assert.Equal("", reference.Key)
#Enable Warning BC40000
    End Sub

End Class
