''' <summary>
''' Versions, their views over earlier versions, and edits written back from a view.
''' </summary>
Public Class VersionTests

    <Fact>
    Public Sub VersionsAreNumberedFrom100AndFoundByNumber()
        Dim file As New DBDefinitionFile()
        ' GetLastVersion on a new file yields version 100 and leaves the count at 1;
        ' CanRemoveObject is True until more versions are added.
        Assert.True(file.CanRemoveObject)

        Assert.Equal(100, file.GetLastVersion.Number)
        Assert.Equal(1, file.Versions.Count)
        Assert.True(file.CanRemoveObject)
        ' Numbers need not be consecutive: after 105 is added, AddNew continues from the highest
        ' number and gives 106.
        file.Versions.Add(New DBVersion With {.Number = 105})
        Dim added = file.Versions.AddNew()

        Assert.Equal(106, added.Number)
        Assert.False(file.CanRemoveObject)
        Assert.Same(added, file.Versions(106))
        Assert.Same(added, file.Versions.Find(106))
        Assert.Same(added, file.GetLastVersion)
        ' The indexer takes a version number, not a position, and gives Nothing for a missing one;
        ' adding 105 again throws.
        Assert.Null(file.Versions(101))
        Assert.Throws(Of ArgumentException)(Sub() file.Versions.Add(New DBVersion With {.Number = 105}))
    End Sub

    <Fact>
    Public Sub ValidationMarksSmallAndDuplicateNumbers()
        Dim file As New DBDefinitionFile()
        Dim first = file.GetLastVersion
        ' Numbers are changed after AddNew because Add refuses a repeated number, so only
        ' validation can report these clashes.
        Dim small = file.Versions.AddNew()
        small.Number = 99
        Dim twin = file.Versions.AddNew()
        twin.Number = 100

        file.Versions.AcceptChanges()

        Assert.Equal("Die Nummer muss mindestens dreistellig sein!", small("Number"))
        Assert.Equal("Die Nummer ""100"" wird bereits verwendet!", twin("Number"))
        ' Both versions numbered 100 are marked, the first one included.
        Assert.Equal("Die Nummer ""100"" wird bereits verwendet!", first("Number"))
        Assert.True(file.HasErrors)
        Assert.Equal("", small.ToString())
    End Sub

    ''' <summary>
    ''' Version 100: tblA (Id, Name, Old deleted), tblB, tblC deleted, methods M1 and M2. Version
    ''' 101: tblA renamed tblAlpha with Name renamed FullName and Old not deleted, M1 renamed M1b.
    ''' </summary>
    Private Shared Function NewVersionedFile() As DBDefinitionFile
        Dim file As New DBDefinitionFile()
        ' The first AddNew on this fresh file gives 100 and the second gives 101, which the
        ' lookups by number rely on.
        Dim v100 = file.Versions.AddNew()
        ' Explicit Ids tie objects across versions: Id 1 in version 101 is the later state of
        ' tblA, and column and method Ids work the same way.
        Dim tblA As New Table With {.Id = 1, .Name = "tblA", .Version = 100}
        v100.Tables.Add(tblA)
        tblA.Columns.Add(New Column With {.Id = 1, .Number = 1, .Name = "Id", .Version = 100})
        tblA.Columns.Add(New Column With {.Id = 2, .Number = 2, .Name = "Name", .Version = 100})
        tblA.Columns.Add(New Column With {.Id = 3, .Number = 3, .Name = "Old", .Version = 100, .Deleted = True})
        v100.Tables.Add(New Table With {.Id = 2, .Name = "tblB", .Version = 100})
        v100.Tables.Add(New Table With {.Id = 3, .Name = "tblC", .Version = 100, .Deleted = True})
        v100.Methods.Add(New Method With {.Id = 1, .Name = "M1", .Version = 100})
        v100.Methods.Add(New Method With {.Id = 2, .Name = "M2", .Version = 100})
        Dim v101 = file.Versions.AddNew()
        Dim tblAlpha As New Table With {.Id = 1, .Name = "tblAlpha", .Version = 101}
        v101.Tables.Add(tblAlpha)
        tblAlpha.Columns.Add(New Column With {.Id = 2, .Number = 2, .Name = "FullName", .Version = 101})
        tblAlpha.Columns.Add(New Column With {.Id = 3, .Number = 3, .Name = "Old", .Version = 101})
        v101.Methods.Add(New Method With {.Id = 1, .Name = "M1b", .Version = 101})
        Return file
    End Function

    <Fact>
    Public Sub ViewMergesEarlierVersionsIntoACopy()
        Dim file = NewVersionedFile()
        Dim v101 = file.Versions(101)

        ' The view merges version 100 into a copy of 101, matching objects by Id, with later
        ' versions overriding.
        Dim view = v101.View

        Assert.True(view.IsView)
        Assert.Equal(101, view.Number)
        ' The view is its own view, and asking v101 again returns the same cached object.
        Assert.Same(view, view.View)
        Assert.Same(view, v101.View)
        ' tblC, deleted in 100, is still in the default view.
        Assert.Equal({"tblAlpha", "tblB", "tblC"}, view.Tables.Select(Function(t) t.Name).OrderBy(Function(n) n))
        Dim alpha = view.Tables.ItemById(1)
        ' Id comes from 100, while FullName and Old come from 101.
        Assert.Equal({"Id", "FullName", "Old"}, alpha.Columns.Select(Function(c) c.Name))
        ' Old stays deleted in the view even though version 101 lists it undeleted.
        Assert.True(alpha.Columns.Find("Old").Deleted)
        Assert.Equal({"M1b", "M2"}, view.Methods.Select(Function(m) m.Name))
        ' The merge works on a copy: v101's own table keeps two columns with Old undeleted, and
        ' version 100 keeps the name tblA.
        Assert.False(v101.Tables(0).Columns.Find("Old").Deleted)
        Assert.Equal(2, v101.Tables(0).Columns.Count)
        Assert.Equal("tblA", file.Versions(100).Tables(0).Name)

        Dim loose As New DBVersion With {.Number = 102}
        ' A version outside any file throws on View; once added, its view shows the tables of 100
        ' and 101 though it holds none itself.
        Assert.Throws(Of InvalidOperationException)(Function() loose.View)
        file.Versions.Add(loose)
        Assert.Equal({"tblAlpha", "tblB", "tblC"}, loose.View.Tables.Select(Function(t) t.Name).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub ViewWithoutDeletedTablesLeavesOutTablesDeletedEarlier()
        Dim file = NewVersionedFile()

        ' View(True) drops tables deleted in an earlier version; the plain View keeps them.
        Assert.Equal({"tblAlpha", "tblB"}, file.Versions(101).View(True).Tables.Select(Function(t) t.Name).OrderBy(Function(n) n))
        Assert.Contains("tblC", file.Versions(101).View.Tables.Select(Function(t) t.Name))
    End Sub

    <Fact>
    Public Sub CachedViewIsRebuiltWhenTablesAreAddedOrRemoved()
        Dim file = NewVersionedFile()
        Dim v101 = file.Versions(101)
        Dim before = v101.View
        Dim tblD As New Table With {.Id = 4, .Name = "tblD", .Version = 101}

        v101.Tables.Add(tblD)
        Dim withD = v101.View
        v101.Tables.Remove(tblD)

        ' Adding or removing a table rebuilds the cached view: the view after adding is new and
        ' holds tblD, and after removal tblD is gone again.
        Assert.NotSame(before, withD)
        Assert.NotNull(withD.Tables.Find("tblD"))
        Assert.Null(v101.View.Tables.Find("tblD"))
    End Sub

    <Fact>
    Public Sub LastVersionWithAllTablesIsTheViewOfTheLastVersion()
        Dim file = NewVersionedFile()

        Dim last = file.LastVersionWithAllTables

        Assert.Same(file.Versions(101).View, last)
        ' 2 matches tblAlpha's undeleted columns Id and FullName; tblB and tblC have none.
        Assert.Equal(2, last.TotalColumns)
        Assert.Equal(2, file.TotalColumns)
    End Sub

    <Fact>
    Public Sub AddingAVersionAfterOpenMovesLastVersionWithAllTablesToIt()
        Dim fileName As String = Nothing
        ' NewSavedFile fills fileName through ByRef, so the file can be opened again from disk.
        NewSavedFile(fileName)
        Dim opened As New DBDefinitionFile(fileName)
        Assert.Equal(100, opened.LastVersionWithAllTables.Number)

        ' Adding a version after opening moves LastVersionWithAllTables to 101, which still shows
        ' tblCustomer from 100 through the merge.
        opened.Versions.AddNew()

        Assert.Equal(101, opened.LastVersionWithAllTables.Number)
        Assert.NotNull(opened.LastVersionWithAllTables.Tables.Find("tblCustomer"))
    End Sub

    ''' <summary>
    ''' The saved customer file with a method in version 100 and an empty version 101.
    ''' </summary>
    Private Shared Function NewFileWithSecondVersion(ByRef fileName As String) As DBDefinitionFile
        Dim file = NewSavedFile(fileName)
        ' The method is added while 100 is the last version and is stamped 100 before the empty
        ' version 101 is added and saved.
        Dim method = CType(file.LastVersionWithAllTables.Methods.AddNew(), Method)
        method.Name = "GetCustomers"
        method.Version = 100
        method.AcceptChanges()
        file.Versions.AddNew()
        file.Save()
        Return file
    End Function

    <Fact>
    Public Sub CaptionsAndDescriptionsEditedInTheViewStayInTheirOwnVersion()
        Dim fileName As String = Nothing
        Dim file = NewFileWithSecondVersion(fileName)
        Dim view = file.LastVersionWithAllTables

        ' Caption and description edits made in the view are written back to version 100, which
        ' owns the objects, so 101 stays empty after saving and reopening.
        Dim tbl = view.Tables.Find("tblCustomer")
        tbl.Caption = "Kunden"
        tbl.AcceptChanges()
        Dim col = tbl.Columns.Find("Name")
        col.Caption = "Kundenname"
        col.AcceptChanges()
        Dim method = view.Methods.Find("GetCustomers")
        method.Description = "Alle Kunden"
        method.AcceptChanges()
        file.Save()

        Dim opened As New DBDefinitionFile(fileName)
        Assert.Empty(opened.Versions(101).Tables)
        Assert.Empty(opened.Versions(101).Methods)
        Dim saved = opened.Versions(100).Tables.Find("tblCustomer")
        Assert.Equal("Kunden", saved.Caption)
        Assert.Equal("Kundenname", saved.Columns.Find("Name").Caption)
        Assert.Equal("Alle Kunden", opened.Versions(100).Methods.Find("GetCustomers").Description)
    End Sub

    <Fact>
    Public Sub RenamesDeletesAndTypeChangesInTheViewGoIntoTheLastVersion()
        Dim fileName As String = Nothing
        Dim file = NewFileWithSecondVersion(fileName)
        Dim tbl = file.LastVersionWithAllTables.Tables.Find("tblCustomer")

        Dim col = tbl.Columns.Find("Name")
        ' A type change, a delete and a rename copy the table and its changed columns into 101
        ' with Version 101, while 100 keeps VarChar(50), the undeleted Id and the old name.
        col.DataTypeAsString = "VarChar(100)"
        col.AcceptChanges()
        Dim id = tbl.Columns.Find("Id")
        id.Deleted = True
        id.AcceptChanges()
        tbl.Name = "tblClient"
        tbl.AcceptChanges()
        file.Save()

        Dim opened As New DBDefinitionFile(fileName)
        ' Both versions hold the table under the same Id.
        Dim v100 = opened.Versions(100).Tables.ItemById(tbl.Id)
        Dim v101 = opened.Versions(101).Tables.ItemById(tbl.Id)
        Assert.Equal("tblCustomer", v100.Name)
        Assert.Equal("VarChar(50)", v100.Columns.Find("Name").DataTypeAsString)
        Assert.False(v100.Columns.Find("Id").Deleted)
        Assert.Equal("tblClient", v101.Name)
        Assert.Equal(101, v101.Version)
        Assert.Equal("VarChar(100)", v101.Columns.Find("Name").DataTypeAsString)
        Assert.Equal(101, v101.Columns.Find("Name").Version)
        Assert.True(v101.Columns.Find("Id").Deleted)
        Dim merged = opened.LastVersionWithAllTables.Tables.ItemById(tbl.Id)
        ' In the reopened merged view only Name is active, because 101's deletion of Id wins.
        Assert.Equal({"Name"}, merged.ActiveColumns.Select(Function(c) c.Name))
    End Sub

    <Fact>
    Public Sub TablesAndColumnsAddedToOrRemovedFromTheViewChangeTheLastVersion()
        Dim fileName As String = Nothing
        Dim file = NewFileWithSecondVersion(fileName)
        Dim view = file.LastVersionWithAllTables

        ' Tables and columns added through the view go into version 101.
        Dim order = AddTable(view, "tblOrder", "Auftrag")
        Dim email = AddColumn(view.Tables.Find("tblCustomer"), "Email", DataType.VarChar)
        Dim fax = AddColumn(view.Tables.Find("tblCustomer"), "Fax", DataType.VarChar)
        Dim note = AddTable(view, "tblNote", "Notiz")
        file.Save()
        ' Removing after a save shows that removal from the view also takes the objects out of
        ' 101's saved lists.
        view.Tables.Remove(note)
        view.Tables.Find("tblCustomer").Columns.Remove(fax)
        file.Save()

        Dim opened As New DBDefinitionFile(fileName)
        Dim v101 = opened.Versions(101)
        Assert.Equal({"tblCustomer", "tblOrder"}, v101.Tables.Select(Function(t) t.Name).OrderBy(Function(n) n))
        Assert.Equal(101, v101.Tables.Find("tblOrder").Version)
        Assert.Equal(order.Id, v101.Tables.Find("tblOrder").Id)
        Dim customer = v101.Tables.Find("tblCustomer")
        Assert.Equal(101, customer.Version)
        ' Email gets number 3 after Id and Name, and adding it brought tblCustomer into 101, while
        ' Fax is gone.
        Assert.Equal(3, customer.Columns.Find("Email").Number)
        Assert.Null(customer.Columns.Find("Fax"))
        ' Version 100 is untouched: one table that still has two columns.
        Assert.Equal(2, opened.Versions(100).Tables.Find("tblCustomer").Columns.Count)
        Assert.Single(opened.Versions(100).Tables)
    End Sub

End Class
