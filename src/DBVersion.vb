' Models one numbered version of a database definition, with its tables, methods and edit stamps,
' and a collection that keeps versions numbered and tied to their definition file. A version must
' be attached to a DBDefinitionFile, through the Friend constructor or SetDBDefinition, before
' Clone, View or change stamping can work. View builds a merged snapshot. It clones the version
' through an XML round trip, folds in the tables and methods of every lower-numbered version, and
' caches the result until the table list gains or loses an item or the exclude setting changes.
' DBVersions passes its definition to each inserted version and numbers unnumbered ones.
Imports Atus.Core
Imports Atus.Core.Extensions
Imports System.ComponentModel
Imports System.Globalization
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.CompilerServices

''' <summary>
''' Versions compare, sort and hash by Number; equality also requires the same IsView flag.
''' </summary>
<Serializable()>
<XmlType()>
<DefaultProperty("Number")>
<SRDisplayName(GetType(DBVersion), "DisplayName")>
<SRDescription(GetType(DBVersion), "Description")>
Public Class DBVersion
    Inherits BaseObject
    Implements IComparable(Of DBVersion)
    Implements IComboBoxSource
    Implements ICloneable

    ''' <summary>
    ''' Attaches the owning definition at construction; a Nothing definition throws
    ''' ArgumentNullException through SetDBDefinition.
    ''' </summary>
    Friend Sub New(dbDefinition As DBDefinitionFile)
        SetDBDefinition(dbDefinition)
    End Sub
    ''' <summary>
    ''' Public parameterless constructor that XmlSerializer needs to create instances when
    ''' deserializing, as Clone does; such an instance has no definition until SetDBDefinition is
    ''' called.
    ''' </summary>
    Public Sub New()

    End Sub

