Imports System.ComponentModel
Imports System.Globalization
Imports Ixtelix.Core

Public Class SearchAndGridTests

    <Fact>
    Public Sub SearchGivesGroupsThenEachTableWithItsColumnsThenMethods()
        Dim file = RelationTests.NewFileWithRelation()
        Dim view = file.LastVersionWithAllTables
        ' The group description is set so the later search for aufträge has a match.
        file.Groups(0).Description = "Kunden und Aufträge"
        Dim customer = view.Tables.Find("tblCustomer")
        customer.Caption = "Customers"
        customer.Description = "All customers"
        customer.AcceptChanges()
        Dim method = CType(view.Methods.AddNew(), Method)
        method.Name = "GetCustomers"
        method.Version = 100
        method.AcceptChanges()

        Dim hits = view.Search("CUSTOMER")

        ' Hits run table by table, each table's own properties before its columns: tblCustomer
        ' matches by name, caption and description, but its columns Id and Name do not match.
        ' CustomerId and CustomerName of tblOrder each match by name and by caption, which follows
        ' the name while blank, and methods come last.
        Assert.Equal({"Table.Name", "Table.Caption", "Table.Description", "Column.Name", "Column.Caption", "Column.Name", "Column.Caption", "Method.Name"},
                     hits.Select(Function(h) h.ObjectType.ToString() & "." & h.PropertyName))
        Assert.Same(customer, hits(0).Object)
        ' A table hit's parent is its group, and a column hit's parent is its table.
        Assert.Same(file.Groups(0), hits(0).Parent)
        Assert.Equal("CustomerId", CType(hits(3).Object, Column).Name)
        Assert.Same(view.Tables.Find("tblOrder"), hits(3).Parent)
        ' Matching ignores case beyond ASCII too: lower-case aufträge finds the group description
        ' Kunden und Aufträge.
        Assert.Equal({"Group.Description"}, view.Search("aufträge").Select(Function(h) h.ObjectType.ToString() & "." & h.PropertyName).Take(1))
        ' Empty or Nothing search text gives no hits instead of matching everything.
        Assert.Empty(view.Search(""))
        Assert.Empty(view.Search(Nothing))
    End Sub

    <Fact>
    Public Sub PropertyGridTextsComeFromTheResources()
        ' Display name, description and category are read the way a property grid reads them,
        ' through TypeDescriptor.
        Dim name = TypeDescriptor.GetProperties(GetType(Column))("Name")
        Assert.Equal(("Name", "Der Name des Elements.", "Allgemein"), (name.DisplayName, name.Description, name.Category))
        Assert.Equal("Fremdschlüssel", TypeDescriptor.GetProperties(GetType(Column))("PKTableId").Category)
        Assert.Equal("Tabelle", CType(TypeDescriptor.GetAttributes(GetType(Table))(GetType(DisplayNameAttribute)), DisplayNameAttribute).DisplayName)

        ' Across these types, no property may still show a resource key in place of its text: a
        ' display name or description ending in DisplayName or Description, or the category
        ' CategoryGeneral.
        For Each type In {GetType(DBDefinitionFile), GetType(DBVersion), GetType(Group), GetType(Table), GetType(Column), GetType(Method), GetType(Relation), GetType(RelationColumn), GetType(Columns), GetType(Tables)}
            For Each prop As PropertyDescriptor In TypeDescriptor.GetProperties(type)
                Assert.False(prop.DisplayName.EndsWith("DisplayName"), type.Name & "." & prop.Name)
                Assert.False(prop.Description.EndsWith("Description"), type.Name & "." & prop.Name)
                Assert.NotEqual("CategoryGeneral", prop.Category)
            Next
        Next
    End Sub

    ''' <summary>
    ''' What a property grid hands a converter: the object whose property is shown.
    ''' </summary>
    Private Class GridContext
        Implements ITypeDescriptorContext
        ''' <summary>
        ''' Converters reach the shown object only through Instance; Container and
        ''' PropertyDescriptor stay Nothing.
        ''' </summary>
        Public ReadOnly Property Instance As Object Implements ITypeDescriptorContext.Instance
        Public Sub New(instance As Object)
            Me.Instance = instance
        End Sub
        Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
        Public ReadOnly Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
        Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
        End Sub
        ''' <summary>
        ''' Answering True lets a converter go ahead as if the change were allowed.
        ''' </summary>
        Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
            Return True
        End Function
        ''' <summary>
        ''' No services are offered, so a converter asking for one gets Nothing.
        ''' </summary>
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Turns a property value into its grid text using the property's own converter, the owning
    ''' object as context and invariant culture. A passed value replaces the current one, so tests
    ''' can show ids the object does not hold; a boxed 0 is not Nothing and is shown as 0.
    ''' </summary>
    Private Shared Function Show(instance As Object, propertyName As String, Optional value As Object = Nothing) As String
        Dim prop = TypeDescriptor.GetProperties(instance)(propertyName)
        Return CStr(prop.Converter.ConvertTo(New GridContext(instance), CultureInfo.InvariantCulture, If(value, prop.GetValue(instance)), GetType(String)))
    End Function

    <Fact>
    Public Sub ConvertersShowIdsWithNamesCountsAndMissingTexts()
        Dim file = RelationTests.NewFileWithRelation()
        Dim view = file.LastVersionWithAllTables
        Dim customer = view.Tables.Find("tblCustomer")
        Dim order = view.Tables.Find("tblOrder")
        Dim customerId = order.Columns.Find("CustomerId")
        ' Deleting Name gives tblCustomer one active and one deleted column for the Columns text.
        customer.Columns.Find("Name").Deleted = True
