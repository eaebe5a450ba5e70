''' <summary>
''' Groups gather the file's tables by GroupId and are found by name ignoring case, with Standard as
''' the default. Each version shows the same groups bound to itself. Group and method collections
''' refuse duplicate names on Add. After AcceptChanges, each item reports an empty or duplicate name
''' through its indexer. Both types clone with Id and owner, compare with = and &lt; with Nothing
''' sorting first, and give combo display and value members.
''' </summary>
Public Class GroupMethodTests

    <Fact>
    Public Sub GroupsHoldTheirTablesSortedByName()
        Dim file = NewSavedFile()
        Dim view = file.LastVersionWithAllTables
        Dim extra As New Group With {.Name = "Auswertung"}
        file.Groups.Add(extra)
        For Each name In {"tblReport", "tblArchive"}
            ' Tables are added in reverse alphabetical order, moved to the new group and
            ' committed.
            Dim tbl = AddTable(view, name)
            tbl.GroupId = extra.Id
            tbl.AcceptChanges()
        Next

        ' A group lists its tables sorted by name, whatever order they were added in.
        Assert.Equal({"tblArchive", "tblReport"}, extra.Tables.Select(Function(t) t.Name))
        Assert.True(extra.HasTables)
        ' Standard keeps only the table that was not moved.
        Assert.Equal({"tblCustomer"}, file.Groups.Find("STANDARD").Tables.Select(Function(t) t.Name))
        Assert.Equal(file.Groups.Find("standard").Id, file.Groups.GetDefaultGroupId())
        ' A version's Groups list Standard and then Auswertung. Each group is tied to that version
        ' and holds the same tables.
        Dim versionGroups = file.Versions(100).Groups
        Assert.Equal({"Standard", "Auswertung"}, versionGroups.Select(Function(g) g.Name))
        Assert.Same(file.Versions(100), versionGroups(1).DBVersion)
        Assert.Equal({"tblArchive", "tblReport"}, versionGroups(1).Tables.Select(Function(t) t.Name))
        Assert.Null(file.Groups.Find(""))
    End Sub

    <Fact>
    Public Sub GroupsRefuseDuplicateNamesAndRemovingAGroupWithTables()
        Dim file = NewSavedFile()
        Dim standard = file.Groups.Find("Standard")
        Dim empty As New Group With {.Name = "Leer"}
        file.Groups.Add(empty)

        ' A name differing only in case is a duplicate. A group that still has tables can't be
        ' removed, but an empty one can.
        Assert.Throws(Of ArgumentException)(Sub() file.Groups.Add(New Group With {.Name = "STANDARD"}))
        Assert.Throws(Of ArgumentException)(Sub() file.Groups.Remove(standard))
        file.Groups.Remove(empty)
        Assert.Equal({"Standard"}, file.Groups.Select(Function(g) g.Name))
        Assert.False(empty.HasTables)
    End Sub

    <Fact>
    Public Sub GroupValidationCloneAndOrder()
        Dim file = NewSavedFile()
        ' An unnamed group and a later rename to a taken name are accepted. The errors show only
        ' after AcceptChanges, keyed by property name.
        Dim unnamed As New Group()
        file.Groups.Add(unnamed)
        Dim twin As New Group With {.Name = "Zweite"}
        file.Groups.Add(twin)
        twin.Name = "standard"
        file.Groups.AcceptChanges()
        Assert.Equal("Der Name darf nicht leer sein!", unnamed("Name"))
        Assert.Equal("Der Name ""standard"" wird bereits verwendet!", twin("Name"))
        ' Both groups of a duplicate pair carry the message, each quoting its own spelling.
        Assert.Equal("Der Name ""Standard"" wird bereits verwendet!", file.Groups.Find("Standard")("Name"))

        Dim standard = file.Groups(0)
        standard.Description = "Kern"
        ' The clone keeps name, description, Id and owning file, with no pending changes.
        Dim copy = CType(standard.Clone(), Group)
        Assert.Equal(("Standard", "Kern", standard.Id), (copy.Name, copy.Description, copy.Id))
        Assert.Same(file, copy.DBDefinitionFile)
        Assert.False(copy.HasChanges)
        ' The copy and twin are equal although their names differ in case.
        Assert.True(copy = twin)
        ' Nothing sorts before any group, and two Nothing references are equal.
        Assert.True(New Group With {.Name = "A"} < standard)
        Assert.True(standard > Nothing)
        Assert.Equal(-1, Group.Compare(Nothing, standard))
        Dim noGroup As Group = Nothing
        Assert.True(noGroup = noGroup)
        Assert.True(noGroup <> standard)
        ' In a combo box the group shows its Name and stands for its Id.
        Assert.Equal(("Standard", CObj(standard.Id)), (standard.CboDisplayMember, standard.CboValueMember))
    End Sub

    <Fact>
    Public Sub MethodsAreUniqueByNameInTheirVersion()
        Dim file = NewSavedFile()
        Dim methods = file.Versions(100).Methods
        Dim first As New Method With {.Name = "GetCustomers", .Version = 100, .Description = "Alle"}
        methods.Add(first)
        Dim second As New Method With {.Name = "GetOrders", .Version = 100}
        methods.Add(second)

        ' Method names are unique within a version ignoring case. Find also ignores case and
        ' returns Nothing when there is no match.
        Assert.Throws(Of ArgumentException)(Sub() methods.Add(New Method With {.Name = "GETCUSTOMERS", .Version = 100}))
        Assert.Same(first, methods.Find("getcustomers"))
        Assert.Null(methods.Find("GetNothing"))
        Assert.Equal("GetCustomers (V100)", first.ToString())
        Assert.Equal("", New Method().ToString())
        ' A rename to a taken or empty name is accepted and reported only after AcceptChanges.
        second.Name = "getCustomers"
        methods.AcceptChanges()
        Assert.Equal("Der Name ""getCustomers"" wird bereits verwendet!", second("Name"))
        second.Name = ""
        second.AcceptChanges()
        Assert.Equal("Der Name darf nicht leer sein!", second("Name"))

        ' The clone keeps name, description, version and Id, and points to the same version.
        Dim copy = CType(first.Clone(), Method)
        Assert.Equal(("GetCustomers", "Alle", 100, first.Id), (copy.Name, copy.Description, copy.Version, copy.Id))
        Assert.Same(file.Versions(100), copy.DBVersion)
        Assert.True(copy = first)
        ' Second, now nameless, sorts before first.
        Assert.True(second < first)
        Dim noMethod As Method = Nothing
        Assert.True(noMethod = noMethod)
        Assert.True(noMethod <> first)
        ' Cloning a method never added to a version throws.
        Assert.Throws(Of ArgumentException)(Function() New Method With {.Name = "Lose"}.Clone())
        ' None of the steps above leaves the shared NoRunChangedEvent flag set.
        Assert.False(DBDefinitionFile.NoRunChangedEvent)
        Assert.Equal(("GetCustomers", CObj(first.Id)), (first.CboDisplayMember, first.CboValueMember))
    End Sub

End Class
