''' <summary>
''' Checks how a relation links a PK table to an FK table through pairs of column ids, how it
''' resolves them against the file's last version, and how it appears from either table. It also
''' checks that a repeated pair set is refused and that validation errors are reported.
''' NewFileWithRelation builds the shared fixture: it adds tblOrder to the saved customer file,
''' links CustomerId and CustomerName to tblCustomer's Id and Name, and saves. Column ids in a pair
''' resolve within their own table, so id 2 is Name in tblCustomer but CustomerId in tblOrder.
''' </summary>
Public Class RelationTests

    ''' <summary>
    ''' The saved customer file with tblOrder (Id, CustomerId, CustomerName) and the relation
    ''' relCustomerToOrder over Id/CustomerId and Name/CustomerName.
    ''' </summary>
    Friend Shared Function NewFileWithRelation() As DBDefinitionFile
        Dim file = NewSavedFile()
        Dim view = file.LastVersionWithAllTables
        Dim customer = view.Tables.Find("tblCustomer")
        ' Columns get ids in the order they are added, so Id, CustomerId and CustomerName become
        ' 1, 2 and 3, which the pairs below rely on.
        Dim order = AddTable(view, "tblOrder", "Auftrag")
        AddColumn(order, "Id", DataType.AutoNumber, True)
        AddColumn(order, "CustomerId", DataType.Int)
        AddColumn(order, "CustomerName", DataType.VarChar)
        Dim rel As New Relation With {.Name = "relCustomerToOrder", .PkTableId = customer.Id, .FkTableId = order.Id}
        rel.RelationColumns.Add(New RelationColumn With {.PkColumnId = 1, .FkColumnId = 2})
        rel.RelationColumns.Add(New RelationColumn With {.PkColumnId = 2, .FkColumnId = 3})
        file.Relations.Add(rel)
        file.Save()
        Return file
    End Function

    <Fact>
    Public Sub RelationResolvesItsTablesAndColumnsFromTheLastVersion()
        Dim file = NewFileWithRelation()
        ' The lookup by name ignores case, and an unknown name gives Nothing.
        Dim rel = file.Relations("RELCUSTOMERTOORDER")
        Dim view = file.LastVersionWithAllTables

        Assert.Same(view.Tables.Find("tblCustomer"), rel.PkTable)
        Assert.Same(view.Tables.Find("tblOrder"), rel.FkTable)
        Assert.Equal("Id, Name", rel.PkColumnInfo)
        Assert.Equal("CustomerId, CustomerName", rel.FkColumnInfo)
        Assert.Equal("Id (Id), Name (Name)", rel.PkColumnInfoWithCaption)
        Assert.Equal("CustomerId (CustomerId), CustomerName (CustomerName)", rel.FkColumnInfoWithCaption)
        ' The code is the PK table id with its column ids, then the FK table id with its column
        ' ids: 1;1;2 for tblCustomer with Id and Name, then 2;2;3 for tblOrder with CustomerId and
        ' CustomerName.
        Assert.Equal("1;1;2;2;2;3", rel.GetUniqueCode())
        Assert.Same(rel, file.Relations.FindByUniqueCode("1;1;2;2;2;3"))
        Assert.Null(file.Relations.FindByUniqueCode(""))
        Assert.Null(file.Relations("relOther"))
        ' The two-argument indexer picks a pair by PK and FK column id; 2 and 2 match no pair and
        ' give Nothing.
        Dim pair = rel.RelationColumns(2, 3)
        Assert.Equal("2 - Name / 3 - CustomerName", pair.CboDisplayMember)
        Assert.Equal(pair.CboDisplayMember, pair.ToString())
        Assert.Null(rel.RelationColumns(2, 2))

        Dim archive = AddTable(view, "tblArchive")
        AddColumn(archive, "Id", DataType.AutoNumber, True)
        AddColumn(archive, "Ref", DataType.Int)
        ' After the FK table id and this pair's FK column id change, FkTable and FkColumn come
        ' from tblArchive, so they are looked up from the current ids.
        rel.FkTableId = archive.Id
        pair.FkColumnId = 2
        Assert.Same(archive, rel.FkTable)
        Assert.Equal("Ref", pair.FkColumn.Name)
        Assert.Equal("CustomerId, Ref", rel.FkColumnInfo)
    End Sub

    <Fact>
    Public Sub RelationWithoutColumnsSaysSo()
        ' With no pairs and no file, the column info is a fixed text, the code is just 3;7, no PK
        ' table is found and ToString is empty for the missing name.
        Dim rel As New Relation With {.PkTableId = 3, .FkTableId = 7}

        Assert.Equal("Keine Spalten vorhanden", rel.GetColumnInfo(True, True))
        Assert.Equal("3;7", rel.GetUniqueCode())
        Assert.Null(rel.PkTable)
        Assert.Equal("", rel.ToString())
    End Sub

    <Fact>
    Public Sub TablesFindTheirRelationsOnEitherSide()
        Dim file = NewFileWithRelation()
        Dim view = file.LastVersionWithAllTables
        Dim customer = view.Tables.Find("tblCustomer")
        Dim order = view.Tables.Find("tblOrder")
        Dim self As New Relation With {.Name = "relOrderToOrder", .PkTableId = order.Id, .FkTableId = order.Id}
        file.Relations.Add(self)

        Assert.Equal({"relCustomerToOrder", "relOrderToOrder"}, order.Relations.Select(Function(r) r.Name))
        Assert.Empty(customer.Relations)
        Assert.Equal({"relCustomerToOrder"}, customer.PkRelations.Select(Function(r) r.Name))
        Assert.Equal({"relCustomerToOrder", "relOrderToOrder", "relOrderToOrder"}, order.GetRelations(False).Select(Function(r) r.Name))
        Assert.Equal(2, order.GetRelations(True).Count)
        Assert.Equal({"relCustomerToOrder"}, customer.GetRelations(False).Select(Function(r) r.Name))
        Assert.Equal({"relOrderToOrder"}, file.Relations.RelationsByPkTableId(order.Id).Select(Function(r) r.Name))
        Assert.Empty(file.Relations.RelationsByFkTableId(customer.Id))
        Assert.Same(file.Relations, order.Relations.OriginalList)
        Assert.Null(New Table().GetRelations(False))
    End Sub

    <Fact>
    Public Sub RelationsRefuseTheSameColumnsUnderAnyName_AndValidate()
        Dim file = NewFileWithRelation()
        Dim rel = file.Relations.First()
        Dim copy = CType(rel.Clone(), Relation)
        copy.Name = "relOther"

        ' Add compares pair sets, not names: the clone under a new name has the same code and is
        ' refused, and re-adding an existing pair object is refused too.
        Assert.Throws(Of ArgumentException)(Sub() file.Relations.Add(copy))
        Assert.Throws(Of ArgumentException)(Sub() rel.RelationColumns.Add(rel.RelationColumns.First()))
        Assert.Equal(rel.GetUniqueCode(), copy.GetUniqueCode())
        Assert.Same(file, copy.DBDefinitionFile)
        ' = holds while both carry the same pairs; with its second pair removed, copy compares
        ' lower, and any relation compares higher than Nothing.
        Assert.True(copy = rel)
        copy.RelationColumns.RemoveAt(1)
        Assert.True(copy <> rel)
        Assert.True(copy < rel)
        Assert.Equal(1, Relation.Compare(rel, Nothing))

        Dim twin As New Relation With {.Name = "RELCUSTOMERTOORDER", .PkTableId = 5}
        ' A clashing name alone does not stop Add; PkTableId 5 gives this relation a different
        ' code.
        file.Relations.Add(twin)
        twin.RelationColumns.Add(New RelationColumn())
        ' Two separate pair objects with equal ids are accepted here, so the duplicate only shows
        ' up once the list is validated.
        twin.RelationColumns.Add(New RelationColumn With {.PkColumnId = 1, .FkColumnId = 1})
        twin.RelationColumns.Add(New RelationColumn With {.PkColumnId = 1, .FkColumnId = 1})
        ' Accepting the list validates each relation; the string indexer then returns the error
        ' text for a property name, or for a pair's column id.
        file.Relations.AcceptChanges()
        Assert.Equal("Der Name ""RELCUSTOMERTOORDER"" wird bereits verwendet!", twin("Name"))
        Assert.Equal("Die PK Spalten-ID darf nicht 0 sein!", twin.RelationColumns.First()("PkColumnId"))
        Assert.Equal("Die FK Spalten-ID darf nicht 0 sein!", twin.RelationColumns.First()("FkColumnId"))
        Assert.Contains("wird bereits verwendet", twin.RelationColumns.Last()("FkColumnId"))
        ' Clearing the name swaps the duplicate message for the empty-name one.
        twin.Name = ""
        twin.AcceptChanges()
        Assert.Equal("Der Name darf nicht leer sein!", twin("Name"))
    End Sub

End Class