#Region "Properties"

    <XmlAttribute()>
    <Browsable(True)>
    <DefaultValue(0)>
    <ExportTo(ExportTo.MultiPurpose)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(DBVersion), "NumberDisplayName")>
    <SRDescription(GetType(DBVersion), "NumberDescription")>
    Public Property Number() As Integer
        Get
            ' Kept in the base object's data store under the property name with 0 passed as the
            ' default; Validating rejects values below 100, and DBVersions assigns the next free
            ' number on insert when it is 0 or less.
            Return GetData(Of Integer)(NameOf(Number), 0)
        End Get
        Set(value As Integer)
            SetData(NameOf(Number), value)
        End Set
    End Property

    ''' <summary>
    ''' Set to the current user by OnHasChangesChanged when changes start; read-only in the property
    ''' grid.
    ''' </summary>
    <XmlAttribute()>
    <Browsable(True)>
    <DefaultValue("")>
    <[ReadOnly](True)>
    <ExportTo(ExportTo.MultiPurpose)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(DBVersion), "EditedByDisplayName")>
    <SRDescription(GetType(DBVersion), "EditedByDescription")>
    Public Property EditedBy() As String
        Get
            Return GetData(Of String)(NameOf(EditedBy), "")
        End Get
        Set(value As String)
            SetData(NameOf(EditedBy), value)
        End Set
    End Property

    ''' <summary>
    ''' Stamped with Date.Now together with EditedBy in OnHasChangesChanged.
    ''' </summary>
    <XmlAttribute()>
    <Browsable(True)>
    <[ReadOnly](True)>
    <ExportTo(ExportTo.MultiPurpose)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(DBVersion), "ModifiedDisplayName")>
    <SRDescription(GetType(DBVersion), "ModifiedDescription")>
    Public Property Modified() As Date
        Get
            Return GetData(Of Date)(NameOf(Modified))
        End Get
        Set(value As Date)
            SetData(NameOf(Modified), value)
        End Set
    End Property

    <XmlIgnore()>
    <Browsable(True)>
    <ExportTo(ExportTo.MultiPurpose)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(DBVersion), "GroupsDisplayName")>
    <SRDescription(GetType(DBVersion), "GroupsDescription")>
    Public ReadOnly Property Groups() As Groups
        Get
            ' Builds a new Groups wrapper on every call over a copy of the definition's group
            ' list, so nothing is cached; without a definition the result is Nothing.
            Dim _Items As New List(Of Group)
            If (DBDefinitionFile Is Nothing) Then Return Nothing
            _Items.AddRange(DBDefinitionFile.Groups)
            Return New Groups(DBDefinitionFile, DBDefinitionFile.Groups, _Items, Me)
        End Get
    End Property

#Region "Tables"

    <XmlElement(GetType(Tables), ElementName:="Tables")>
    <Browsable(True)>
    <ExportTo(ExportTo.MultiPurpose)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(DBVersion), "TablesDisplayName")>
    <SRDescription(GetType(DBVersion), "TablesDescription")>
    Public ReadOnly Property Tables() As Tables
        Get
            ' Created lazily on first access; the ListChanged handler is attached only here, once
            ' for the created list, so that added or deleted tables invalidate the cached view.
            If GetRelObject(Of Tables)(NameOf(Tables)) Is Nothing Then
                SetRelObject(NameOf(Tables), New Tables(Me))
                AddHandler GetRelObject(Of Tables)(NameOf(Tables)).ListChanged, AddressOf Tables_ListChanged
            End If
            Return GetRelObject(Of Tables)(NameOf(Tables))
        End Get
    End Property

    <XmlIgnore()>
    <Browsable(False)>
    <[ReadOnly](True)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(DBVersion), "ActiveTablesDisplayName")>
    <SRDescription(GetType(DBVersion), "ActiveTablesDescription")>
    Public ReadOnly Property ActiveTables() As ReadOnlyCollection(Of Table)
        Get
            Return Tables.ActiveTables
        End Get
    End Property

    <XmlIgnore()>
    <Browsable(False)>
    <[ReadOnly](True)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(DBVersion), "ActiveTablesWithRelsDisplayName")>
    <SRDescription(GetType(DBVersion), "ActiveTablesWithRelsDescription")>
    Public ReadOnly Property ActiveTablesWithRels() As ReadOnlyCollection(Of Table)
        Get
            Return Tables.ActiveTablesWithRels
        End Get
    End Property

#End Region

#Region "Methods"

    <XmlElement(GetType(Methods), ElementName:="Methods")>
    <Browsable(True)>
    <ExportTo(ExportTo.MultiPurpose)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(DBVersion), "MethodsDisplayName")>
    <SRDescription(GetType(DBVersion), "MethodsDescription")>
    Public ReadOnly Property Methods() As Methods
        Get
            ' Created lazily like Tables but without a change handler, so adding or removing
            ' methods does not discard a cached view.
            If GetRelObject(Of Methods)(NameOf(Methods)) Is Nothing Then
                SetRelObject(NameOf(Methods), New Methods(Me))
            End If
            Return GetRelObject(Of Methods)(NameOf(Methods))
        End Get
    End Property

#End Region

    <XmlIgnore()>
    <Browsable(True)>
    <DefaultValue(0)>
    <[ReadOnly](True)>
    <ExportTo(ExportTo.MultiPurpose)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(DBVersion), "TotalColumnsDisplayName")>
    <SRDescription(GetType(DBVersion), "TotalColumnsDescription")>
    Public ReadOnly Property TotalColumns() As Integer
        Get
            Dim _Total As Integer = 0
            ' Counts only active tables; for example, two active tables with 4 and 6 columns give
            ' 10, whatever the other tables hold.
            For Each _Tbl In Tables.ActiveTables
                _Total += _Tbl.ColumnCount
            Next
            Return _Total
        End Get
    End Property

    <XmlIgnore()>
    <Browsable(False)>
    <[ReadOnly](True)>
    <ExportTo(ExportTo.MultiPurpose)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(DBDefinitionFile), "DisplayName")>
    <SRDescription(GetType(DBDefinitionFile), "Description")>
    Public ReadOnly Property DBDefinitionFile As DBDefinitionFile
        Get
            ' Read from the base object's relation store; Nothing until SetDBDefinition has been
            ' called.
            Return GetRelObject(Of DBDefinitionFile)(NameOf(DBDefinitionFile))
        End Get
    End Property

    <XmlIgnore()>
    <Browsable(False)>
    <[ReadOnly](True)>
    <ExportTo(ExportTo.MultiPurpose)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(DBVersion), "ViewDisplayName")>
    <SRDescription(GetType(DBVersion), "ViewDescription")>
    Public ReadOnly Property View() As DBVersion
        Get
            ' A view is its own view. The parameterless form always asks for a view that keeps
            ' deleted tables, so a cached view built with the exclude flag set is dropped and
            ' rebuilt.
            If IsView Then Return Me
            If _excludeDeletedTables Then
                SetRelObject(Of DBVersion)(NameOf(View), Nothing)
            End If
            _excludeDeletedTables = False
            ' Both View overloads share one cache slot under the key "View", which
            ' Tables_ListChanged also clears when tables are added or deleted.
            If GetRelObject(Of DBVersion)("View") Is Nothing Then SetRelObject(Of DBVersion)("View", GetView(_excludeDeletedTables))
            Return GetRelObject(Of DBVersion)("View")
        End Get
    End Property
    ''' <summary>
    ''' Records which exclude setting the cached view was built with, so a request with the other
    ''' setting rebuilds it.
    ''' </summary>
    Private _excludeDeletedTables As Boolean

    <XmlIgnore()>
    <Browsable(False)>
    <[ReadOnly](True)>
    <ExportTo(ExportTo.MultiPurpose)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(DBVersion), "ViewDisplayName")>
    <SRDescription(GetType(DBVersion), "ViewDescription")>
    Public ReadOnly Property View(excludeDeletedTables As Boolean) As DBVersion
        Get
            If IsView Then Return Me
            ' Example: View(True) after View(False) clears the cache, stores True and builds a
            ' view without deleted tables; a second View(True) returns the cached one.
            If _excludeDeletedTables <> excludeDeletedTables Then
                SetRelObject(Of DBVersion)(NameOf(View), Nothing)
            End If
            Me._excludeDeletedTables = excludeDeletedTables
            If GetRelObject(Of DBVersion)(NameOf(View)) Is Nothing Then SetRelObject(Of DBVersion)(NameOf(View), GetView(_excludeDeletedTables))
            Return GetRelObject(Of DBVersion)(NameOf(View))
        End Get
    End Property

    ''' <summary>
    ''' Read-only auto property; GetView sets its backing field on the view it returns. Marked
    ''' XmlIgnore, so a clone never comes back as a view.
    ''' </summary>
    <XmlIgnore()>
    <Browsable(True)>
    <DefaultValue(False)>
    <[ReadOnly](True)>
    <ExportTo(ExportTo.MultiPurpose)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(DBVersion), "IsViewDisplayName")>
    <SRDescription(GetType(DBVersion), "IsViewDescription")>
    Public ReadOnly Property IsView As Boolean = False

#End Region

#Region "Overrides /-Implements"

    ''' <summary>
    ''' Goes through ToString, so versions numbered below 100 show as an empty string.
    ''' </summary>
    Public ReadOnly Property CboDisplayMember As String Implements IComboBoxSource.CboDisplayMember
        Get
            Return ToString()
        End Get
    End Property

    Public ReadOnly Property CboValueMember As Object Implements IComboBoxSource.CboValueMember
        Get
            Return Id
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Numbers below 100 fail Validating and display as an empty string; 105 shows as "105" in
        ' the current culture's format.
        If Number < 100 Then Return ""
        Return Number.ToString(CultureInfo.CurrentCulture)
    End Function

    Public Function Search(searchText As String) As ReadOnlyCollection(Of SearchResult)
        Dim _Items As New List(Of SearchResult)
        ' Nothing or empty text returns an empty collection before any member is read.
        If searchText Is Nothing OrElse String.IsNullOrEmpty(searchText) Then
            Return New ReadOnlyCollection(Of SearchResult)(_Items)
        End If

        ' Results come in a fixed order: groups, then each table followed by its columns, then
        ' methods. Groups are read through the definition, so this needs an attached definition.
        For Each gp In Groups
            _Items.AddRange(gp.Search(searchText))
        Next
        For Each tbl In Tables
            _Items.AddRange(tbl.Search(searchText))
            For Each col In tbl.Columns
                _Items.AddRange(col.Search(searchText))
            Next
        Next
        For Each mtd In Methods
            _Items.AddRange(mtd.Search(searchText))
        Next
        Return New ReadOnlyCollection(Of SearchResult)(_Items)
    End Function

