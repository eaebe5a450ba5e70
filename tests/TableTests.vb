''' <summary>
''' Checks a version's table list and single tables, mostly starting from NewSavedFile, whose
''' version 100 holds tblCustomer with columns Id and Name. AddNew stamps a table with the last
''' version and the default group, while Add refuses tables of another version and repeated tables
''' or ids; lookups by name ignore case. Further tests cover active and related tables, keys,
''' display texts, the caption falling back to the name, when a change needs a new version,
''' validation messages, and equality by name. DBVersions.DisableStrongVersionCheck is shared state,
''' so the test that sets it restores it in Finally.
''' </summary>
Public Class TableTests

    <Fact>
    Public Sub AddNewStampsTheLastVersionAndCreatesTheDefaultGroup()
        Dim file As New DBDefinitionFile()
        ' After SaveAs, version 100 exists, so AddNew adds 101.
        file.SaveAs(Path.Combine(NewFolder(), "Test.dbdf"))
        file.Versions.AddNew()

        ' A table added to version 100's list still gets Version 101, the last version, and the
        ' first table creates the Standard group.
        Dim tbl = CType(file.Versions(100).Tables.AddNew(), Table)

        Assert.Equal(101, tbl.Version)
        Dim grp = Assert.Single(file.Groups)
        Assert.Equal("Standard", grp.Name)
        Assert.Same(grp, tbl.Group)
        ' A second table reuses that group instead of adding another.
        Assert.Equal(grp.Id, CType(file.Versions(101).Tables.AddNew(), Table).GroupId)
        Assert.Single(file.Groups)
    End Sub

    <Fact>
    Public Sub AddRefusesOtherVersionsAndDuplicates()
        Dim file = NewSavedFile()
        Dim tables = file.Versions(100).Tables
        Dim customer = tables.Find("tblCustomer")

        ' Version 99 is older than the list's version 100 and is refused.
        Assert.Throws(Of InvalidOperationException)(Sub() tables.Add(New Table With {.Name = "tblOld", .Version = 99}))
        ' With the strong check off, an older version is allowed but the newer 101 is still
        ' refused; Finally restores the shared switch even if an assert fails.
        DBVersions.DisableStrongVersionCheck = True
        Try
            tables.Add(New Table With {.Name = "tblOld", .Version = 99})
            Assert.Throws(Of InvalidOperationException)(Sub() tables.Add(New Table With {.Name = "tblNew", .Version = 101}))
        Finally
            DBVersions.DisableStrongVersionCheck = False
        End Try
        ' The same instance, and a new table carrying an existing Id, both throw, so only
        ' tblCustomer and tblOld remain.
        Assert.Throws(Of ArgumentException)(Sub() tables.Add(customer))
        Assert.Throws(Of ArgumentException)(Sub() tables.Add(New Table With {.Id = customer.Id, .Name = "tblOther", .Version = 100}))
        Assert.Equal({"tblCustomer", "tblOld"}, tables.Select(Function(t) t.Name))
    End Sub

    <Fact>
    Public Sub FindAndExistsIgnoreCase_AndIdsOfZeroOrLessNeverExist()
        Dim tables = NewSavedFile().Versions(100).Tables
        Dim customer = tables.Find("tblCustomer")

        Assert.Same(customer, tables.Find("TBLCUSTOMER"))
        Assert.Null(tables.Find(""))
        Assert.Null(tables.Find("tblOrder"))
        Assert.True(tables.Exists("tblcustomer"))
        Assert.False(tables.Exists("tblOrder"))
        Assert.True(tables.Exists(customer.Id))
        Assert.False(tables.Exists(customer.Id + 1))
        ' Id 0 never counts as existing, even though customer now holds it.
        customer.Id = 0
        Assert.False(tables.Exists(0))
    End Sub

    <Fact>
    Public Sub ActiveTablesLeaveOutDeletedOnesSortedByName_WithRelsOnlyReferencedOnes()
        Dim file = NewSavedFile()
        Dim view = file.LastVersionWithAllTables
        Dim order = AddTable(view, "tblOrder")
        Dim archive = AddTable(view, "tblArchive")
        ' A deleted table drops out of ActiveTables, which is sorted by name.
        archive.Deleted = True
        archive.AcceptChanges()
        Dim customer = view.Tables.Find("tblCustomer")
        file.Relations.Add(New Relation With {.Name = "relCustomerToOrder", .PkTableId = customer.Id, .FkTableId = order.Id})

        Assert.Equal({"tblCustomer", "tblOrder"}, view.ActiveTables.Select(Function(t) t.Name))
        ' ActiveTablesWithRels keeps tables that a relation uses as PK table, so tblCustomer stays
        ' and tblOrder goes; HasRelations looks at the FK side and gives the reverse.
        Assert.Equal({"tblCustomer"}, view.ActiveTablesWithRels.Select(Function(t) t.Name))
        Assert.True(order.HasRelations)
        Assert.False(customer.HasRelations)
        Assert.Same(order, file.Relations.First().FkTable)
    End Sub

    <Fact>
    Public Sub KeysFollowTheActiveColumns()
        Dim customer = NewSavedFile().LastVersionWithAllTables.Tables.Find("tblCustomer")

        Assert.Equal({"Id"}, customer.PkColumns.Select(Function(c) c.Name))
        Assert.True(customer.HasPrimaryKey)
        Assert.False(customer.HasUniqueKey)
        customer.Columns.Find("Name").IsUniqueKey = True
        Assert.True(customer.HasUniqueKey)
        ' Only active columns count, so deleting Id leaves no primary key.
        customer.Columns.Find("Id").Deleted = True
        Assert.False(customer.HasPrimaryKey)
    End Sub

    <Fact>
    Public Sub TableInfoShowsNameCaptionVersionAndTheDeletedMark()
        Dim tbl As New Table With {.Name = "tblCustomer", .Caption = "Kunde", .Version = 100}

        Assert.Equal("tblCustomer (Kunde)", tbl.ToString())
        ' GetTableInfo(True) appends V and the version; with no name and caption, only that part
        ' remains.
        Assert.Equal("tblCustomer (Kunde) V100", tbl.GetTableInfo(True))
        tbl.Deleted = True
        Assert.Equal("GELÖSCHT tblCustomer (Kunde)", tbl.CboDisplayMember)
        Assert.Equal("V100", New Table With {.Version = 100}.GetTableInfo(True))
    End Sub

    <Fact>
    Public Sub CaptionFollowsTheNameWhileItIsBlank()
        Dim tbl As New Table With {.Name = "tblCustomer"}
        Assert.Equal("tblCustomer", tbl.Caption)
        ' Caption follows Name while blank, even after setting it to an empty string; once set, a
        ' rename leaves it alone, and columns behave the same.
        tbl.Caption = ""
        tbl.Name = "tblClient"
        Assert.Equal("tblClient", tbl.Caption)
        tbl.Caption = "Kunde"
        tbl.Name = "tblCustomer"
        Assert.Equal("Kunde", tbl.Caption)

        Dim col As New Column With {.Name = "Id"}
        Assert.Equal("Id", col.Caption)
        col.Caption = "Nummer"
        col.Name = "Nr"
        Assert.Equal("Nummer", col.Caption)
    End Sub

    <Fact>
    Public Sub OnlyARenameOrADeleteRequiresANewVersion()
        Dim tbl As New Table With {.Name = "tblCustomer", .Caption = "Kunde"}

        ' Name is compared ignoring case, and caption and version do not count; a different name
        ' or the deleted flag does.
        Assert.False(tbl.IsNewVersionRequired(New Table With {.Name = "TBLCUSTOMER", .Caption = "Kunden", .Version = 105}))
        Assert.True(tbl.IsNewVersionRequired(New Table With {.Name = "tblClient"}))
        Assert.True(tbl.IsNewVersionRequired(New Table With {.Name = "tblCustomer", .Deleted = True}))
        Assert.Throws(Of ArgumentNullException)(Sub() tbl.IsNewVersionRequired(Nothing))
    End Sub

    <Fact>
    Public Sub ValidatingMarksEveryError()
        Dim loose As New Table With {.Version = 100}
        loose.AcceptChanges()
        ' A table with only a version fails on Caption, Group, Id and Name, but not on Version;
        ' the indexer returns an empty string for a property without error.
        Assert.Equal({"Caption", "Group", "Id", "Name"}, {"Id", "Version", "Name", "Caption", "Group"}.Where(Function(c) loose(c) <> "").OrderBy(Function(c) c))

        Dim file = NewSavedFile()
        Dim tables = file.Versions(100).Tables
        Dim customer = tables.Find("tblCustomer")
        Dim twin As New Table With {.Name = "TBLCUSTOMER", .Caption = "Kunde", .Version = 100}
        tables.Add(twin)
        ' Id and Version are changed only after Add, because Add would refuse a repeated Id or
        ' another version.
        twin.Id = customer.Id
        twin.Version = 101
        twin.AcceptChanges()
        ' The Id message quotes the id number itself.
        Assert.Equal("Die """ & customer.Id & """ wird bereits verwendet!", twin("Id"))
        Assert.NotEqual("", twin("Version"))
        Assert.Equal("Der Name ""TBLCUSTOMER"" wird bereits verwendet!", twin("Name"))
        Assert.Equal("Die Bezeichnung ""Kunde"" wird bereits verwendet!", twin("Caption"))
        Assert.Equal("", twin("Group"))

        Dim fresh = NewSavedFile().Versions(100).Tables.Find("tblCustomer")
        Assert.True(Validates(fresh))
        ' Setting CompositeKey on tblCustomer, whose only key column is Id, makes Validating fail.
        fresh.CompositeKey = True
        Assert.False(Validates(fresh))
        Assert.NotEqual("", fresh("CompositeKey"))

        ' Once tblCustomer is deleted its name and caption are free again, so revalidating clears
        ' the twin's two errors.
        customer.Deleted = True
        twin.AcceptChanges()
        Assert.Equal("", twin("Name"))
        Assert.Equal("", twin("Caption"))
    End Sub

    <Fact>
    Public Sub EqualityAndOrderFollowTheNameIgnoringCase()
        Dim a As New Table With {.Name = "tblA"}
        Dim b As New Table With {.Name = "tblB"}
        Dim nothingTable As Table = Nothing

        ' Equality goes by Name ignoring case, so a different Id does not matter.
        Assert.True(a = New Table With {.Name = "TBLA", .Id = 7})
        Assert.True(a <> b)
        Assert.True(a < b)
        Assert.True(b > a)
        Assert.Equal(0, Table.Compare(a, New Table With {.Name = "tbla"}))
        ' Nothing sorts before any table and equals itself, but is neither less nor greater than
        ' itself.
        Assert.Equal(-1, Table.Compare(Nothing, a))
        Assert.Equal(1, a.CompareTo(Nothing))
        Assert.True(nothingTable = nothingTable)
        Assert.True(nothingTable <> a)
        Assert.True(nothingTable < a)
        Assert.True(a > nothingTable)
        Assert.False(nothingTable < nothingTable)
        Assert.False(nothingTable > nothingTable)
        ' Equals also needs the same type, so a Column with the same name is not equal.
        Assert.False(a.Equals(New Column With {.Name = "tblA"}))
    End Sub

End Class
