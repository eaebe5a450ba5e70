Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices

Friend Module TableExtensions

#Region "Public Extension Methodes"

    ''' <summary>
    ''' Gibt die vorerige Version des Tabelleneintrages zurück. 
    ''' Wenn es keine Version gibt, wird die ursprüngliche Version zurückgegeben.
    ''' </summary>
    ''' <param name="table"></param>
    ''' <returns></returns>
    ''' <remarks>Wird benötigt um verglichene Versionen anzeigen zu können</remarks>
    <Extension>
    Public Function GetPreviousVersionOfTable(table As Table) As Table

        If table Is Nothing Then
            Throw New ArgumentNullException("table")
        End If

        If table.DBVersion Is Nothing Then
            Return Nothing
        End If

        If table.DBVersion.DBDefinitionFile Is Nothing Then
            Return Nothing
        End If

        Dim versions As DBVersions = table.DBVersion.DBDefinitionFile.Versions

        'holen der vorigen Version
        Dim versionList As List(Of DBVersion) = (From itm In versions Where itm.Number < table.DBVersion.Number Order By itm.Number Descending).ToList
        ' Only versions below the table's own are taken, sorted by Number descending, and index 0
        ' is the one just before it. For numbers 3, 2 and 1 and a table of version 2 this is
        ' version 1.
        If versionList.Count = 0 Then
            'Es gibt keine vorherige, also wird die aktuelle zurückgegeben.
            Return table
        End If

        If versionList(0) Is Nothing Then
            Throw New InvalidOperationException("Fehler beim ermitteln der vorherigen Version.")
        End If

        'Daraus wird die vorherige Tabelle
        Dim previousTable As Table = versionList(0).View.Tables.ItemById(table.Id)

        ' The table id is not found in that version, so the table is compared with itself.
        If previousTable Is Nothing Then
            'Keine gefunden, also die Verglichene
            Return table
        End If

        Return previousTable

    End Function

    <Extension>
    Friend Function Exists(tableList As ReadOnlyCollection(Of Table), tableId As Integer) As Boolean

        If tableList Is Nothing Then
            Throw New ArgumentNullException("tableList")
        End If

        'Suchen ob es schon vorhanden ist
        If tableId <= 0 Then Return False

        ' Ids of 0 or less never match, and the list is not searched for them.
        If tableList.Count = 0 Then Return False

        Return (From itm In tableList
            Where itm.Id = tableId).Count > 0

    End Function

#End Region

End Module