#End Region

#Region "Shared/Internals"

    ''' <summary>
    ''' Rejects Nothing with ArgumentNullException; the constructor, Clone, GetView and DBVersions
    ''' all attach a definition through here.
    ''' </summary>
    Friend Sub SetDBDefinition(dbDefinition As DBDefinitionFile)
        If (dbDefinition Is Nothing) Then
            Throw New ArgumentNullException(NameOf(dbDefinition))
        End If
        SetRelObject(Of DBDefinitionFile)(NameOf(DBDefinitionFile), dbDefinition, True)
    End Sub

    Private Function GetView(excludeDeletedTables As Boolean) As DBVersion
        ' If building the view leads back into View, this returns the current cache entry instead
        ' of starting a second build.
        If _loadingView Then
            Return GetRelObject(Of DBVersion)("View")
        End If
        ' A view cannot be built from another view or from a version not yet attached to a
        ' definition; both cases throw InvalidOperationException.
        If IsView Then Throw New InvalidOperationException("Von einer Ansicht kann keine Ansicht aufgerufen werden!")
        If (DBDefinitionFile Is Nothing) Then Throw New InvalidOperationException("Eine Sicht kann erst abgerufen werden, wenn die Version der Versionsliste hinzugefügt wurde!")
        _loadingView = True

        ' The definition's change-event suppression and two shared switches are saved, turned on
        ' for the build and restored afterwards, so the changes made while merging do not stamp
        ' EditedBy or Modified through OnHasChangesChanged.
        Dim _NoRunChangedEvent As Boolean = DBDefinitionFile.NoRunChangedEvent
        Dim _DisableStrongVersionCheck As Boolean = DBVersions.DisableStrongVersionCheck
        Dim _NoRaiseAcceptChangesCommitted As Boolean = EditableObjectExtended.NoRaiseAcceptChangesCommitted
        DBDefinitionFile.NoRunChangedEvent = True
        DBVersions.DisableStrongVersionCheck = True
        EditableObjectExtended.NoRaiseAcceptChangesCommitted = True
        ' The view starts as an XML copy of this version, holding its own tables and methods. It
        ' is then attached and flagged through the IsView backing field, because the property is
        ' read-only.
        Dim _View As DBVersion = CType(Clone(), DBVersion)
        _View.SetDBDefinition(DBDefinitionFile)
        _View._isView = True
        Dim _ExcludedTables As New List(Of Table)

        ' Takes older versions only, newest first. For example, for version 103 with versions 100,
        ' 101, 102 and 104 in the list, the order is 102, 101, 100, and 104 is ignored.
        Dim _Versions As List(Of DBVersion) = (From ver As DBVersion In DBDefinitionFile.Versions Where ver.Number < _View.Number Order By ver.Number Descending Select ver).ToList()

        ' With the exclude flag, each table marked Deleted in any older version is collected once
        ' and then skipped in every older version; tables already in the copy of this version are
        ' not filtered.
        If excludeDeletedTables Then
            For Each _DBVersion In _Versions
                For Each _Table In _DBVersion.Tables
                    If _Table.Deleted AndAlso _ExcludedTables.IndexOf(_Table) < 0 Then
                        _ExcludedTables.Add(_Table)
                    End If
                Next
            Next
        End If

        For Each _DBVersion In _Versions
            For Each _Table In _DBVersion.Tables
                If _ExcludedTables.IndexOf(_Table) >= 0 Then
                    Continue For
                End If
                ' A table missing from the view is copied in from the newest older version that
                ' has it. The columns of each older version's table are then merged into it in
                ' descending version order.
                Dim Tbl As Table = _View.Tables.ItemById(_Table.Id)
                If Tbl Is Nothing Then Tbl = _View.Tables.CopyTableAndAdd(_Table)
                Tbl.MergeColumns(_Table)
            Next
            For Each _Method In _DBVersion.Methods
                ' Methods are matched by Id and the first one met wins, so this version's own
                ' methods take precedence, then those of the newest older version.
                If _View.Methods.ItemById(_Method.Id) IsNot Nothing Then Continue For
                _View.Methods.Add(_Method)
            Next
        Next

        ' Accepted so the new view starts with no pending changes, then passed to the definition's
        ' AddSorting.
        _View.AcceptChanges()

        Call DBDefinitionFile.AddSorting(_View)

        DBDefinitionFile.NoRunChangedEvent = _NoRunChangedEvent
        DBVersions.DisableStrongVersionCheck = _DisableStrongVersionCheck
        EditableObjectExtended.NoRaiseAcceptChangesCommitted = _NoRaiseAcceptChangesCommitted

        ' Clearing the guard last lets the next View request rebuild normally.
        _loadingView = False
        Return _View
    End Function
    ''' <summary>
    ''' True only while GetView is building a view.
    ''' </summary>
    Private _loadingView As Boolean

#End Region

#Region "Validation"

    Protected Overrides Function Validating() As Boolean
        Dim _valid As Boolean = True
        ' Views skip validation. Otherwise both checks run, so Number can collect two errors at
        ' once.
        If IsView Then Return _valid
        If Number < 100 Then
            _valid = False
            SetColumnError("Die Nummer muss mindestens dreistellig sein!", NameOf(Number))
        End If
        ' The duplicate check skips the entry at this version's own Index, so a version does not
        ' clash with itself.
        If DBDefinitionFile IsNot Nothing AndAlso
            DBDefinitionFile.Versions.Exists(Number, Index) Then
            _valid = False
            SetColumnError("Die Nummer """ & Number.ToString(CultureInfo.CurrentCulture) & """ wird bereits verwendet!", NameOf(Number))
        End If
        Return _valid
    End Function

#End Region

    Protected Overrides Sub OnHasChangesChanged(hasChanges As Boolean)
        ' Only the start of changes is stamped, and only when the definition is not suppressing
        ' change events; while it is, the base handler is not called either. The flag is read from
        ' the definition, so one must be attached.
        If hasChanges Then
            If DBDefinitionFile.NoRunChangedEvent Then Return
            EditedBy = My.User.Name
            Modified = Date.Now
        End If
        MyBase.OnHasChangesChanged(hasChanges)
    End Sub

    Private Sub Tables_ListChanged(sender As Object, e As ListChangedEventArgs)
        Select Case e.ListChangedType
            Case ListChangedType.ItemAdded,
                 ListChangedType.ItemDeleted
                ' For a view nothing happens; for a normal version an added or deleted table
                ' discards the cached view, so the next View call rebuilds it.
                If IsView Then Exit Select
                SetRelObject(Of DBVersion)("View", Nothing)
        End Select
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Requires the exact same runtime type, so an instance of a derived type never equals a
        ' DBVersion.
        If obj Is Nothing OrElse Not Me.GetType().Equals(obj.GetType()) Then Return False
        Dim ver As DBVersion = CType(obj, DBVersion)

        If Me.IsView <> ver.IsView Then Return False

        ' A view and its source version share a Number but are not equal.
        Return Number = ver.Number
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Includes IsView so that hashing agrees with Equals.
        Return Number.GetHashCode + IsView.GetHashCode
    End Function

    ''' <summary>
    ''' Orders by Number only and puts Nothing before any version. Unlike Equals it ignores IsView,
    ''' so a view and its source compare as 0 without being equal.
    ''' </summary>
    Public Shared Function Compare(a As DBVersion, b As DBVersion) As Integer
        If a Is Nothing Then
            If b Is Nothing Then Return 0
            Return -1
        Else
            If b Is Nothing Then Return 1
        End If

        Return a.Number.CompareTo(b.Number)
    End Function

#Region "Operator-Overloads"

    Public Shared Operator =(objA As DBVersion, objB As DBVersion) As Boolean
        ' Two Nothing operands are equal.
        If objA Is Nothing Then Return objB Is Nothing
        Return objA.Equals(objB)
    End Operator

    Public Shared Operator <>(objA As DBVersion, objB As DBVersion) As Boolean
        If objA Is Nothing Then Return objB IsNot Nothing
        Return Not objA.Equals(objB)
    End Operator

    Public Shared Operator <(objA As DBVersion, objB As DBVersion) As Boolean
        ' A Nothing left operand counts as smaller, as in Compare, but Nothing < Nothing is
        ' False.
        If objA Is Nothing Then Return objB IsNot Nothing
        If objB Is Nothing Then Return False
        If objA.CompareTo(objB) < 0 Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Shared Operator >(objA As DBVersion, objB As DBVersion) As Boolean
        ' A Nothing right operand counts as smaller, but Nothing > Nothing is False.
        If objB Is Nothing Then Return objA IsNot Nothing
        If objA Is Nothing Then Return False
        If objA.CompareTo(objB) > 0 Then
            Return True
        Else
            Return False
        End If
    End Operator

#End Region

#Region " IComparer and IComparer(Of T) "

    ''' <summary>
    ''' The &lt; and &gt; operators use this after their own Nothing checks.
    ''' </summary>
    Public Function CompareTo(other As DBVersion) As Integer Implements IComparable(Of DBVersion).CompareTo
        Return Compare(Me, other)
    End Function