#Disable Warning BC40000
        ' The warning switch around these lines silences BC40000, the obsolete-member warning
        ' these two properties raise.
        customerId.PKTableId = customer.Id
        customerId.PKColumnId = 1
#Enable Warning BC40000

        ' A group id shows as id - name and 0 as (keine); an unknown group id falls back to the
        ' bare number, whereas an unknown table or column id gives a not-found message.
        Assert.Equal("1 - Standard", Show(customer, "GroupId"))
        Assert.Equal("(keine)", Show(customer, "GroupId", 0))
        Assert.Equal("9", Show(customer, "GroupId", 9))
        Assert.Equal("2 Spalten gesamt, 1 aktiv, 1 gelöscht", Show(customer, "Columns"))
        Assert.Equal("1 Beziehungen", Show(order, "Relations"))
        Assert.Equal("1 - tblCustomer (Kunde)", Show(customerId, "PKTableId"))
        Assert.Equal("Die Tabelle mit der ID 9 wurde nicht gefunden!", Show(customerId, "PKTableId", 9))
        Assert.Equal("(keine)", Show(customerId, "PKTableId", 0))
        ' PKColumnId is resolved in the table PKTableId names, so 1 is tblCustomer's Id with its
        ' caption.
        Assert.Equal("1 - Id (Id)", Show(customerId, "PKColumnId"))
        Assert.Equal("Die Spalte mit der ID 9 wurde nicht gefunden!", Show(customerId, "PKColumnId", 9))
        Assert.Equal("(keine)", Show(customerId, "PKColumnId", 0))
        ' The Columns text is for display only; its converter cannot read a string back.
        Assert.False(TypeDescriptor.GetProperties(customer)("Columns").Converter.CanConvertFrom(GetType(String)))
    End Sub

    <Fact>
    Public Sub ComboBoxesShowTextsAndIds()
        Dim file = RelationTests.NewFileWithRelation()
        Dim version = file.Versions(100)
        Dim customer = version.Tables.Find("tblCustomer")
        Dim rel = file.Relations.First()
        ' Each kind of combo box source gives a display text, and its own Id as value.
        Dim sources As IComboBoxSource() = {version, customer, customer.Columns(0), file.Groups(0), rel, rel.RelationColumns.First()}

        ' Versions show their number, tables show name (caption), columns show their number as
        ' 0001 with key mark and data type, and pairs show both ids with names.
        Assert.Equal({"100", "tblCustomer (Kunde)", "0001 [PK] Id (Id) [AutoNumber]", "Standard", "relCustomerToOrder", "1 - Id / 2 - CustomerId"}, sources.Select(Function(s) s.CboDisplayMember))
        Assert.Equal(New Object() {version.Id, customer.Id, customer.Columns(0).Id, file.Groups(0).Id, rel.Id, rel.RelationColumns.First().Id}, sources.Select(Function(s) s.CboValueMember))
    End Sub

End Class
