Imports System.Runtime.CompilerServices

''' <summary>
''' Each helper returns a new Relations on the same definition file and source collection; the
''' source itself is never changed.
''' </summary>
Public Module RelationsExtensions

#Region "Public Extension Methodes"

    ''' <summary>
    ''' Gibt die Relations eines bestimmten Tabellen zurück, welche der angegebene als Primary-Key enthält.
    ''' FK.PkTableId = TableId
    ''' </summary>
    ''' <param name="relations">Relations</param>
    ''' <param name="tableId">FK.PkTableId = TableId</param>
    ''' <returns></returns>
    <Extension>
    Public Function RelationsByPkTableId(relations As Relations, tableId As Integer) As Relations

        If relations Is Nothing Then
            Throw New ArgumentNullException("relations")
        End If

        Dim list = New List(Of Relation)

        'suchen ob es schon vorhanden ist
        If relations.Count > 0 Then
            ' Ordering by the same key used in the filter leaves all keys equal, and LINQ
            ' ordering is stable, so the result keeps the source order.
            list = (From itm In relations
                Where itm.PkTableId = tableId
                Order By itm.PkTableId).ToList
        End If

        ' If the source is empty or nothing matches, an empty Relations is returned, never
        ' Nothing.
        Return New Relations(relations.DBDefinitionFile, relations, list)
    End Function

    ''' <summary>
    ''' Gibt die Relations eines bestimmten Tabellen zurück, welche der angegebene als Forein-Key enthält.
    ''' FK.FkTableId = TableId
    ''' </summary>
    ''' <param name="relations">Relations</param>
    ''' <param name="tableId">FK.FkTableId = TableId</param>
    ''' <returns></returns>
    <Extension>
    Public Function RelationsByFkTableId(relations As Relations, tableId As Integer) As Relations

        If relations Is Nothing Then
            Throw New ArgumentNullException("relations")
        End If

        Dim list = New List(Of Relation)

        'suchen ob es schon vorhanden ist
        If relations.Count > 0 Then
            list = (From itm In relations
                Where itm.FkTableId = tableId
                Order By itm.FkTableId).ToList
        End If

        Return New Relations(relations.DBDefinitionFile, relations, list)
    End Function

    ''' <summary>
    ''' Gibt alle Relations einer Tabelle zurück.
    ''' </summary>
    ''' <param name="table"></param>
    ''' <param name="fkOnly">Wenn False wird auch nach PK gesucht, 
    ''' wenn True wird nur nach FK gesucht, 
    ''' da in den Relations nur die FK Seite bei den Felder stehen kann</param>
    ''' <returns></returns>
    <Extension>
    Public Function GetRelations(table As Table, fkOnly As Boolean) As Relations

        If table Is Nothing Then
            Throw New ArgumentNullException("table")
        End If

        ' Returns Nothing, not an empty Relations, when the table is not attached to a version
        ' and definition file; callers must check for it.
        If table.DBVersion Is Nothing Then
            Return Nothing
        End If

        If table.DBVersion.DBDefinitionFile Is Nothing Then
            Return Nothing
        End If

        Dim relations = table.DBVersion.DBDefinitionFile.Relations
        Dim list = New List(Of Relation)

        'suchen ob es schon vorhanden ist
        If relations.Count > 0 Then
            ' Foreign-key matches come first and primary-key matches are appended after them.
            ' A relation whose FkTableId and PkTableId both equal table.Id appears twice when
            ' fkOnly is False.
            list = (From itm In relations
                Where itm.FkTableId = table.Id
                Order By itm.FkTableId).ToList
        End If

        If Not fkOnly Then

            'suchen ob es schon vorhanden ist
            Dim listPk = New List(Of Relation)
            If relations.Count > 0 Then
                listPk = (From itm In relations
                    Where itm.PkTableId = table.Id
                    Order By itm.PkTableId).ToList
            End If

            list.AddRange(listPk)

        End If

        Return New Relations(relations.DBDefinitionFile, relations, list)
    End Function

    <Extension>
    Friend Sub UpdateRelationIds(relations As Relations)

        If relations Is Nothing Then
            Throw New ArgumentNullException("relations")
        End If

        If relations.Count = 0 Then
            Return
        End If

        ' Ids are renumbered 1..n in the order FkTableId, PkTableId, column ids, whatever they
        ' were before. For example, three relations get 1, 2 and 3.
        Dim relationsSorted = (From itm In relations Order By itm.FkTableId, itm.PkTableId, itm.GetColIds4Sort).ToList
        Dim id = 0
        Dim prevPkTableId = 0
        Dim prevFkTableId = 0
        Dim isFirstOfTablePair = False

        For Each rel In relationsSorted
            id += 1
            rel.Id = id

            ' Both previous ids start at 0, so the first relation starts a new table pair
            ' unless both its table ids are 0. The first relation of each pair is named with
            ' an empty argument, and the later ones get their first FK column name.
            If prevPkTableId <> rel.PkTableId OrElse
                prevFkTableId <> rel.FkTableId Then
                prevPkTableId = rel.PkTableId
                prevFkTableId = rel.FkTableId
                isFirstOfTablePair = True
            End If

            'Name
            If isFirstOfTablePair = True Then
                rel.Name = rel.GenerateRelationName("")
            Else
                rel.Name = rel.GenerateRelationName(rel.GetFirstFkColName)
            End If

            rel.AcceptChanges()

            If isFirstOfTablePair = True Then
                isFirstOfTablePair = False
            End If
        Next

        ' Errors are checked only once, after every relation has been renumbered and renamed.
        If relations.HasErrors Then
            Throw New InvalidOperationException("UpdateRelationIds - Fehler " & relations.Error)
        End If

    End Sub

#End Region

End Module
