''' <summary>
''' The Friend helpers that schema compilers call through InternalsVisibleTo.
''' </summary>
Public Class CompilerHelperTests

    ''' <summary>
    ''' FindByPartialName ignores case. "NAME" matches the whole name "Name". "order_nr" matches the
    ''' part of "Pos_Order_Nr" after its first underscore.
    ''' </summary>
    <Fact>
    Public Sub FindByPartialNameMatchesTheNameAfterTheFirstUnderscore()
        Dim columns = NewSavedFile().Versions(100).Tables(0).Columns
        columns.Add(New Column With {.Name = "Pos_Order_Nr", .Version = 100})

        Assert.Equal("Name", columns.FindByPartialName("NAME").Name)
        Assert.Equal("Pos_Order_Nr", columns.FindByPartialName("order_nr").Name)
        ' Only the text after the first underscore is compared, so "Nr" is just the last segment
        ' and finds nothing.
        Assert.Null(columns.FindByPartialName("Nr"))
    End Sub

    <Fact>
    Public Sub NewVersionIsRequiredForStructuralDifferencesOnly()
        Dim original As New Column With {.Name = "Amount", .DataType = DataType.Decimal, .Size = 18, .Scale = 2, .Key = "1,2"}
        ' Each call builds a fresh twin of original and applies one edit to it, so no edit carries
        ' over from one assert to the next.
        Dim changed = Function(change As Action(Of Column))
                          Dim other As New Column With {.Name = "Amount", .DataType = DataType.Decimal, .Size = 18, .Scale = 2, .Key = "1,2"}
                          change(other)
                          Return original.IsNewVersionRequired(other)
                      End Function

        ' A caption, a name that differs only in case and a Key with the same text don't change
        ' the structure.
        Assert.False(changed(Sub(c) c.Caption = "Betrag"))
        Assert.False(changed(Sub(c) c.Name = "AMOUNT"))
        Assert.False(changed(Sub(c) c.Key = "1,2"))
        ' A shorter Key list, a new Number, a real rename, or a change of type, size, scale,
        ' nullability or Deleted each require a new version.
        Assert.True(changed(Sub(c) c.Key = "1"))
        Assert.True(changed(Sub(c) c.Number = 4))
        Assert.True(changed(Sub(c) c.Name = "Total"))
        Assert.True(changed(Sub(c) c.DataType = DataType.Double))
        Assert.True(changed(Sub(c) c.Size = 19))
        Assert.True(changed(Sub(c) c.Scale = 3))
        Assert.True(changed(Sub(c) c.AllowNull = True))
        Assert.True(changed(Sub(c) c.Deleted = True))
        Dim int As New Column With {.DataType = DataType.Int, .Size = 4}
        ' For Int, size plays no part: 4 against 8 gives False. Columns whose type is left unset
        ' still differ by size, 50 against 80.
        Assert.False(int.IsNewVersionRequired(New Column With {.DataType = DataType.Int, .Size = 8}))
        Assert.True(New Column With {.Size = 50}.IsNewVersionRequired(New Column With {.Size = 80}))
        Assert.Throws(Of ArgumentNullException)(Function() original.IsNewVersionRequired(Nothing))
    End Sub

    ''' <summary>
    ''' Sets only the fields that GetDefaultValueWhenRequired is checked against here.
    ''' </summary>
    Private Shared Function NewColumn(type As DataType, value As String, Optional allowNull As Boolean = False, Optional isKey As Boolean = False) As Column
        Return New Column With {.DataType = type, .DefaultValue = value, .AllowNull = allowNull, .IsKey = isKey}
    End Function

    <Fact>
    Public Sub DefaultValueWhenRequired()
        Dim withExpression = NewColumn(DataType.Int, "5")
        withExpression.DefaultValueExpression = "NEXT VALUE FOR s"
        Dim id = Guid.NewGuid()

        ' A DefaultValueExpression wins over DefaultValue and is returned unquoted.
        Assert.Equal("NEXT VALUE FOR s", withExpression.GetDefaultValueWhenRequired())
        ' The literal follows the type. Numbers stay bare and text is quoted. Dates become quoted
        ' "yyyy-MM-dd HH:mm:ss", so "2024-01-31" gives "'2024-01-31 00:00:00'". Booleans become 1
        ' or 0, and Guids are quoted.
        Assert.Equal("12", NewColumn(DataType.Int, "12").GetDefaultValueWhenRequired())
        Assert.Equal("'abc'", NewColumn(DataType.VarChar, "abc").GetDefaultValueWhenRequired())
        Assert.Equal("'2024-01-31 00:00:00'", NewColumn(DataType.SmallDateTime, "2024-01-31").GetDefaultValueWhenRequired())
        Assert.Equal("1", NewColumn(DataType.Boolean, "true").GetDefaultValueWhenRequired())
        Assert.Equal("0", NewColumn(DataType.Boolean, "0").GetDefaultValueWhenRequired())
        Assert.Equal("'" & id.ToString() & "'", NewColumn(DataType.Guid, id.ToString()).GetDefaultValueWhenRequired())
        ' An unparsable or empty value falls back to the type default: "0" for Int and Decimal,
        ' 1900-01-01 for DateTime. Guid has none, so it yields an empty string.
        Assert.Equal("0", NewColumn(DataType.Int, "abc").GetDefaultValueWhenRequired())
        Assert.Equal("0", NewColumn(DataType.Decimal, "").GetDefaultValueWhenRequired())
        Assert.Equal("'1900-01-01 00:00:00'", NewColumn(DataType.DateTime, "").GetDefaultValueWhenRequired())
        Assert.Equal("", NewColumn(DataType.Guid, "").GetDefaultValueWhenRequired())
        ' A nullable or key column needs no fallback, so an empty value stays empty. A key column
        ' with a value still gets that value.
        Assert.Equal("", NewColumn(DataType.Int, "", allowNull:=True).GetDefaultValueWhenRequired())
        Assert.Equal("", NewColumn(DataType.Int, "", isKey:=True).GetDefaultValueWhenRequired())
        Assert.Equal("7", NewColumn(DataType.Int, "7", isKey:=True).GetDefaultValueWhenRequired())
        ' Single quotes are doubled, as in an SQL string literal.
        Assert.Equal("'O''Brien'", NewColumn(DataType.VarChar, "O'Brien").GetDefaultValueWhenRequired())
        ' Under de-DE, "1,5" is read as one and a half and is written with a dot. Finally restores
        ' the culture so later tests on this thread keep theirs.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("1.5", NewColumn(DataType.Decimal, "1,5").GetDefaultValueWhenRequired())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub ForeignKeyColumnsAreTheFkColumnsOfTheTablesRelations()
        Dim file = RelationTests.NewFileWithRelation()
        Dim view = file.LastVersionWithAllTables
        Dim order = view.Tables.Find("tblOrder")

        ' The FK-side columns of the relation count as foreign keys. Order's own Id and the
        ' PK-side customer Id don't.
        Assert.True(order.Columns.Find("CustomerId").IsForeignKey())
        Assert.True(order.Columns.Find("CustomerName").IsForeignKey())
        Assert.False(order.Columns.Find("Id").IsForeignKey())
        Assert.False(view.Tables.Find("tblCustomer").Columns.Find("Id").IsForeignKey())
    End Sub

    <Fact>
    Public Sub UpdateRelationIdsRenumbersAndNamesTheRelations()
        Dim file = RelationTests.NewFileWithRelation()
        Dim view = file.LastVersionWithAllTables
        Dim customer = view.Tables.Find("tblCustomer")
        Dim order = view.Tables.Find("tblOrder")
        ' Adds a second Customer-to-Order link through InvoiceCustomerId and a new table linked
        ' from order. Both relations go in at the front, so the list reads invoice, toItem, then
        ' the existing relation.
        Dim invoiceCustomer = AddColumn(order, "InvoiceCustomerId", DataType.Int)
        Dim item = AddTable(view, "tblAS_Order_Item")
        Dim itemOrder = AddColumn(item, "OrderId", DataType.Int)
        Dim toItem As New Relation With {.Name = "x", .PkTableId = order.Id, .FkTableId = item.Id}
        toItem.RelationColumns.Add(New RelationColumn With {.PkColumnId = 1, .FkColumnId = itemOrder.Id})
        file.Relations.Insert(0, toItem)
        Dim invoice As New Relation With {.Name = "y", .PkTableId = customer.Id, .FkTableId = order.Id}
        invoice.RelationColumns.Add(New RelationColumn With {.PkColumnId = 1, .FkColumnId = invoiceCustomer.Id})
        file.Relations.Insert(0, invoice)

        file.Relations.UpdateRelationIds()

        ' List order is kept. The existing relation ends with Id 1, and the new ones get 2 and 3
        ' in list order. Names are rebuilt as rel, PK entity, "To", FK entity. The new
        ' Customer-to-Order relation also carries its first FK column name.
        Assert.Equal({"2 relCustomerToOrder_InvoiceCustomerId", "3 relOrderToOrderItem", "1 relCustomerToOrder"}, file.Relations.Select(Function(r) r.Id & " " & r.Name))
        Assert.Equal("CustomerId", file.Relations.Last().GetFirstFkColName())
        ' When FkColumnId is left at 0, the name comes back empty instead of throwing.
        Dim unset As New Relation With {.PkTableId = customer.Id, .FkTableId = order.Id}
        unset.RelationColumns.Add(New RelationColumn With {.PkColumnId = 1})
        Assert.Equal("", unset.GetFirstFkColName())
        ' The table prefix is dropped: "tblm_Report" gives "Report".
        Assert.Equal("Customer", customer.CreateEntityClassName())
        Assert.Equal("Report", New Table With {.Name = "tblm_Report"}.CreateEntityClassName())

        ' One pair with PkColumnId 0 makes the whole renumbering throw.
        file.Relations.Last().RelationColumns.Add(New RelationColumn With {.FkColumnId = invoiceCustomer.Id})
        Dim failure = Assert.Throws(Of InvalidOperationException)(Sub() file.Relations.UpdateRelationIds())
        Assert.Contains("Die PK Spalten-ID darf nicht 0 sein!", failure.Message)
    End Sub

    <Fact>
    Public Sub AllTableNamesOfAllVersionsOnceEach()
        Dim file = NewSavedFile()
        AddTable(file.LastVersionWithAllTables, "tblOrder")
        file.Versions.AddNew()
        Dim customer = file.LastVersionWithAllTables.Tables.Find("tblCustomer")
        customer.Name = "tblClient"
        customer.AcceptChanges()
        Dim order = file.LastVersionWithAllTables.Tables.Find("tblOrder")
        order.Caption = "Auftrag"
        order.AcceptChanges()
        file.Save()

        ' Names are gathered over all versions, once each and sorted. The rename adds both names,
        ' while tblOrder, present in both versions, appears once.
        Assert.Equal({"tblClient", "tblCustomer", "tblOrder"}, file.GetAllTableNames())
    End Sub

    <Fact>
    Public Sub PreviousVersionOfATableComesFromTheVersionBeforeItsOwn()
        Dim file = NewSavedFile()
        Dim onlyVersion = file.LastVersionWithAllTables.Tables.Find("tblCustomer")
        ' With one version there is nothing earlier, so the table itself comes back.
        Assert.Same(onlyVersion, onlyVersion.GetPreviousVersionOfTable())
        file.Versions.AddNew()
        Dim view = file.LastVersionWithAllTables
        Dim customer = view.Tables.Find("tblCustomer")
        customer.Name = "tblClient"
        customer.AcceptChanges()
        Dim order = AddTable(view, "tblOrder")

        ' The renamed table is still found in version 100 even though its name there is different.
        Dim previous = customer.GetPreviousVersionOfTable()

        Assert.Equal("tblCustomer", previous.Name)
        Assert.Same(file.Versions(100).View, previous.DBVersion)
        ' A table new in the latest version returns itself. A table outside any file returns
        ' Nothing.
        Assert.Same(order, order.GetPreviousVersionOfTable())
        Assert.Null(New Table().GetPreviousVersionOfTable())
        ' Exists matches by Id, so 0 and an unused Id are absent.
        Assert.True(view.ActiveTables.Exists(order.Id))
        Assert.False(view.ActiveTables.Exists(0))
        Assert.False(view.ActiveTables.Exists(order.Id + 1))
    End Sub

End Class
