''' <summary>
''' Temporary folders and definition files built the way a caller builds them.
''' </summary>
Friend Module TestFiles

    Friend Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "dbshema-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Adds a table through the view with AddNew and accepts it.
    ''' </summary>
    Friend Function AddTable(view As DBVersion, name As String, Optional caption As String = Nothing) As Table
        Dim tbl = CType(view.Tables.AddNew(), Table)
        tbl.Name = name
        If caption IsNot Nothing Then tbl.Caption = caption
        tbl.AcceptChanges()
        Return tbl
    End Function

    ''' <summary>
    ''' Adds a column with AddNew and accepts it.
    ''' </summary>
    Friend Function AddColumn(tbl As Table, name As String, dataType As DataType, Optional isKey As Boolean = False) As Column
        Dim col = CType(tbl.Columns.AddNew(), Column)
        col.Name = name
        col.DataType = dataType
        col.IsKey = isKey
        col.AcceptChanges()
        Return col
    End Function

    ''' <summary>
    ''' The result of the object's Validating, called as the base library calls it.
    ''' </summary>
    Friend Function Validates(obj As Object) As Boolean
        Return CBool(obj.GetType().GetMethod("Validating", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(obj, Nothing))
    End Function

    ''' <summary>
    ''' A new file saved once as Test.dbdf in a new folder, then given the customer table (Id, Name)
    ''' and saved again.
    ''' </summary>
    Friend Function NewSavedFile(Optional ByRef fileName As String = Nothing) As DBDefinitionFile
        Dim file As New DBDefinitionFile()
        If fileName Is Nothing Then fileName = Path.Combine(NewFolder(), "Test.dbdf")
        file.SaveAs(fileName)
        Dim tbl = AddTable(file.LastVersionWithAllTables, "tblCustomer", "Kunde")
        AddColumn(tbl, "Id", DataType.AutoNumber, True)
        AddColumn(tbl, "Name", DataType.VarChar)
        file.Save()
        Return file
    End Function

End Module
