''' <summary>
''' Holds the Group objects of one database definition file and keeps each member bound to that file
''' and to a database version. Every insert goes through InsertItem, which hands the group the
''' collection's file and stored version, and SetDBDefinition re-points all current members to a new
''' file. Add rejects null and groups already held, Remove rejects groups that still hold tables,
''' and lookups by name ignore case. GetDefaultGroupId makes sure at least one group exists,
''' creating one with a localized default name when the list is empty.
''' </summary>
<Serializable, Xml.Serialization.XmlType> _
Public Class Groups
    Inherits Ixtelix.Core.BaseObjects(Of Group)

#Region " Fields "

    ''' <summary>
    ''' Excluded from serialization; set by the constructors and SetDBDefinition and handed to every
    ''' inserted group.
    ''' </summary>
    <NonSerialized> _
    Private _dbDefinition As DBDefinitionFile
    ''' <summary>
    ''' Version handed to groups on insert; it may stay Nothing, in which case the DBVersion
    ''' property fills it lazily from the definition file.
    ''' </summary>
    <NonSerialized> _
    Private _dbVersion As DBVersion

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Creates an empty list bound to a definition file; a null file is rejected with an
    ''' ArgumentException.
    ''' </summary>
    Friend Sub New(dbDefinition As DBDefinitionFile)
        If dbDefinition Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "dbDefinition")

        _dbDefinition = dbDefinition
    End Sub

    ''' <summary>
    ''' Builds a filtered view: the base constructor receives the original list and the filtered
    ''' subset, then every group in this view is passed the supplied version, which may be Nothing.
    ''' </summary>
    Friend Sub New(dbDefinition As DBDefinitionFile, originalList As Groups, filteredCollection As IEnumerable(Of Group), dbVersion As DBVersion)
        MyBase.New(originalList, filteredCollection)
        If dbDefinition Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "dbDefinition")

        _dbDefinition = dbDefinition
        _dbVersion = dbVersion

        For Each obj As Group In Me
            obj.SetDbVersion(_dbVersion)
        Next
    End Sub

#End Region

#Region " Properties "

    <Xml.Serialization.XmlIgnore, ComponentModel.Browsable(False), ComponentModel.[ReadOnly](True), _
     Ixtelix.Core.Extensions.ExportTo(Ixtelix.Core.Extensions.ExportTo.None), _
     Ixtelix.Core.SRCategory(GetType(ResMngr), "CategoryGeneral"), _
     Ixtelix.Core.SRDisplayName(GetType(DBDefinitionFile), "DisplayName"), _
     Ixtelix.Core.SRDescription(GetType(DBDefinitionFile), "Description")> _
    Public ReadOnly Property DBDefinitionFile() As DBDefinitionFile
        Get
            Return _dbDefinition
        End Get
    End Property

    <Xml.Serialization.XmlIgnore, ComponentModel.Browsable(False), ComponentModel.[ReadOnly](True), _
     Ixtelix.Core.SRCategory(GetType(ResMngr), "CategoryGeneral"), _
     Ixtelix.Core.SRDisplayName(GetType(DBVersion), "DisplayName"), _
     Ixtelix.Core.SRDescription(GetType(DBVersion), "Description")> _
    Public ReadOnly Property DBVersion() As DBVersion
        Get
            ' Resolved on first read: when no version was supplied, the file's
            ' LastVersionWithAllTables is cached in the field and returned on later reads.
            If _dbVersion Is Nothing Then
                If Me.DBDefinitionFile Is Nothing Then Return Nothing

                _dbVersion = Me.DBDefinitionFile.LastVersionWithAllTables
            End If
            Return _dbVersion
        End Get
    End Property

#End Region

#Region " Methoden "

    Public Shadows Sub Add(group As Group)
        If group Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "group")
        ' Duplicates are found with the Group = operator, so an equal group already in the list
        ' makes the call throw before anything is added.
        If Me.Exists(group) Then Throw New ArgumentException("Die Gruppe """ & group.ToString() & """ wurde der Liste bereits hinzugefügt!", "group")

        MyBase.Add(group)
    End Sub

    Public Shadows Sub Remove(group As Group)
        If group Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "group")
        ' A group with at least one table cannot be removed; a group whose Tables is Nothing or
        ' empty passes.
        If Not group.Tables Is Nothing AndAlso group.Tables.Count > 0 Then _
            Throw New ArgumentException("Die Gruppe """ & group.ToString() & """ enthält noch Tabellen und kann daher nicht gelöscht werden!", "group")

        MyBase.Remove(group)
    End Sub

    Public Function Find(name As String) As Group
        ' Null or empty names return Nothing. Both sides are upper-cased with the invariant
        ' culture, so "Sales" finds "SALES", and the first match in list order wins.
        If name Is Nothing OrElse name.Length <= 0 Then Return Nothing

        For Each obj As Group In Me
            If obj.Name.ToUpperInvariant() = name.ToUpperInvariant() Then Return obj
        Next
        Return Nothing
    End Function

    Public Function GetDefaultGroupId() As Integer
        ' When filtered, the default comes from the full list, so the filter can neither hide an
        ' existing group nor cause a second one to be created.
        If Me.IsFiltered Then
            If Me.FullList.Count <= 0 Then
                Dim grp As New Group()
                grp.Name = ResMngr.Get("DefaultName")
                Me.FullList.Add(grp)
                ' The new group is accepted at once so it is not left with pending changes.
                Me.FullList.AcceptChanges()
            End If
            Return Me.FullList(0).Id
        Else
            If Me.Count <= 0 Then
                Dim grp As New Group()
                grp.Name = ResMngr.Get("DefaultName")
                ' Goes through the shadowed Add, so the duplicate check applies.
                Me.Add(grp)
                Me.AcceptChanges()
            End If
            ' The first group in list order is the default, whether it was just created or already
            ' present.
            Return Me(0).Id
        End If
    End Function

    Private Overloads Function Exists(group As Group) As Boolean
        For Each obj As Group In Me
            If obj = group Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Used for name-uniqueness checks: excludeIndex skips the item at that Index so an item
    ''' checking itself is not a duplicate. With "Main" at Index 0, Exists("main", 0) is False but
    ''' Exists("main", 1) is True.
    ''' </summary>
    Friend Overloads Function Exists(name As String, excludeIndex As Integer) As Boolean
        If name Is Nothing OrElse String.IsNullOrEmpty(name) Then Return False

        For Each obj As Group In Me
            If obj.Name.ToUpperInvariant() = name.ToUpperInvariant() And Not obj.Index = excludeIndex Then Return True
        Next

        Return False
    End Function

    Friend Sub SetDBDefinition(dbDefinition As DBDefinitionFile)
        ' Passes Nothing as the version to each group, so here the groups receive only the new
        ' file.
        If dbDefinition Is Nothing Then Throw New ArgumentNullException("dbDefinition")
        _dbDefinition = dbDefinition
        For Each obj As Group In Me
            obj.SetDBDefinition(_dbDefinition, Nothing)
        Next
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As Group)
        ' Every insert, including those made by Add, binds the group to this list's file and
        ' stored version before it enters the list.
        item.SetDBDefinition(_dbDefinition, _dbVersion)
        MyBase.InsertItem(index, item)
    End Sub

#End Region

End Class
