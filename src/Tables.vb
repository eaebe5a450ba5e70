Imports Ixtelix.Core

' ReSharper disable Once CheckNamespace
''' <summary>
''' Repräsentiert eine Liste von Tabellen.
''' </summary>
<Serializable, System.Xml.Serialization.XmlType()>
Public Class Tables
    Inherits BaseObjects(Of Table)


#Region "Fields"

    ''' <summary>
    ''' Binary serialization skips this field. After deserialization it stays Nothing until
    ''' SetDbVersion is called.
    ''' </summary>
    <NonSerialized>
    Private _dbVersion As DBVersion

#End Region 'Fields

#Region "Constructor"

    Friend Sub New(ByVal dbVersion As DBVersion)
        If dbVersion Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "dbVersion")
        Me._dbVersion = dbVersion
    End Sub

    ''' <summary>
    ''' Initialisiert die Liste der Tabellen.
    ''' </summary>
    Friend Sub New(ByVal dbVersion As DBVersion, ByVal originalList As Tables, ByVal filteredCollection As IEnumerable(Of Table))
        MyBase.New(originalList, filteredCollection)
        If dbVersion Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "dbVersion")
        Me._dbVersion = dbVersion
    End Sub

#End Region 'Constructor

#Region "Properties"

    <SRDisplayNameAttribute(GetType(DBVersion), "ActiveTablesDisplayName")>
    <SRDescriptionAttribute(GetType(DBVersion), "ActiveTablesDescription")>
    <System.Xml.Serialization.XmlIgnore, System.ComponentModel.ReadOnly(False), System.ComponentModel.Browsable(False)>
    Public ReadOnly Property ActiveTables As System.Collections.ObjectModel.ReadOnlyCollection(Of Table)
        Get
            Return Me.GetActiveTables()
        End Get
    End Property

    <SRDisplayNameAttribute(GetType(DBVersion), "ActiveTablesWithRelsDisplayName")>
    <SRDescriptionAttribute(GetType(DBVersion), "ActiveTablesWithRelsDescription")>
    <System.Xml.Serialization.XmlIgnore(), System.ComponentModel.ReadOnly(False), System.ComponentModel.Browsable(False)>
    Public ReadOnly Property ActiveTablesWithRels As System.Collections.ObjectModel.ReadOnlyCollection(Of Table)
        Get
            Return Me.GetActiveTablesWithRels()
        End Get
    End Property

    <SRCategoryAttribute(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayNameAttribute(GetType(DBVersion), "DisplayName")>
    <SRDescriptionAttribute(GetType(DBVersion), "Description")>
    <System.Xml.Serialization.XmlIgnore(), System.ComponentModel.ReadOnly(True), System.ComponentModel.Browsable(False)>
    Public ReadOnly Property DBVersion As DBVersion
        Get
            Return Me._dbVersion
        End Get
    End Property

#End Region 'Properties

#Region "Methods"

    ''' <summary>
    ''' Fügt eine Tabelle der Liste hinzu.
    ''' </summary>
    ''' <param name="table">Die Tabelle die hinzugefügt werden soll.</param>
    Public Shadows Sub Add(ByVal table As Table)
        If table Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "table")

        ' In strict mode a table must carry exactly this version number. In relaxed mode it
        ' may carry an older one but never a newer one; for example, version 5 accepts a table
        ' of version 3.
        If Not DBVersions.DisableStrongVersionCheck Then
            If table.Version <> Me._dbVersion.Number Then Throw New InvalidOperationException("Die Version der Tabelle """ & table.Name & """ muss gleich wie die Versionsnummer """ & Me._dbVersion.Number.ToString(System.Globalization.CultureInfo.CurrentCulture) & """ der Version sein, der die Tabelle hinzugefügt wird!")
        Else
            If table.Version > Me._dbVersion.Number Then Throw New InvalidOperationException("Die Version der Tabelle """ & table.Name & """ darf nicht grösser als die Versionsnummer """ & Me._dbVersion.Number.ToString(System.Globalization.CultureInfo.CurrentCulture) & """ der Version sein, der die Tabelle hinzugefügt wird!")
        End If

        ' Two checks run: the same instance (by reference) and any table with an equal Id.
        ' Both throw, so a copy that keeps the Id of a listed table is rejected too.
        If Me.Exists(table) Then Throw New ArgumentException("Die Tabelle """ & table.ToString() & """ wurde der Liste bereits hinzugefügt!", "table")
        If Me.ExistsById(table) Then Throw New ArgumentException("Die Tabelle """ & table.ToString() & """ mit der Id """ & table.Id.ToString(Globalization.CultureInfo.CurrentCulture) & """ wurde der Liste bereits hinzugefügt!", "table")

        MyBase.Add(table)
    End Sub

    ''' <summary>
    ''' Sucht in dieser Liste nach einer Tabelle mit dem übergebenen Namen.
    ''' </summary>
    ''' <param name="name">Der Name des Elementes.</param>
    ''' <returns>Das gefundene Element oder Nothing</returns>
    Public Shadows Function Find(ByVal name As String) As Table
        ' Nothing and the empty string return Nothing. When several names match, only the
        ' first one in list order is returned.
        If name Is Nothing OrElse name.Length <= 0 Then Return Nothing
        For Each tbl As Table In Me
            If tbl.Name.Equals(name, System.StringComparison.OrdinalIgnoreCase) Then
                Return tbl
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Auflistung aller nicht gelöscht markierten Tabellen.
    ''' </summary>
    ''' <returns>Eine sortierte Liste mit allen nicht gelöschten Tabellen.</returns>
    Private Function GetActiveTables() As System.Collections.ObjectModel.ReadOnlyCollection(Of Table)
        ' A new snapshot is built on every call, so later changes to the list are not
        ' reflected in it. Sorting uses the default string comparer for Name.
        Return (From tbl In Me Where tbl.Deleted = False).OrderBy(Function(tbl) tbl.Name).ToList() _
            .AsReadOnly()
    End Function

    ''' <summary>
    ''' Auflistung aller nicht gelöscht markierten Tabellen, die Referenzen haben.
    ''' </summary>
    ''' <returns>Eine sortierte Liste mit allen nicht gelöschten Tabellen.</returns>
    Private Function GetActiveTablesWithRels() As System.Collections.ObjectModel.ReadOnlyCollection(Of Table)
        ' A table with a PkRelations of Nothing or an empty PkRelations is left out.
        Return (From tbl In Me Where tbl.Deleted = False AndAlso tbl.PkRelations IsNot Nothing AndAlso tbl.PkRelations.Count > 0) _
            .OrderBy(Function(tbl) tbl.Name).ToList() _
            .AsReadOnly()
    End Function

    Friend Function CopyTableAndAdd(ByVal srcTable As Table) As Table
        If srcTable Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "srcTable")
        ' The table that is added and returned is the copy, not srcTable. All of Add's version
        ' and duplicate checks apply to the copy.
        Dim table As Table = CType(srcTable.Clone(True), Table)
        Me.Add(table)
        Return table
    End Function


    ''' <summary>
    ''' Ordnet die Tabellen der angegebenen <see cref="DBVersion">Version</see> zu.
    ''' </summary>
    ''' <param name="dbver">Die Version die verwendet werden soll.</param>
    Friend Overloads Sub SetDbVersion(ByVal dbver As DBVersion)
        If dbver Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "dbver")
        Me._dbVersion = dbver

        ' Each table is moved to the new version as well, so the tables and the list point to
        ' the same version.
        For Each tbl As Table In Me
            tbl.SetDbVersion(Me._dbVersion)
        Next
    End Sub

    ''' <summary>
    ''' Überprüft ob das Element in der List vorhanden ist.
    ''' </summary>
    ''' <param name="table">Das Element auf das überprüft werden soll.</param>
    ''' <returns>Gibt true zurück wenn das Element vorhanden ist.</returns>
    Private Function Exists(ByVal table As Table) As Boolean
        If table Is Nothing Then Return False
        For Each itm As Table In Me
            If itm Is table Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Überprüft ob das Element in der List vorhanden ist.
    ''' </summary>
    ''' <param name="table">Das Element auf das überprüft werden soll.</param>
    ''' <returns>Gibt true zurück wenn das Element vorhanden ist.</returns>
    Private Function ExistsById(ByVal table As Table) As Boolean
        If table Is Nothing Then Return False
        For Each itm As Table In Me
            If itm.Id = table.Id Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Überprüft ob ein Element mit dem namen bereits vorhanden ist.
    ''' </summary>
    ''' <param name="name">Der Name.</param>
    Public Function Exists(ByVal name As String) As Boolean
        If String.IsNullOrWhiteSpace(name) Then Return False
        If Me.Count = 0 Then Return False
        ' Deleted tables count here, and the comparison is ordinal and ignores case.
        Dim matchCount = Me.Where(Function(itm) (String.Equals(itm.Name, name, StringComparison.OrdinalIgnoreCase))).Count()
        Return matchCount > 0
    End Function

    ''' <summary>
    ''' Überprüft ob ein Element mit der Id bereits vorhanden ist.
    ''' </summary>
    ''' <param name="id">Die Id.</param>
    Public Function Exists(ByVal id As Integer) As Boolean
        ' Ids of zero or less never match.
        If id <= 0 Then Return False
        If Me.Count = 0 Then Return False
        Dim matchCount = Me.Where(Function(itm) (itm.Id = id)).Count()
        Return matchCount > 0
    End Function

    ''' <summary>
    ''' Überprüft ob ein Element mit dem namen bereits vorhanden ist. Dabei kann ein Index
    ''' angegeben werden welcher explizit zu ignorieren ist.
    ''' </summary>
    ''' <param name="name">Der Name.</param>
    ''' <param name="excludeIndex">Die Position die übersprungen werden soll.</param>
    Friend Function Exists(ByVal name As String, ByVal excludeIndex As Integer) As Boolean
        If String.IsNullOrWhiteSpace(name) Then Return False
        If Me.Count = 0 Then Return False
        ' Unlike Exists(name), deleted tables are ignored here, and names are compared with
        ' current-culture rules. excludeIndex is matched against each table's Index property,
        ' not its position in this list.
        Dim itemCount = Me.Where(Function(itm) Not itm.Deleted AndAlso (String.Equals(itm.Name, name, StringComparison.CurrentCultureIgnoreCase) AndAlso (Not (itm.Index = excludeIndex)))).Count
        If itemCount >= 1 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Überprüft ob ein Element mit dem namen bereits vorhanden ist. Dabei kann ein Index
    ''' angegeben werden welcher explizit zu ignorieren ist.
    ''' </summary>
    ''' <param name="caption">Der Namenszusatz.</param>
    ''' <param name="excludeIndex">Die Position die übersprungen werden soll.</param>
    Friend Function ExistsCaption(ByVal caption As String, ByVal excludeIndex As Integer) As Boolean
        If String.IsNullOrWhiteSpace(caption) Then Return False
        If Me.Count = 0 Then Return False
        Dim itemCount = Me.Where(Function(itm) Not itm.Deleted AndAlso (String.Equals(itm.Caption, caption, StringComparison.CurrentCultureIgnoreCase) AndAlso (Not (itm.Index = excludeIndex)))).Count
        If itemCount >= 1 Then Return True
        Return False
    End Function

#Region "Overrides"

    ''' <summary>
    ''' Fügt die Tabelle in der Liste ein.
    ''' </summary>
    ''' <param name="index">Die Position in der Liste.</param>
    ''' <param name="item">Die Tabelle die hinzugefügt wird.</param>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Table)
        If item IsNot Nothing Then
            ' The version must be set before the group lookup below, because that lookup goes
            ' through item.DBVersion. A Nothing item is passed on to the base unchanged.
            item.SetDbVersion(Me._dbVersion)
            ' A GroupId of zero or less counts as unassigned and is replaced with the default
            ' group of the definition file.
            If item.GroupId <= 0 Then
                item.GroupId = item.DBVersion.DBDefinitionFile.Groups.GetDefaultGroupId()
            End If
        End If
        MyBase.InsertItem(index, item)
    End Sub

    ''' <summary>
    ''' Entfernt eine Tabelle von der Liste.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        ' When this list belongs to a view, the table is also removed from the version named
        ' by its own Version number. The table is read before the base removal, while the
        ' index still points at it.
        If Me.DBVersion IsNot Nothing AndAlso Me.DBVersion.IsView Then
            Dim table As Table = Me(index)
            Dim version As DBVersion = Me.DBVersion.DBDefinitionFile.Versions.Find(table.Version)
            If version IsNot Nothing Then
                version.Tables.Remove(table)
                version.Tables.AcceptChanges()
            End If
        End If
        MyBase.RemoveItem(index)
    End Sub

    ''' <summary>
    ''' Fügt eine Neues Element der aktuellen Liste hinzu.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
        Dim itm As Table = CType(MyBase.AddNewCore, Table)
        ' A new row is stamped with the last version of the definition file, not with the
        ' version that owns this list.
        itm.Version = _dbVersion.DBDefinitionFile.GetLastVersion().Number
        Return itm
    End Function

#End Region 'Overrides

#End Region 'Methods

End Class 'Tables