#End Region

#Region "ICloneable"

    Public Function Clone() As Object Implements ICloneable.Clone
        ' Requires an attached definition. Change events are suppressed during the round trip,
        ' so deserializing does not stamp EditedBy or Modified, and restored also when it fails.
        Dim _NoRunChangedEvent As Boolean = DBDefinitionFile.NoRunChangedEvent
        DBDefinitionFile.NoRunChangedEvent = True

        Dim _Version As DBVersion
        Try
            Using ms = New MemoryStream()
                ' The round trip copies only serialized members: Number, EditedBy, Modified,
                ' Tables and Methods. XmlIgnore members such as IsView and the definition are not
                ' carried, which is why the definition is attached again afterwards.
                Dim writer = XmlWriter.Create(ms, DBDefinitionFile.GetXmlWriterSettings())

                Dim ser As New XmlSerializer(GetType(DBVersion))

                ser.Serialize(writer, Me)

                ms.Seek(0, SeekOrigin.Begin)
                Dim reader = New XmlTextReader(ms)

                _Version = CType(ser.Deserialize(reader), DBVersion)
            End Using
            _Version.SetDBDefinition(DBDefinitionFile)

            ' Accepted so the copy starts with no pending changes.
            _Version.AcceptChanges()
        Finally
            DBDefinitionFile.NoRunChangedEvent = _NoRunChangedEvent
        End Try

        Return _Version
    End Function

