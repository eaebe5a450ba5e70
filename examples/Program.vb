''' <summary>
''' Builds a small definition file, adds a second version, opens the saved file and prints what
''' the library computed from it.
''' </summary>
Module Program

    Sub Main(args As String())
        ' Without an argument each run writes into a new, empty folder under the temp path, named
        ' by a GUID in "N" format (32 hex digits).
        Dim folder = If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")))
        Directory.CreateDirectory(folder)
        Dim fileName = Path.Combine(folder, "Example.dbdf")

        ' 1. A new file is saved once, then edited through the view of its last version.
        Dim file As New DBDefinitionFile()
        ' The later Save calls take no name, and the file reopened at the end is read from this
        ' fileName.
        file.SaveAs(fileName)
        Dim view = file.LastVersionWithAllTables
        Dim customer = AddTable(view, "tblCustomer", "Kunde", "Die Kunden")
        ' Id and CustomerId are kept because the relation below refers to them by Id.
        Dim customerId = AddColumn(customer, "Id", "AutoNumber", True)
        AddColumn(customer, "Name", "VarChar(80)", False)
        Dim order = AddTable(view, "tblOrder", "Auftrag", "Die Aufträge der Kunden")
        AddColumn(order, "Id", "AutoNumber", True)
        Dim orderCustomerId = AddColumn(order, "CustomerId", "Int", False)

        ' A relation names its tables and columns by Id and is held by the file, not by the
        ' version view.
        Dim relation As New Relation With {.Name = "relCustomerToOrder", .PkTableId = customer.Id, .FkTableId = order.Id}
        relation.RelationColumns.Add(New RelationColumn With {.PkColumnId = customerId.Id, .FkColumnId = orderCustomerId.Id})
        file.Relations.Add(relation)

        ' AddNew returns the base item type, hence the cast; Version is the number of the version
        ' being edited, 100 here.
        Dim method = CType(view.Methods.AddNew(), Method)
        method.Name = "GetCustomerOrders"
        method.Description = "Liefert die Aufträge eines Kunden"
        method.Version = view.Number
        method.AcceptChanges()
        file.AcceptChanges()
        file.Save()

        ' 2. Version 101: a column is renamed and one is added through the new last version's view.
        file.Versions.AddNew()
        ' The view is read again: the old one belongs to version 100, while the rename and the new
        ' column go into the version just added.
        view = file.LastVersionWithAllTables
        Dim nameColumn = view.Tables.Find("tblCustomer").Columns.Find("Name")
        nameColumn.Name = "CustomerName"
        nameColumn.AcceptChanges()
        AddColumn(view.Tables.Find("tblCustomer"), "Email", "VarChar(120)", False)
        file.AcceptChanges()
        file.Save()

        ' 3. The saved file, opened again.
        Dim opened As New DBDefinitionFile(fileName)
        Console.WriteLine("File: " & opened.FileName)
        For Each version As DBVersion In opened.Versions
            Console.WriteLine("Version " & version.Number & ": " & version.Tables.Count & " table(s)")
        Next
        For Each tbl In opened.LastVersionWithAllTables.ActiveTables
            Console.WriteLine("Table " & tbl.ToString())
            For Each col In tbl.ActiveColumns
                Console.WriteLine("  " & col.CboDisplayMember)
            Next
        Next
        For Each rel As Relation In opened.Relations
            Console.WriteLine("Relation " & rel.Name & ": " & rel.PkColumnInfo & " -> " & rel.FkColumnInfo)
        Next
        For Each hit In opened.LastVersionWithAllTables.Search("Cust")
            Console.WriteLine("Found " & hit.ObjectType.ToString() & "." & hit.PropertyName & ": " & hit.Object.ToString())
        Next
    End Sub

    ''' <summary>
    ''' Creates a table in the given version view, fills its texts and accepts it before any columns
    ''' are added.
    ''' </summary>
    Private Function AddTable(view As DBVersion, name As String, caption As String, description As String) As Table
        Dim tbl = CType(view.Tables.AddNew(), Table)
        tbl.Name = name
        tbl.Caption = caption
        tbl.Description = description
        tbl.AcceptChanges()
        Return tbl
    End Function

    ''' <summary>
    ''' The type is given as text, with the size in parentheses where the type has one, as in
    ''' VarChar(80).
    ''' </summary>
    Private Function AddColumn(tbl As Table, name As String, dataType As String, isKey As Boolean) As Column
        Dim col = CType(tbl.Columns.AddNew(), Column)
        col.Name = name
        col.DataTypeAsString = dataType
        col.IsKey = isKey
        col.AcceptChanges()
        Return col
    End Function

End Module
