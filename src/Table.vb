' Models one table definition inside a database version, exposing its settings to a property grid
' and to XML serialization, with simple values held through GetData/SetData and linked objects
' through GetRelObject. Change tracking relies on ordering: the first OnPropertyChanging takes a
' table-only clone as the snapshot origTable, and AcceptChanges then compares against it. If the
' name or deleted flag differs, Version is raised to the owning version's number, and the table is
' copied into the version indexed by Version before that version accepts changes. Clone copies by
' an XML round trip and is guarded by the shared cloningInProgress flag. Equality, hashing and
' ordering all go by Name, ignoring case.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text
Imports Atus.Core
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices

''' <summary>
''' Clone copies through XmlSerializer, so only the public read/write and XML-attributed members
''' survive a copy; XmlIgnore members are either computed or, like the DBVersion link, reattached
''' after deserialization.
''' </summary>
<Serializable(), XmlType, DefaultProperty("Name")>
<SRDisplayName(GetType(Table), "DisplayName"), SRDescription(GetType(Table), "Description")>
Public Class Table
   Inherits BaseObject
   Implements IComparable(Of Table)
   Implements IComboBoxSource
   Implements ICloneable
   'Die Tabelle von der previous Version
   <NonSerialized()> Private origTable As Table
   ''' <summary>
   ''' Shared by every Table instance: while any table is being cloned, all tables skip snapshotting
   ''' and version propagation, and a nested Clone call returns Nothing.
   ''' </summary>
   Private Shared cloningInProgress As Boolean

   ''' <summary>
   ''' XmlSerializer needs this public parameterless constructor to rebuild a table in Clone.
   ''' </summary>
   Public Sub New()
   End Sub

   ''' <summary>
   ''' Attaches the new table to its version at once; SetDbVersion rejects Nothing.
   ''' </summary>
   Friend Sub New(ByVal parentVersion As DBVersion)
      Me.SetDbVersion(parentVersion)
   End Sub


   <Browsable(True), DefaultValue(""), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "NameDisplayName"), SRDescription(GetType(Table), "NameDescription")>
   <XmlAttribute()>
   Public Property Name As String
      Get
         Return GetData(Of String)("Name", "")
      End Get
      Set(ByVal value As String)
         ' The check runs before the store, so the caption fill-in below happens only on a real
         ' change; the comparison is ordinal and case-sensitive, so renaming "orders" to "Orders"
         ' counts as a change.
         Dim nameChanged As Boolean = Not Name.Equals(value)
         SetData(Of String)("Name", value)

         If nameChanged Then
            ' Caption follows Name only while it is blank. Example: a new table set to Name
            ' "Customer" gets Caption "Customer"; a later rename to "Client" keeps Caption
            ' "Customer", because it is no longer blank.
            If String.IsNullOrWhiteSpace(Caption) Then
               Caption = value
            End If
         End If
      End Set
   End Property


   <Browsable(True), DefaultValue(""), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "CaptionDisplayName"), SRDescription(GetType(Table), "CaptionDescription")>
   <XmlAttribute()>
   Public Property Caption As String
      Get
         Return GetData(Of String)("Caption", "")
      End Get
      Set(ByVal value As String)
         SetData(Of String)("Caption", value)
      End Set
   End Property


   <Browsable(True), DefaultValue(""), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "DescriptionDisplayName"), SRDescription(GetType(Table), "DescriptionDescription")>
   <XmlElement()>
   <Editor("System.ComponentModel.Design.MultilineStringEditor, System.Design, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", "System.Drawing.Design.UITypeEditor, System.Drawing, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
   Public Property Description As String
      Get
         Return GetData(Of String)("Description", "")
      End Get
      Set(ByVal value As String)
         SetData(Of String)("Description", value)
      End Set
   End Property


   <Browsable(True), DefaultValue(False), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "CompositeKeyDisplayName"), SRDescription(GetType(Table), "CompositeKeyDescription")>
   <XmlAttribute()>
   Public Property CompositeKey As Boolean
      Get
         Return GetData(Of Boolean)("CompositeKey", False)
      End Get
      Set(ByVal value As Boolean)
         SetData(Of Boolean)("CompositeKey", value)
      End Set
   End Property


   <Browsable(True), DefaultValue(True), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "IsReleasedDisplayName"), SRDescription(GetType(Table), "IsReleasedDescription")>
   <XmlAttribute()>
   Public Property IsReleased As Boolean
      Get
         Return GetData(Of Boolean)("IsReleased", True)
      End Get
      Set(ByVal value As Boolean)
         SetData(Of Boolean)("IsReleased", value)
      End Set
   End Property


   <Browsable(False), [ReadOnly](True), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "GroupDisplayName"), SRDescription(GetType(Table), "GroupDescription")>
   <XmlIgnore()>
   Public ReadOnly Property Group As Group
      Get
         ' The group is looked up by GroupId in the definition file, so a table not yet attached
         ' to a version or file has no group; Validating then reports a missing group.
         If Me.DBVersion Is Nothing Then Return Nothing
         If Me.DBVersion.DBDefinitionFile Is Nothing Then Return Nothing

         Return Me.DBVersion.DBDefinitionFile.Groups.ItemById(Me.GroupId)
      End Get
   End Property


   <Browsable(True), DefaultValue(0), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "GroupIdDisplayName"), SRDescription(GetType(Table), "GroupDescription")>
   <TypeConverter(GetType(ConverterGroupId))>
   <Editor("DbdfManager.DBShema.Controls.EditorGroupId, DbdfManager.DBShema.Controls", "System.Drawing.Design.UITypeEditor, System.Drawing, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
   <XmlAttribute()>
   Public Property GroupId As Integer
      Get
         Return GetData(Of Integer)("GroupId", 0)
      End Get
      Set(ByVal value As Integer)
         SetData(Of Integer)("GroupId", value)
      End Set
   End Property


   <Browsable(True), DefaultValue(0), [ReadOnly](True), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "VersionDisplayName"), SRDescription(GetType(Table), "VersionDescription")>
   <XmlAttribute()>
   Public Property Version As Integer
      Get
         Return GetData(Of Integer)("Version", 0)
      End Get
      Set(ByVal value As Integer)
         SetData(Of Integer)("Version", value)
      End Set
   End Property


   <Browsable(True), DefaultValue(False), [ReadOnly](True), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "DeletedDisplayName"), SRDescription(GetType(Table), "DeletedDescription")>
   <XmlAttribute()>
   Public Property Deleted As Boolean
      Get
         Return GetData(Of Boolean)("Deleted", False)
      End Get
      Set(ByVal value As Boolean)
         SetData(Of Boolean)("Deleted", value)
      End Set
   End Property


   <Browsable(True), [ReadOnly](True), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "ColumnsDisplayName"), SRDescription(GetType(Table), "ColumnsDescription")>
   <XmlElement(GetType(Columns))>
   <TypeConverter(GetType(ConverterColumns))>
   <Editor("DbdfManager.DBShema.Controls.EditorNone, DbdfManager.DBShema.Controls", "System.Drawing.Design.UITypeEditor, System.Drawing, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
   Public ReadOnly Property Columns As Columns
      Get
         ' Created lazily on the first read and stored as a related object, so every later read
         ' returns the same Columns instance.
         If GetRelObject(Of Columns)("Columns") Is Nothing Then
            SetRelObject("Columns", New Columns(Me))
         End If

         Return GetRelObject(Of Columns)("Columns")
      End Get
   End Property

   <Browsable(False), [ReadOnly](True), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "ActiveColumnsDisplayName"), SRDescription(GetType(Table), "ActiveColumnsDescription")>
   <XmlIgnore()>
   Public ReadOnly Property ActiveColumns As ReadOnlyCollection(Of Column)
      Get
         Return Columns.ActiveColumns
      End Get
   End Property


   <Browsable(False), [ReadOnly](True), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "PkColumnsDisplayName"), SRDescription(GetType(Table), "PkColumnsDescription")>
   <XmlIgnore()>
   Public ReadOnly Property PkColumns As ReadOnlyCollection(Of Column)
      Get
         ' Builds a new read-only snapshot on each call from the active columns flagged IsKey; a
         ' collection obtained earlier does not follow later key changes.
         Return New ReadOnlyCollection(Of Column)(ActiveColumns.Where(Function(itm) itm.IsKey).ToList)
      End Get
   End Property


   <Browsable(False), [ReadOnly](True), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "ColumnCountDisplayName"), SRDescription(GetType(Table), "ColumnCountDescription")>
   <XmlIgnore()>
   Public ReadOnly Property ColumnCount As Integer
      Get
         ' Counts active columns only, unlike Columns.Count, which Clone uses and which includes
         ' every column.
         Return Columns.ActiveColumns.Count
      End Get
   End Property


   <Browsable(False), [ReadOnly](True), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(DBVersion), "DisplayName"), SRDescription(GetType(DBVersion), "Description")>
   <XmlIgnore()>
   Public ReadOnly Property DBVersion As DBVersion
      Get
         Return GetRelObject(Of DBVersion)("DBVersion")
      End Get
   End Property


   <Browsable(True), [ReadOnly](True), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "HasPrimaryKeyDisplayName"), SRDescription(GetType(Table), "HasPrimaryKeyDescription")>
   <XmlIgnore()>
   Public ReadOnly Property HasPrimaryKey As Boolean
      Get
         ' Recomputes PkColumns on every read, so it reflects the current IsKey flags.
         Return PkColumns.Count > 0
      End Get
   End Property


   <Browsable(True), [ReadOnly](True), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "HasUniqueKeyDisplayName"), SRDescription(GetType(Table), "HasUniqueKeyDescription")>
   <XmlIgnore()>
   Public ReadOnly Property HasUniqueKey As Boolean
      Get
         Return ActiveColumns.Where(Function(itm) itm.IsUniqueKey).Count > 0
      End Get
   End Property


   <Browsable(True), [ReadOnly](True), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "HasRelationsDisplayName"), SRDescription(GetType(Table), "HasRelationsDescription")>
   <XmlIgnore()>
   Public ReadOnly Property HasRelations As Boolean
      Get
         ' Relations is Nothing while the table is detached from a version or file, and that case
         ' reads as no relations.
         If Me.Relations Is Nothing Then Return False
         Return Me.Relations.Count > 0
      End Get
   End Property


   <Browsable(True), [ReadOnly](True), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "RelationsDisplayName"), SRDescription(GetType(Table), "RelationsDescription")>
   <XmlIgnore()>
   <TypeConverter(GetType(ConverterRelations))>
   <Editor("DbdfManager.DBShema.Controls.EditorNone, DbdfManager.DBShema.Controls", "System.Drawing.Design.UITypeEditor, System.Drawing, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
   Public ReadOnly Property Relations As Relations
      Get
         If Me.DBVersion Is Nothing Then Return Nothing
         If Me.DBVersion.DBDefinitionFile Is Nothing Then Return Nothing

         ' Relations in which this table is the foreign-key side, matched by this table's Id;
         ' PkRelations below gives the primary-key side.
         Return Me.DBVersion.DBDefinitionFile.Relations.RelationsByFkTableId(Me.Id)
      End Get
   End Property

   <Browsable(True), [ReadOnly](True), SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Table), "PkRelationsDisplayName"), SRDescription(GetType(Table), "PkRelationsDescription")>
   <XmlIgnore()>
   <TypeConverter(GetType(ConverterRelations))>
   <Editor("DbdfManager.DBShema.Controls.EditorNone, DbdfManager.DBShema.Controls", "System.Drawing.Design.UITypeEditor, System.Drawing, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
   Public ReadOnly Property PkRelations As Relations
      Get
         If Me.DBVersion Is Nothing Then Return Nothing
         If Me.DBVersion.DBDefinitionFile Is Nothing Then Return Nothing

         Return Me.DBVersion.DBDefinitionFile.Relations.RelationsByPkTableId(Me.Id)
      End Get
   End Property

   Public ReadOnly Property CboDisplayMember As String Implements IComboBoxSource.CboDisplayMember
      Get
         ' Combo boxes show the same text as ToString, without the version suffix.
         Return GetTableInfo
      End Get
   End Property

   Public ReadOnly Property CboValueMember As Object Implements IComboBoxSource.CboValueMember
      Get
         Return Id
      End Get
   End Property


   Public Overrides Function ToString() As String
      Return GetTableInfo()
   End Function

   ''' <summary>
   ''' Joins the present parts with single spaces. Example: a deleted table "Orders" with caption
   ''' "Bestellungen", Version 3 and withVersion True gives the upper-cased resource text for
   ''' "Deleted", then "Orders (Bestellungen) V3". If the table is not deleted, both name and
   ''' caption are blank and withVersion is False, the result is "".
   ''' </summary>
   Public Function GetTableInfo(Optional ByVal withVersion As Boolean = False) As String
      Dim sb As New StringBuilder
      'Alle Felder kombiniert bereitstellen
      If Me.Deleted Then
         sb.Append(ResMngr.Get("Deleted").ToUpperInvariant)
      End If

      ' Each space is added only when text is already present, so the result never starts with a
      ' space.
      If Not String.IsNullOrWhiteSpace(Me.Name) Then
         If sb.Length > 0 Then sb.Append(" ")
         sb.Append(Me.Name)
      End If

      If Not String.IsNullOrWhiteSpace(Me.Caption) Then
         If sb.Length > 0 Then sb.Append(" ")
         sb.Append("(" & Me.Caption & ")")
      End If

      If withVersion Then
         If sb.Length > 0 Then sb.Append(" ")
         sb.Append("V" & Me.Version.ToString)
      End If

      Return sb.ToString
   End Function

   ''' <summary>
   ''' Checks if a new version is required by comparing of some properties in the version ...
   ''' </summary>
   ''' <remarks>the property version is not used for check the property value</remarks>
   Public Function IsNewVersionRequired(ByVal other As Table) As Boolean
      ' Only the name (ignoring case) and the deleted flag decide; changes to caption,
      ' description, group, key settings or columns never require a new version.
      If other Is Nothing Then Throw New ArgumentNullException("other")

      With other
         ' Example: "orders" to "Orders" needs no new version, but "Orders" to "Order" does.
         If Not String.Equals(.Name, Me.Name, StringComparison.OrdinalIgnoreCase) Then Return True
         If .Deleted <> Me.Deleted Then Return True
      End With

      Return False
   End Function

   ''' <summary>
   ''' Propagation into the target version runs first, while this object still counts as changed;
   ''' the base class commits its own state afterward.
   ''' </summary>
   Public Overrides Sub AcceptChanges()
      SaveChangesIntoVersion()

      MyBase.AcceptChanges()
   End Sub

   Private Sub SaveChangesIntoVersion()
      ' Nothing is propagated unless the table is attached to a version with a definition file,
      ' that version reports IsView, a snapshot exists because a property changed since the last
      ' commit, and no clone is running.
      If Me.DBVersion Is Nothing Then Return
      If Me.DBVersion.DBDefinitionFile Is Nothing Then Return
      If Not Me.DBVersion.IsView Then Return
      If origTable Is Nothing Then Return
      If cloningInProgress Then Return

      'Prüfen ob es eine neue Version sein muss
      If IsNewVersionRequired(origTable) Then
         'Eine neue Version ist vorhanden, der Index der neuen Version ausfragen
         Me.Version = Me.DBVersion.Number
      End If

      'Die "origTable" bereinigen, weil sie in den weiteren Prozessen nicht mehr in dieser Form benötigt wird.
      'Sie wird in der nachfolgenden Prozedur erneut gesetzt.
      origTable = Nothing

      ' Version picks the target version. Example: a table at Version 2 edited while version 5 is
      ' shown is renamed; Version becomes 5, and the changes go into version 5. With only a
      ' caption change, Version stays 2, and version 2's copy is updated.
      Dim targetVersion As DBVersion = Me.DBVersion.DBDefinitionFile.Versions(Me.Version)
      If targetVersion Is Nothing Then
         Throw New InvalidOperationException("Version """ & Me.Version.ToString(CultureInfo.CurrentCulture) & """ konnte nicht gefunden werden!")
      End If

      ' Both flags are saved, set for the copy, and put back before targetVersion.AcceptChanges,
      ' so that call runs with the caller's settings.
      Dim hasNoRunChangedEvent As Boolean = DBDefinitionFile.NoRunChangedEvent
      DBDefinitionFile.NoRunChangedEvent = True

      Dim hasDisableStrongVersionCheck As Boolean = DBVersions.DisableStrongVersionCheck
      DBVersions.DisableStrongVersionCheck = True

      ' The target copy is found by Id rather than by name, so a renamed table still finds its
      ' earlier copy in that version.
      Dim targetTable As Table = targetVersion.Tables.ItemById(Me.Id)
      If targetTable Is Nothing Then
         ' A missing copy is created as a table-only clone, so its columns are not carried over by
         ' this step.
         targetTable = DirectCast(Me.Clone(True), Table)
         targetVersion.Tables.Add(targetTable)
      Else
         ' An existing copy takes over the writable properties but keeps its own Version and
         ' Deleted values.
         targetTable.SaveChanges(Me)
      End If

      DBVersions.DisableStrongVersionCheck = hasDisableStrongVersionCheck
      DBDefinitionFile.NoRunChangedEvent = hasNoRunChangedEvent

      ' Runs after both flags are restored, so the target version commits with the caller's event
      ' and version-check settings.
      targetVersion.AcceptChanges()
   End Sub

   ''' <summary>
   ''' Copies each writable property found by TypeDescriptor from other into this table, with change
   ''' events suppressed. Properties marked ReadOnly or without setters, such as Columns, Group and
   ''' the relation lists, are not copied.
   ''' </summary>
   Friend Sub SaveChanges(ByVal other As Table)
      If other Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "other")

      Dim props As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(Table))
      Dim propDesc As PropertyDescriptor

      Dim hasNoRunChangedEvent As Boolean = DBDefinitionFile.NoRunChangedEvent
      DBDefinitionFile.NoRunChangedEvent = True

      For i As Integer = 0 To props.Count - 1
         propDesc = props(i)
         If Not propDesc.IsReadOnly Then
            ' Version and Deleted are also excluded by name, so the receiving table keeps its own
            ' version number and deletion state.
            If Not propDesc.Name.Equals("Version", StringComparison.OrdinalIgnoreCase) AndAlso Not propDesc.Name.Equals("Deleted", StringComparison.OrdinalIgnoreCase) Then
               propDesc.SetValue(Me, propDesc.GetValue(other))
            End If
         End If
      Next

      Me.EndEdit()

      DBDefinitionFile.NoRunChangedEvent = hasNoRunChangedEvent
   End Sub

   Friend Sub SetDbVersion(ByVal parentVersion As DBVersion)
      ' Raises an ArgumentException named "dbVersion" on Nothing, so a table is never linked to a
      ' missing version through this path.
      If parentVersion Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "dbVersion")
      Me.SetRelObject(Of DBVersion)("DBVersion", parentVersion, True)
   End Sub

   ''' <summary>
   ''' Merges by column Id. Columns missing here are cloned from other and added. For columns that
   ''' already exist, only a deletion is carried over, and it is committed at once; other
   ''' differences in existing columns are not merged, and a column deleted here is never restored.
   ''' </summary>
   Friend Sub MergeColumns(ByVal other As Table)
      If other Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "other")

      Try
         For Each otherColumn As Column In other.Columns
            If Not Me.Columns.ExistsById(otherColumn) Then
               Me.Columns.Add(CType(otherColumn.Clone(), Column))
            ElseIf otherColumn.Deleted Then
               ' The deletion is committed immediately, so it does not stay pending in this
               ' table's change state.
               Me.Columns.ItemById(otherColumn.Id).Deleted = True
               Me.Columns.ItemById(otherColumn.Id).AcceptChanges()
            End If
         Next
      Catch ex As Exception
         Throw
      End Try
   End Sub

   ''' <summary>
   ''' Returns one hit for each matching field, so at most three hits. Example: "kun" in Name
   ''' "Kunde" and Caption "Kunden" gives two hits. An empty search text matches every field,
   ''' because IndexOf of "" returns 0.
   ''' </summary>
   Friend Function Search(ByVal searchText As String) As List(Of SearchResult)
      Dim hits As New List(Of SearchResult)

      ' The substring match ignores case and uses the current culture.
      If Me.Name.IndexOf(searchText, StringComparison.CurrentCultureIgnoreCase) > -1 Then
         hits.Add(New SearchResult("Name", Me, SearchResultTypes.Table, Me.Group))
      End If
      If Me.Caption.IndexOf(searchText, StringComparison.CurrentCultureIgnoreCase) > -1 Then
         hits.Add(New SearchResult("Caption", Me, SearchResultTypes.Table, Me.Group))
      End If
      If Me.Description.IndexOf(searchText, StringComparison.CurrentCultureIgnoreCase) > -1 Then
         hits.Add(New SearchResult("Description", Me, SearchResultTypes.Table, Me.Group))
      End If

      Return hits
   End Function

   ''' <summary>
   ''' Runs every check instead of stopping at the first failure, so each faulty property gets its
   ''' own message through SetColumnError, keyed by property name.
   ''' </summary>
   Protected Overrides Function Validating() As Boolean
      Dim ret As Boolean = True

      '*************************************************************
      '* Prüfung einzelne Feldwerte
      '*************************************************************
      If Me.Id <= 0 Then
         ret = False
         Me.SetColumnError("Die ID darf nicht kleiner oder gleich 0 sein!", "Id")
      End If

      If Me.DBVersion IsNot Nothing AndAlso Me.DBVersion.Tables.ExistsId(Me.Id) Then
         ret = False
         Me.SetColumnError("Die """ & Me.Id.ToString(CultureInfo.InvariantCulture) & """ wird bereits verwendet!", "Id")
      End If

      If Me.DBVersion IsNot Nothing Then
         ' Example: if the owning version has Number 4, a table with Version 5 fails.
         If Me.Version > Me.DBVersion.Number Then
            ret = False
            Me.SetColumnError("Die Versionsnummer darf nicht grösser als die Verionsnummer des Versionsobjekts sein!", "Version")
         End If
      End If

      ' A deleted table is checked only for Id and Version; the name, caption, group and key rules
      ' below do not apply to it.
      If Me.Deleted Then Return ret

      If Me.Name Is Nothing OrElse String.IsNullOrEmpty(Me.Name) Then
         ret = False
         Me.SetColumnError("Der Name darf nicht leer sein!", "Name")
      End If
      If Me.DBVersion IsNot Nothing Then
         If Me.DBVersion.Tables.Exists(Me.Name, Me.Index) Then
            ret = False
            Me.SetColumnError("Der Name """ & Me.Name & """ wird bereits verwendet!", "Name")
         End If
      End If

      If Me.Caption Is Nothing OrElse String.IsNullOrEmpty(Me.Caption) Then
         ret = False
         Me.SetColumnError("Die Bezeichnung darf nicht leer sein!", "Caption")
      End If
      If Me.DBVersion IsNot Nothing Then
         If Me.DBVersion.Tables.ExistsCaption(Me.Caption, Me.Index) Then
            ret = False
            Me.SetColumnError("Die Bezeichnung """ & Me.Caption & """ wird bereits verwendet!", "Caption")
         End If
      End If

      If Me.Group Is Nothing Then
         ret = False
         Me.SetColumnError("Es muss eine Gruppe angegeben werden!", "Group")
      End If

      '*************************************************************
      '* Prüfung verschiedene Feldwerte zusammen
      '*************************************************************
      If Me.CompositeKey AndAlso Me.Columns.Find(0) Is Nothing Then
         ' The composite-key rule depends on Columns.Find(0) returning a column, as the message
         ' states.
         ret = False
         Me.SetColumnError("Wenn der Primärschlüssel zusammengesetzt wird, muss der Spalte, die als PK definiert ist, die Nr. 0 gesetzt werden!", "CompositeKey")
      End If

      Return ret
   End Function

   ''' <summary>
   ''' Change notifications are suppressed while the shared NoRunChangedEvent flag is set, as it is
   ''' during SaveChanges, SaveChangesIntoVersion and Clone.
   ''' </summary>
   Protected Overrides Sub OnPropertyChanged(<CallerMemberName()> Optional propertyName As String = Nothing)
      If DBDefinitionFile.NoRunChangedEvent Then Return
      MyBase.OnPropertyChanged(propertyName)
   End Sub

   ''' <summary>
   ''' Runs before each property change, so the snapshot holds the values from before the first
   ''' edit.
   ''' </summary>
   Protected Overrides Sub OnPropertyChanging(<CallerMemberName()> Optional propertyName As String = Nothing)
      ' Clone assigns Me.Version while cloningInProgress is set; this guard keeps those
      ' assignments from starting another snapshot clone.
      If cloningInProgress Then Return

      'Den Cache mit dem originalen Objekt EINMALIG(!!) laden, beim Clone Aufruf muss zwingend
      'das Flag "DBVersions.DisableStrongVersionCheck = True" gesetzt werden, sonst wird eine
      'Exception geworfen!
      Dim hasDisableStrongVersionCheck As Boolean = DBVersions.DisableStrongVersionCheck
      DBVersions.DisableStrongVersionCheck = True

      ' The snapshot is table-only, since IsNewVersionRequired compares only table-level
      ' properties; it is taken once and kept until SaveChangesIntoVersion clears it.
      If Me.origTable Is Nothing Then Me.origTable = DirectCast(Me.Clone(True), Table)

      DBVersions.DisableStrongVersionCheck = hasDisableStrongVersionCheck

      ' The snapshot is taken even when events are suppressed; only the notification itself is
      ' skipped.
      If DBDefinitionFile.NoRunChangedEvent Then Return
      MyBase.OnPropertyChanging(propertyName)
   End Sub

   ''' <summary>
   ''' Löscht die Fehler, da in der aktuellen Tabelle keine Validierung 
   ''' möglich ist und deswegen "sevierere Fehler" in der überliegenden
   ''' Version auftreten könnten.
   ''' </summary>
   Protected Friend Sub ClearError()
      MyBase.ClearError()
   End Sub

   ''' <summary>
   ''' Equality is by name alone, ignoring case, and requires the exact same runtime type; two
   ''' tables with different Ids but the same name are equal.
   ''' </summary>
   Public Overrides Function Equals(ByVal obj As Object) As Boolean
      If obj Is Nothing OrElse Not Me.GetType().Equals(obj.GetType()) Then
         Return False
      End If

      Dim other As Table = CType(obj, Table)
      Return (Me.Name.Equals(other.Name, StringComparison.OrdinalIgnoreCase))
   End Function

   Public Overrides Function GetHashCode() As Integer
      ' Hashes the upper-cased name, so tables that are equal under the case-insensitive Equals
      ' hash alike; renaming a table changes its hash.
      Return Me.Name.ToUpperInvariant().GetHashCode()
   End Function

   ''' <summary>
   ''' Nothing sorts before any table, and two Nothing values are equal. Tables are otherwise
   ''' ordered by name, ignoring case, so "accounts" comes before "Orders".
   ''' </summary>
   Public Shared Function Compare(ByVal x As Table, ByVal y As Table) As Integer
      If x Is Nothing Then
         If y Is Nothing Then
            Return 0
         Else
            Return -1
         End If
      Else
         If y Is Nothing Then
            Return 1
         Else
            Return String.Compare(x.Name, y.Name, StringComparison.OrdinalIgnoreCase)
         End If
      End If
   End Function


   ' ******************************************************************
   ' * IComparable(Of Table), Operatoren überladen
   ' ******************************************************************
   Public Shared Operator =(ByVal objA As Table, ByVal objB As Table) As Boolean
      ' Two Nothing references are equal.
      If objA Is Nothing Then
         Return objB Is Nothing
      Else
         ' Delegates to Equals, so tables whose names differ only in case are equal under =.
         Return objA.Equals(objB)
      End If
   End Operator

   Public Shared Operator <>(ByVal objA As Table, ByVal objB As Table) As Boolean
      If objA Is Nothing Then
         Return objB IsNot Nothing
      Else
         Return Not objA.Equals(objB)
      End If
   End Operator

   Public Shared Operator <(ByVal objA As Table, ByVal objB As Table) As Boolean
      ' Nothing is less than any table, as in Compare, but not less than Nothing.
      If objA Is Nothing Then
         ' Follows Compare: Nothing < table is True, and Nothing < Nothing is False.
         Return objB IsNot Nothing
      End If
      If objB Is Nothing Then
         Return False
      End If

      If objA.CompareTo(objB) < 0 Then
         Return True
      Else
         Return False
      End If
   End Operator

   ''' <summary>
   ''' Mirror of &lt;: table &gt; Nothing is True, while Nothing &gt; table and Nothing &gt; Nothing
   ''' are False.
   ''' </summary>
   Public Shared Operator >(ByVal objA As Table, ByVal objB As Table) As Boolean
      If objB Is Nothing Then
         Return objA IsNot Nothing
      End If
      If objA Is Nothing Then
         Return False
      End If

      If objA.CompareTo(objB) > 0 Then
         Return True
      Else
         Return False
      End If
   End Operator

   Public Function CompareTo(ByVal other As Table) As Integer Implements System.IComparable(Of Table).CompareTo
      Return Compare(Me, other)
   End Function

   ''' <summary>
   ''' The interface clone copies the columns too.
   ''' </summary>
   Public Function Clone() As Object Implements System.ICloneable.Clone
      Return Clone(False)
   End Function

   ''' <summary>
   ''' Makes a deep copy through an XML round trip, with change events suppressed. The copy gets
   ''' this table's DBVersion link and is committed, so it starts without pending changes.
   ''' </summary>
   Public Function Clone(ByVal tableOnly As Boolean) As Object
      ' Returns Nothing if any table is already cloning, so callers that DirectCast the result
      ' receive Nothing in that case.
      If Table.cloningInProgress Then Return Nothing
      Table.cloningInProgress = True

      ' Recorded before Version is changed below, so the changed state from before the copy can be
      ' restored at the end.
      Dim hadChanges As Boolean = Me.HasChanges

      Dim hasNoRunChangedEvent As Boolean = DBDefinitionFile.NoRunChangedEvent
      DBDefinitionFile.NoRunChangedEvent = True

      Dim origTableVersion As Integer
      ' When the strong version check is disabled, this table's Version is set to the highest
      ' column Version for the serialization and reset afterward. Example: table Version 2 with
      ' columns at 1, 3 and 5 is serialized with Version 5, then both the copy and this table
      ' return to 2.
      If DBVersions.DisableStrongVersionCheck Then
         origTableVersion = Me.Version
         ' The Count guard is needed because Max throws on an empty sequence.
         If Me.Columns.Count > 0 Then
            Dim maxColumnVersion As Integer = Me.Columns.Max(Function(tmp) tmp.Version)
            Me.Version = maxColumnVersion
         End If
      End If


      'Die Objekt-Kopie erstellen
      Dim obj As Table
      ' The serializer writes only what XML serialization covers, so the private snapshot and
      ' other non-serialized state are not copied.
      Using ms As New MemoryStream()
         Dim writer As XmlWriter = XmlWriter.Create(ms, DBDefinitionFile.GetXmlWriterSettings())
         Dim s As New XmlSerializer(GetType(Table))
         s.Serialize(writer, Me)
         ms.Seek(0, SeekOrigin.Begin)
         Dim reader As XmlTextReader = New XmlTextReader(ms)
         obj = DirectCast(s.Deserialize(reader), Table)
      End Using

      'Falls die Spalten unterdrückt werden sollen
      If tableOnly Then
         ' The copy's columns are dropped only after deserialization, so the original's columns
         ' are untouched.
         obj.Columns.Clear()
      End If

      If DBVersions.DisableStrongVersionCheck Then
         ' Both objects get their Version back; the copy would otherwise keep the temporary column
         ' maximum.
         If obj.Version <> origTableVersion Then obj.Version = origTableVersion
         If Me.Version <> origTableVersion Then Me.Version = origTableVersion
      End If


      ' DBVersion is XmlIgnore and is lost in the round trip, so it is reattached when this table
      ' has one.
      If Me.DBVersion IsNot Nothing Then
         'Die Referenz zur DBVersion, falls vorhanden, setzen
         obj.SetDbVersion(Me.DBVersion)
      End If

      'AcceptChanges ausführen, damit 'HasChanges = False'
      obj.AcceptChanges()
      ' Keeps this table flagged as changed if it was before, since the version assignments above
      ' pass through its setters.
      If hadChanges Then Me.SetHasChanges()

      DBDefinitionFile.NoRunChangedEvent = hasNoRunChangedEvent

      ' Clearing the shared flag lets other tables snapshot, propagate and clone again.
      Table.cloningInProgress = False
      Return obj
   End Function
End Class
