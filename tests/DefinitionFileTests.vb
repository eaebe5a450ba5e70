Imports System.Xml.Linq

''' <summary>
''' Saving and opening definition files, their change tracking and cloning.
''' </summary>
Public Class DefinitionFileTests

    ''' <summary>
    ''' Two groups, two versions, tables added in Id order opposite to their names, columns of
    ''' several types with keys and defaults, a table and a column not released, a method and a
    ''' relation with two pairs; version 101 renames a table and deletes a column.
    ''' </summary>
    Friend Shared Function NewRichFile(fileName As String) As DBDefinitionFile
        ' SaveAs runs first so the file has a name, because the final Save throws on a file
        ' without one.
        Dim file As New DBDefinitionFile()
        file.SaveAs(fileName)
        Dim view = file.LastVersionWithAllTables
        ' tblOrder is added before tblCustomer, so it gets Id 1, which the ItemById and XML order
        ' checks rely on.
        Dim order = AddTable(view, "tblOrder", "Auftrag")
        file.Groups.Add(New Group With {.Name = "Auswertung", .Description = "Berichte"})
        AddColumn(order, "Id", DataType.AutoNumber, True)
        Dim orderCustomerId = AddColumn(order, "CustomerId", DataType.Int)
        Dim orderCustomerName = AddColumn(order, "CustomerName", DataType.VarChar)
        Dim customer = AddTable(view, "tblCustomer", "Kunde")
        customer.Description = "Die Kunden"
        ' The customer table joins the new group and stays unreleased. AcceptChanges commits these
        ' edits.
        customer.GroupId = file.Groups.Find("Auswertung").Id
        customer.IsReleased = False
        customer.AcceptChanges()
        Dim customerId = AddColumn(customer, "Id", DataType.AutoNumber, True)
        Dim customerName = AddColumn(customer, "Name", DataType.VarChar)
        ' Setting DataTypeAsString changes the size of an existing column. It round-trips as
        ' "VarChar(80)".
        customerName.DataTypeAsString = "VarChar(80)"
        customerName.IsUniqueKey = True
        customerName.AcceptChanges()
        Dim amount = AddColumn(customer, "Amount", DataType.Decimal)
        amount.DataTypeAsString = "Decimal(18,2)"
        amount.DefaultValue = "0"
        amount.AllowNull = True
        ' Amount is the only unreleased column: the False in the IsReleased check after reopening.
        amount.IsReleased = False
        amount.AcceptChanges()
        Dim created = AddColumn(customer, "Created", DataType.DateTime)
        created.DefaultValueExpression = "GETDATE()"
        created.AcceptChanges()
        ' Old stays undeleted in version 100 and is deleted only in version 101.
        AddColumn(customer, "Old", DataType.Boolean)
        ' AddNew returns an object that must be cast to Method.
        Dim method = CType(view.Methods.AddNew(), Method)
        method.Name = "GetOrders"
        method.Description = "Aufträge lesen"
        method.Version = 100
        method.AcceptChanges()
        Dim rel As New Relation With {.Name = "relCustomerToOrder", .PkTableId = customer.Id, .FkTableId = order.Id, .DependencyDataAction = DependencyUpdateAction.None}
        rel.RelationColumns.Add(New RelationColumn With {.PkColumnId = customerId.Id, .FkColumnId = orderCustomerId.Id})
        rel.RelationColumns.Add(New RelationColumn With {.PkColumnId = customerName.Id, .FkColumnId = orderCustomerName.Id})
        file.Relations.Add(rel)
        ' Version 101 receives the tables of version 100, so the rename and deletion below touch
        ' only 101.
        file.Versions.AddNew()
        Dim renamed = file.LastVersionWithAllTables.Tables.Find("tblOrder")
        renamed.Name = "tblOrders"
        renamed.AcceptChanges()
        Dim old = file.LastVersionWithAllTables.Tables.Find("tblCustomer").Columns.Find("Old")
        old.Deleted = True
        old.AcceptChanges()
        file.Save()
        Return file
    End Function

    ''' <summary>
    ''' Removes every occurrence of the folder path, so files saved in different folders can be
    ''' compared as text.
    ''' </summary>
    Private Shared Function XmlWithout(fileName As String, folder As String) As String
        Return IO.File.ReadAllText(fileName).Replace(folder, "")
    End Function

    <Fact>
    Public Sub RichFileSurvivesSaveAsAndOpenWithEveryValueAndId()
        Dim folder = NewFolder()
        Dim fileName = Path.Combine(folder, "Rich.dbdf")
        NewRichFile(fileName)

        Dim opened As New DBDefinitionFile(fileName)
        Dim otherFolder = NewFolder()
        ' Re-saving elsewhere must reproduce the XML apart from the folder, so nothing is lost or
        ' renumbered on the way.
        opened.SaveAs(Path.Combine(otherFolder, "Rich.dbdf"))

        Assert.Equal(XmlWithout(fileName, folder), XmlWithout(Path.Combine(otherFolder, "Rich.dbdf"), otherFolder))
        Dim customer = opened.Versions(100).Tables.Find("tblCustomer")
        Assert.Equal("Die Kunden", customer.Description)
        Assert.Equal("Auswertung", customer.Group.Name)
        Assert.Equal({"AutoNumber", "VarChar(80)", "Decimal(18,2)", "DateTime", "Boolean"}, customer.Columns.Select(Function(c) c.DataTypeAsString))
        ' Column Ids follow the order in which the columns were added.
        Assert.Equal({1, 2, 3, 4, 5}, customer.Columns.Select(Function(c) c.Id))
        Assert.False(customer.Columns.Find("Old").Deleted)
        Assert.True(opened.Versions(101).Tables.Find("tblCustomer").Columns.Find("Old").Deleted)
        Assert.True(customer.Columns.Find("Name").IsUniqueKey)
        Assert.Equal("0", customer.Columns.Find("Amount").DefaultValue)
        Assert.False(customer.IsReleased)
        Assert.Equal({True, True, False, True, True}, customer.Columns.Select(Function(c) c.IsReleased))
        Assert.Equal("GETDATE()", customer.Columns.Find("Created").DefaultValueExpression)
        ' Id 1 names tblOrders in 101 and tblOrder in 100. The Id stays with the table while its
        ' name changes.
        Assert.Equal("tblOrders", opened.Versions(101).Tables.ItemById(1).Name)
        Assert.Equal("tblOrder", opened.Versions(100).Tables.ItemById(1).Name)
        ' A method shows as its name with the version.
        Assert.Equal("GetOrders (V100)", Assert.Single(opened.Versions(100).Methods).ToString())
        Dim rel = Assert.Single(opened.Relations)
        ' The expected code fixes the table and column ids of both pairs after the round trip.
        Assert.Equal("2;1;2;1;2;3", rel.GetUniqueCode())
        Assert.Equal(DependencyUpdateAction.None, rel.DependencyDataAction)
    End Sub

    <Fact>
    Public Sub SavedXmlIsInIdOrderWhileTheOpenedFileIsSortedByName()
        Dim fileName = Path.Combine(NewFolder(), "Rich.dbdf")
        NewRichFile(fileName)

        Dim xml = XDocument.Load(fileName)
        ' The written XML lists groups, versions and tables by ascending Id or number.
        Assert.Equal({"1", "2"}, xml.Descendants("Group").Select(Function(e) e.Attribute("Id").Value))
        Assert.Equal({"100", "101"}, xml.Descendants("DBVersion").Select(Function(e) e.Attribute("Number").Value))
        Assert.Equal({"1", "2"}, xml.Descendants("DBVersion").First().Descendants("Table").Select(Function(e) e.Attribute("Id").Value))

        Dim opened As New DBDefinitionFile(fileName)
        ' Once the file is opened, groups come Auswertung before Standard and versions 101 before
        ' 100.
        Assert.Equal({"Auswertung", "Standard"}, opened.Groups.Select(Function(g) g.Name))
        Assert.Equal({101, 100}, opened.Versions.Select(Function(v) v.Number))
        Assert.Equal({"tblOrder", "tblCustomer"}, opened.Versions(100).Tables.Select(Function(t) t.Name))
    End Sub

    <Fact>
    Public Sub OpenSetsNameParts_AndReferencePathIsKeptOnlyWhileItsFolderExists()
        Dim folder = NewFolder()
        Dim fileName = Path.Combine(folder, "Main.dbdf")
        ' The copy sits in a second folder with an upper-case extension. Its ReferencePath still
        ' points to the first folder.
        NewSavedFile(fileName)
        Dim copyFolder = NewFolder()
        Dim copy = Path.Combine(copyFolder, "Copy.DBDF")
        IO.File.Copy(fileName, copy)

        Dim opened As New DBDefinitionFile()
        opened.Open(copy)
        ' Open splits the path into Name without extension, Extension with its dot and case, and
        ' Path for the folder.
        Assert.Equal("Copy", opened.Name)
        Assert.Equal(".DBDF", opened.Extension)
        Assert.Equal(copyFolder, opened.Path)
        Assert.Equal(copy, opened.FileName)
        Assert.Equal(folder, opened.ReferencePath)

        ' After the referenced folder is deleted, reopening falls back to the copy's own folder.
        Directory.Delete(folder, True)
        opened.Open(copy)
        Assert.Equal(copyFolder, opened.ReferencePath)
    End Sub

    <Fact>
    Public Sub OpenFromBytesReadsTheContentButNoFileName()
        Dim fileName As String = Nothing
        ' NewSavedFile fills in fileName through its argument.
        NewSavedFile(fileName)

        ' Bytes load the content but leave FileName empty, so Save has nowhere to write and
        ' throws.
        Dim opened As New DBDefinitionFile(IO.File.ReadAllBytes(fileName))

        Assert.Equal("tblCustomer", Assert.Single(opened.Versions(100).Tables).Name)
        Assert.Equal("", opened.FileName)
        Assert.Throws(Of InvalidOperationException)(Sub() opened.Save())
    End Sub

    <Fact>
    Public Sub OpenAndSaveRefuseBadArguments()
        Dim folder = NewFolder()
        Dim textFile = Path.Combine(folder, "Test.txt")
        IO.File.WriteAllText(textFile, "")
        Dim file As New DBDefinitionFile()

        ' Paths that are Nothing, empty, missing or not definition files are refused. An empty
        ' byte array is refused too.
        Assert.Throws(Of ArgumentException)(Sub() file.Open(CStr(Nothing)))
        Assert.Throws(Of ArgumentException)(Sub() file.Open(""))
        Assert.Throws(Of ArgumentException)(Sub() file.Open(Path.Combine(folder, "Missing.dbdf")))
        Assert.Throws(Of ArgumentException)(Sub() file.Open(textFile))
        Assert.Throws(Of ArgumentNullException)(Sub() file.Open(CType(Nothing, Byte())))
        Assert.Throws(Of ArgumentException)(Sub() file.Open(New Byte() {}))
        ' A never-saved file has no name to save to.
        Assert.Throws(Of InvalidOperationException)(Sub() file.Save())
        Assert.Throws(Of ArgumentException)(Sub() file.SaveAs(""))
        ' A missing folder or a wrong extension is refused, and no file is written.
        Assert.Throws(Of ArgumentException)(Sub() file.SaveAs(Path.Combine(folder, "Missing", "Test.dbdf")))
        Assert.Throws(Of ArgumentException)(Sub() file.SaveAs(Path.Combine(folder, "Test.xml")))
        Assert.False(IO.File.Exists(Path.Combine(folder, "Test.xml")))
    End Sub

    <Fact>
    Public Sub CommittedEditMarksTheFileNotStored_UntilItIsSaved()
        ' EditedBy records this principal's name on commit.
        Threading.Thread.CurrentPrincipal = New Security.Principal.GenericPrincipal(New Security.Principal.GenericIdentity("tester"), Nothing)
        Dim fileName As String = Nothing
        Dim file = NewSavedFile(fileName)
        Dim events = 0
        AddHandler file.IsStoredChanged, Sub() events += 1
        Assert.True(file.IsStored)
        Assert.False(file.HasChanges)

        Dim tbl = file.LastVersionWithAllTables.Tables.Find("tblCustomer")
        tbl.Caption = "Kunden"
        Assert.True(file.HasChanges)
        Dim before = Date.Now
        ' Committing clears HasChanges but marks the file not stored. It raises IsStoredChanged
        ' once and stamps EditedBy and Modified.
        file.AcceptChanges()

        Assert.False(file.IsStored)
        Assert.False(file.HasChanges)
        Assert.False(CType(file.Clone(), DBDefinitionFile).HasChanges)
        Assert.Equal(1, events)
        Assert.Equal("tester", file.EditedBy)
        Assert.InRange(file.Modified, before, Date.Now)
        ' Saving flips IsStored back and raises the event again. A commit with nothing edited
        ' leaves the file stored.
        file.Save()
        Assert.True(file.IsStored)
        Assert.Equal(2, events)
        file.AcceptChanges()
        Assert.True(file.IsStored)

        Dim opened As New DBDefinitionFile()
        opened.Open(fileName)
        Assert.True(opened.IsStored)
        Assert.Equal("Kunden", opened.Versions(100).Tables.Find("tblCustomer").Caption)
    End Sub

    <Fact>
    Public Sub HasChangesFollowsGroupsVersionsTablesAndRelations()
        Dim file = NewRichFile(Path.Combine(NewFolder(), "Rich.dbdf"))
        Dim edits As New List(Of Action) From {
            Sub() file.Groups(0).Description = "Neu",
            Sub() file.Versions.AddNew(),
            Sub() file.Versions(100).Tables(0).Description = "Neu",
            Sub() file.Relations.First().Name = "relNeu"}

        ' Each edit hits a different part of the file. Save must clear HasChanges, or the next
        ' pass would start with True.
        For Each edit In edits
            Assert.False(file.HasChanges)
            edit()
            Assert.True(file.HasChanges)
            file.Save()
        Next
    End Sub

    <Fact>
    Public Sub CloneIsADeepCopyWithoutFileName()
        Dim folder = NewFolder()
        Dim fileName = Path.Combine(folder, "Rich.dbdf")
        Dim file = NewRichFile(fileName)

        Dim copy = CType(file.Clone(), DBDefinitionFile)

        ' The clone has no file name and compares unequal to Nothing.
        Assert.Equal("", copy.FileName)
        Dim noFile As DBDefinitionFile = Nothing
        Assert.True(noFile <> copy)
        copy.SaveAs(Path.Combine(folder, "Copy.dbdf"))
        ' Only the root's child elements are compared, so the root element itself may differ
        ' between the two files.
        Assert.Equal(XDocument.Load(fileName).Root.Elements().Select(Function(e) e.ToString()),
                     XDocument.Load(Path.Combine(folder, "Copy.dbdf")).Root.Elements().Select(Function(e) e.ToString()))
        ' Renaming a table in the copy leaves the original's table unchanged.
        copy.Versions(100).Tables(0).Name = "tblOther"
        Assert.NotEqual("tblOther", file.Versions(100).Tables(0).Name)
    End Sub

End Class