#End Region

End Class

''' <summary>
''' Holds the versions of one definition file, keeps that definition in a field excluded from
''' serialization, and hands it to each inserted version.
''' </summary>
<Serializable()>
<XmlType()>
Public Class DBVersions
    Inherits BaseObjects(Of DBVersion)

    ''' <summary>
    ''' Unlike DBVersion, a Nothing definition here raises ArgumentException with a resource message
    ''' rather than ArgumentNullException.
    ''' </summary>
    Friend Sub New(dbDefinition As DBDefinitionFile)
        If (dbDefinition Is Nothing) Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), NameOf(dbDefinition))
        _DBDefinition = dbDefinition
    End Sub
    <NonSerialized()> Private _DBDefinition As DBDefinitionFile

    ''' <summary>
    ''' Shared by all instances; GetView turns it on while building a view and then restores the
    ''' previous value.
    ''' </summary>
    <XmlIgnore()>
    Friend Shared Property DisableStrongVersionCheck As Boolean = False

#Region "Properties"

    ''' <summary>
    ''' Default indexer that looks a version up by Number, not by position, and returns Nothing when
    ''' no version has that number; IndexerName publishes it as ItemByNumber.
    ''' </summary>
    <IndexerName("ItemByNumber")>
    Default Public ReadOnly Property Item(number As Integer) As DBVersion
        Get
            Return Me.Find(number)
        End Get
    End Property

