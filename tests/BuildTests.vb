''' <summary>
''' Checks that a file from NewSavedFile survives reopening: exactly one version, numbered 100,
''' holding only tblCustomer with its caption, the columns Id (AutoNumber key, id 1) and Name
''' (VarChar(50), id 2), and the group Standard, which is the file's only group.
''' </summary>
Public Class BuildTests

    <Fact>
    Public Sub NewFileSavedAndOpenedKeepsTableColumnsAndGroup()
        Dim fileName As String = Nothing
        NewSavedFile(fileName)

        Dim opened As New DBDefinitionFile(fileName)

        Dim version = Assert.Single(opened.Versions)
        Assert.Equal(100, version.Number)
        Dim tbl = Assert.Single(version.Tables)
        Assert.Equal("tblCustomer", tbl.Name)
        Assert.Equal("Kunde", tbl.Caption)
        Assert.Equal({"Id", "Name"}, tbl.Columns.Select(Function(c) c.Name))
        Assert.Equal({"AutoNumber", "VarChar(50)"}, tbl.Columns.Select(Function(c) c.DataTypeAsString))
        Assert.Equal({1, 2}, tbl.Columns.Select(Function(c) c.Id))
        Assert.True(tbl.Columns(0).IsKey)
        Assert.Equal("Standard", tbl.Group.Name)
        Assert.Equal(tbl.GroupId, Assert.Single(opened.Groups).Id)
    End Sub

End Class