#End Region

#Region "Public methods"

    Public Overloads Sub Add(version As DBVersion)
        If (version Is Nothing) Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), NameOf(version))
        ' Duplicates are found with the = operator, which means the same Number and the same
        ' IsView, so a second normal version numbered 105 is rejected.
        If Me.Exists(version) Then Throw New ArgumentException("Die Version """ & version.ToString() & """ wurde der Liste bereits hinzugefügt!", NameOf(version))
        MyBase.Add(version)
    End Sub

    Public Function Find(number As Integer) As DBVersion
        ' Linear scan; if numbers repeat, the first version in list order is returned.
        For Each version In Me
            If version.Number = number Then Return version
        Next
        Return Nothing
    End Function

#End Region

#Region "Privates"

    Private Function GetNextNumber() As Integer
        ' Returns one above the highest number present, not the first gap: numbers 100 and 105
        ' give 106, and an empty list starts at 100.
        If Count <= 0 Then Return 100
        Return Me.Max(Function(itm As DBVersion) itm.Number) + 1
    End Function

    Private Function Exists(version As DBVersion) As Boolean
        For Each ver In Me
            If ver = version Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Both sides of the non-short-circuit And are evaluated, with the same result. Validating
    ''' passes its own Index so the version itself is not counted.
    ''' </summary>
    Friend Function Exists(number As Integer, excludeIndex As Integer) As Boolean
        For Each ver In Me
            If ver.Number = number And ver.Index <> excludeIndex Then Return True
        Next
        Return False
    End Function

#End Region

#Region "Friends"

    ''' <summary>
    ''' Needed because the definition field is excluded from serialization; attaches the list and
    ''' every version already in it.
    ''' </summary>
    Friend Sub SetDBDefinition(dbDefinition As DBDefinitionFile)
        If (dbDefinition Is Nothing) Then Throw New ArgumentNullException(NameOf(dbDefinition))
        _DBDefinition = dbDefinition
        For Each _Version In Me
            _Version.SetDBDefinition(_DBDefinition)
        Next
    End Sub

#End Region

#Region "Protected"

    ''' <summary>
    ''' Attaches the item to the list's definition first, then numbers it when its Number is 0 or
    ''' less. GetNextNumber runs before the base insert, so the item itself is not counted; in an
    ''' empty list, Number 0 becomes 100. A Nothing item goes to the base unchanged.
    ''' </summary>
    Protected Overrides Sub InsertItem(index As Integer, item As DBVersion)
        If item IsNot Nothing Then
            item.SetDBDefinition(_DBDefinition)
            If (item.Number <= 0) Then item.Number = Me.GetNextNumber()
        End If
        MyBase.InsertItem(index, item)
    End Sub

#End Region

End Class
