' Models one column of a table definition and keeps its derived state in step. Property values sit
' in a keyed store, read with defaults through GetData and written through SetData.
' OnPropertyChanging takes one snapshot of the column before its first edit. OnPropertyChanged
' then repairs dependent values: size and scale after a type change, the composite-key list on
' column 0, and foreign-key strings. AcceptChanges compares the column with that snapshot, stamps
' a new version number when the comparison calls for one, and copies the column into that
' version's table. Validation records one error per offending property. Clone makes a deep copy
' through an XML round trip, guarded by a shared flag.
Imports System.Globalization
Imports System.Text
Imports System.Xml.Serialization
Imports Ixtelix.Core
Imports Ixtelix.Core.Extensions

''' <summary>
''' Serializable and exportable column model. Equality, hashing and ordering all use Number and the
''' case-insensitive Name, so two different objects with the same number and name count as equal.
''' </summary>
<Serializable()>
<XmlType()>
<System.ComponentModel.DefaultProperty("Name")>
<ExportableAttribute>
<SRDisplayName(GetType(Column), "DisplayName")> _
<SRDescription(GetType(Column), "Description")> _
Public Class Column
    Inherits BaseObject
    Implements IComparable(Of Column), IEquatable(Of Column), ICloneable, IComboBoxSource

#Region " Fields "

    ''' <summary>
    ''' Snapshot of this column taken on the first property change since the last accept.
    ''' SaveChangesIntoVersion compares against it and then drops it, so the next edit takes a fresh
    ''' one. It is not serialized, so clones never carry it.
    ''' </summary>
    <NonSerialized()>
    Private origColumn As Column

    ''' <summary>
    ''' Shared by all Column instances. While any column is being cloned, snapshots are skipped and
    ''' a nested Clone returns Nothing instead of recursing.
    ''' </summary>
    Private Shared cloningInProgress As Boolean

#End Region ' Fields

#Region " Constructors "

    ''' <summary>
    ''' XmlSerializer needs this public parameterless constructor. Clone uses it too when it
    ''' deserializes a copy.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Attaches the new column to the table before asking for the next free number. Number and
    ''' IsReleased are read from that table, so the table must not be Nothing.
    ''' </summary>
    Friend Sub New(ByVal table As Table)
        MyClass.New()
        SetTable(table)
        ' Takes the next number from the table's column list, so a new column lands after the
        ' existing ones.
        Me.Number = table.Columns.GetNextNumber
        ' A new column starts with the released state of its table, not the property default of
        ' True.
        Me.IsReleased = table.IsReleased
    End Sub

#End Region ' Constructors

#Region " Properties "

    <XmlAttribute()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(0)>
    <ExportToAttribute(ExportTo.Excel, ColumnWidth:=50)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "NumberDisplayName")> _
    <SRDescription(GetType(Column), "NumberDescription")> _
    Public Property Number() As Integer
        Get
            ' Values live in the base object's keyed store. The second argument is what is
            ' returned when the key has never been set.
            Return GetData(Of Integer)("Number", 0)
        End Get
        Set(ByVal value As Integer)
            SetData("Number", value)
        End Set
    End Property

    <XmlAttribute()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue("")>
    <ExportToAttribute(ExportTo.Excel, ColumnWidth:=60)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "NameDisplayName")> _
    <SRDescription(GetType(Column), "NameDescription")> _
    Public Property Name() As String
        Get
            Return GetData(Of String)("Name", "")
        End Get
        Set(ByVal value As String)
            ' The old value is compared before the write, so setting the same name again does not
            ' overwrite the caption.
            Dim nameChanged As Boolean = Not Me.Name.Equals(value)
            SetData("Name", value)
            ' Caption follows Name only while the caption is blank. For example, with Caption ""
            ' setting Name "Price" makes Caption "Price", but a later Name "Cost" leaves Caption
            ' at "Price".
            If nameChanged AndAlso String.IsNullOrWhiteSpace(Me.Caption) Then
                Me.Caption = value
            End If
        End Set
    End Property

    <XmlAttribute()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(DataType.VarChar)>
    <ExportToAttribute(ExportTo.Excel, ColumnWidth:=70)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "DataTypeDisplayName")> _
    <SRDescription(GetType(Column), "DataTypeDescription")> _
    Public Property DataType() As DataType
        Get
            Return GetData(Of DataType)("DataType", DataType.VarChar)
        End Get
        Set(ByVal value As DataType)
            SetData("DataType", value)
        End Set
    End Property

    <XmlAttribute()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(0)>
    <ExportToAttribute(ExportTo.Excel, ColumnWidth:=80)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "SizeDisplayName")> _
    <SRDescription(GetType(Column), "SizeDescription")> _
    Public Property Size() As Integer
        Get
            Return GetData(Of Integer)("Size", 0)
        End Get
        Set(ByVal value As Integer)
            SetData("Size", value)
        End Set
    End Property

    <XmlAttribute()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(0)>
    <ExportToAttribute(ExportTo.Excel, ColumnWidth:=60)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "ScaleDisplayName")> _
    <SRDescription(GetType(Column), "ScaleDescription")> _
    Public Property Scale() As Integer
        Get
            Return GetData(Of Integer)("Scale", 0)
        End Get
        Set(ByVal value As Integer)
            SetData("Scale", value)
        End Set
    End Property

    ''' <summary>
    ''' DataType, Size and Scale combined into one editable text. It is computed on every read and
    ''' never stored, so XML carries only the three underlying attributes.
    ''' </summary>
    <XmlIgnore()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue("VarChar(50)")>
    <System.ComponentModel.ReadOnly(False)>
    <ExportToAttribute()>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "DataTypeAsStringDisplayName")> _
    <SRDescription(GetType(Column), "DataTypeAsStringDescription")> _
    Public Property DataTypeAsString() As String
        Get
            ' Formatting is left to DataTypeInfo, which receives the current type, size and scale.
            Dim dataTypeInfo As New DataTypeInfo(Me.DataType, Me.Size, Me.Scale)
            Return dataTypeInfo.ToString
        End Get
        Set(ByVal value As String)
            Dim oldVal As String = Me.DataTypeAsString
            ' Assigning the same text does nothing, so no snapshot, events or error clearing
            ' happen.
            If oldVal <> value Then
                OnPropertyChanging("DataTypeAsString")
                ' Any parse error left from an earlier assignment is removed before the new text
                ' is parsed.
                ClearColumnError("DataTypeAsString")
                ' The parsed parts are written even when parsing reports an error. The error text
                ' is then attached to this property instead of rejecting the value.
                Dim dataTypeInfo As New DataTypeInfo(value)
                Me.DataType = dataTypeInfo.DataType
                Me.Size = dataTypeInfo.Size
                Me.Scale = dataTypeInfo.Scale
                If Not String.IsNullOrWhiteSpace(dataTypeInfo.ErrText) Then
                    SetColumnError(dataTypeInfo.ErrText, "DataTypeAsString")
                End If
                ' Changing and changed are raised here around the three separate writes, so
                ' listeners see one change to the combined text.
                OnPropertyChanged("DataTypeAsString")
            End If
        End Set
    End Property

    <XmlAttribute()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue("")>
    <ExportToAttribute(ExportTo.Excel, ColumnWidth:=90)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "CaptionDisplayName")> _
    <SRDescription(GetType(Column), "CaptionDescription")> _
    Public Property Caption() As String
        Get
            Return GetData(Of String)("Caption", "")
        End Get
        Set(ByVal value As String)
            SetData("Caption", value)
        End Set
    End Property

    <XmlElement()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue("")>
    <ExportToAttribute(ExportTo.Excel, ColumnWidth:=100)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "DescriptionDisplayName")> _
    <SRDescription(GetType(Column), "DescriptionDescription")> _
    <System.ComponentModel.Editor("System.ComponentModel.Design.MultilineStringEditor, System.Design, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a",
                                  "System.Drawing.Design.UITypeEditor, System.Drawing, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
    Public Property Description() As String
        Get
            Return GetData(Of String)("Description", "")
        End Get
        Set(ByVal value As String)
            SetData("Description", value)
        End Set
    End Property

    <XmlAttribute()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(False)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "AllowNullDisplayName")> _
    <SRDescription(GetType(Column), "AllowNullDescription")> _
    Public Property AllowNull() As Boolean
        Get
            Return GetData(Of Boolean)("AllowNull", False)
        End Get
        Set(ByVal value As Boolean)
            SetData("AllowNull", value)
        End Set
    End Property

    <XmlAttribute()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue("")>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "DefaultValueDisplayName")> _
    <SRDescription(GetType(Column), "DefaultValueDescription")> _
    Public Property DefaultValue() As String
        Get
            Return GetData(Of String)("DefaultValue", "")
        End Get
        Set(ByVal value As String)
            SetData("DefaultValue", value)
        End Set
    End Property

    <XmlAttribute()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue("")>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "DefaultValueExpressionDisplayName")> _
    <SRDescription(GetType(Column), "DefaultValueExpressionDescription")> _
    Public Property DefaultValueExpression() As String
        Get
            Return GetData(Of String)("DefaultValueExpression", "")
        End Get
        Set(ByVal value As String)
            SetData("DefaultValueExpression", value)
        End Set
    End Property

    <XmlAttribute()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(False)>
    <ExportToAttribute()>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "IsKeyDisplayName")> _
    <SRDescription(GetType(Column), "IsKeyDescription")> _
    Public Property IsKey() As Boolean
        Get
            Return GetData(Of Boolean)("IsKey", False)
        End Get
        Set(ByVal value As Boolean)
            SetData("IsKey", value)
        End Set
    End Property

    <XmlAttribute()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue("")>
    <ExportToAttribute(ExportTo.Excel, ColumnWidth:=40)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "KeyDisplayName")> _
    <SRDescription(GetType(Column), "KeyDescription")> _
    Public Property Key() As String
        Get
            Return GetData(Of String)("Key", "")
        End Get
        Set(ByVal value As String)
            SetData("Key", value)
        End Set
    End Property

    <XmlAttribute()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(False)>
    <ExportToAttribute()>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "IsUniqueKeyDisplayName")> _
    <SRDescription(GetType(Column), "IsUniqueKeyDescription")> _
    Public Property IsUniqueKey() As Boolean
        Get
            Return GetData(Of Boolean)("IsUniqueKey", False)
        End Get
        Set(ByVal value As Boolean)
            SetData("IsUniqueKey", value)
        End Set
    End Property

    <XmlAttribute()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(True)>
    <ExportToAttribute(ExportTo.Excel, ColumnWidth:=130)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "IsReleasedDisplayName")> _
    <SRDescription(GetType(Column), "IsReleasedDescription")> _
    Public Property IsReleased() As Boolean
        Get
            Return GetData(Of Boolean)("IsReleased", True)
        End Get
        Set(ByVal value As Boolean)
            SetData("IsReleased", value)
        End Set
    End Property

    ''' <summary>
    ''' Version number in which this column was last changed. The property grid shows it read-only;
    ''' SaveChangesIntoVersion and the Deleted handler in OnPropertyChanged assign it.
    ''' </summary>
    <XmlAttribute()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(0)>
    <System.ComponentModel.ReadOnly(True)>
    <ExportToAttribute(ExportTo.Excel, ColumnWidth:=110)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "VersionDisplayName")> _
    <SRDescription(GetType(Column), "VersionDescription")> _
    Public Property Version() As Integer
        Get
            Return GetData(Of Integer)("Version", 0)
        End Get
        Set(ByVal value As Integer)
            SetData("Version", value)
        End Set
    End Property

    <XmlAttribute()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.ReadOnly(True)>
    <ExportToAttribute(ExportTo.Excel, ColumnWidth:=140)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
    <SRDisplayName(GetType(Column), "DeletedDisplayName")> _
    <SRDescription(GetType(Column), "DeletedDescription")> _
    Public Property Deleted() As Boolean
        Get
            Return GetData(Of Boolean)("Deleted", False)
        End Get
        Set(ByVal value As Boolean)
            SetData("Deleted", value)
        End Set
    End Property

    <Obsolete("Sollte nicht mehr verwendet werden! Verwenden Sie stattdessen die Relationen.")>
    <XmlIgnore()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(0)>
    <SRCategory(GetType(Column), "CategoryForeignKeySettings")> _
    <SRDisplayName(GetType(Column), "PKTableIdDisplayName")> _
    <SRDescription(GetType(Column), "PKTableIdDescription")> _
    <System.ComponentModel.TypeConverter(GetType(ConverterTableId))>
    <System.ComponentModel.Editor("DbdfManager.DBShema.Controls.EditorTableId, DbdfManager.DBShema.Controls",
                                  "System.Drawing.Design.UITypeEditor, System.Drawing, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
    Public Property PKTableId() As Integer
        Get
            Return GetData(Of Integer)("PKTableId", 0)
        End Get
        Set(ByVal value As Integer)
            SetData("PKTableId", value)
        End Set
    End Property

    ''' <summary>
    ''' Carries PKTableId into XML under the attribute name PKTableId, because the obsolete property
    ''' itself is XmlIgnore. It is hidden from the property grid.
    ''' </summary>
    <XmlAttribute(AttributeName:="PKTableId")>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DefaultValue(0)>
    Public Property PKTableIdSerialized() As Integer
        Get
            Return PKTableId
        End Get
        Set(value As Integer)
            PKTableId = value
        End Set
    End Property

    ''' <summary>
    ''' Resolves PKTableId against the definition file's LastVersionWithAllTables.
    ''' </summary>
    <Obsolete("Sollte nicht mehr verwendet werden! Verwenden Sie stattdessen die Relationen.")>
    <XmlIgnore()>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.ReadOnly(True)>
    <SRCategory(GetType(Column), "CategoryForeignKeySettings")> _
    <SRDisplayName(GetType(Column), "PKTableDisplayName")> _
    <SRDescription(GetType(Column), "PKTableDescription")> _
    Public ReadOnly Property PKTable() As Table
        Get
            Try
                If Me.Table Is Nothing Then
                    Return Nothing
                Else
                    ' A NullReferenceException anywhere along this chain of lookups is caught
                    ' below, so a missing version or file yields Nothing.
                    Return Me.Table.DBVersion.DBDefinitionFile.LastVersionWithAllTables.Tables.ItemById(Me.PKTableId)
                End If
            Catch ex As NullReferenceException
                Return Nothing
            End Try
        End Get
    End Property

    <Obsolete("Sollte nicht mehr verwendet werden! Verwenden Sie stattdessen die Relationen.")>
    <XmlIgnore()>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(0)>
    <SRCategory(GetType(Column), "CategoryForeignKeySettings")> _
    <SRDisplayName(GetType(Column), "PKColumnIdDisplayName")> _
    <SRDescription(GetType(Column), "PKColumnIdDescription")> _
    <System.ComponentModel.TypeConverter(GetType(ConverterColumnId))>
    <System.ComponentModel.Editor("DbdfManager.DBShema.Controls.EditorColumnId, DbdfManager.DBShema.Controls",
                                  "System.Drawing.Design.UITypeEditor, System.Drawing, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
    Public Property PKColumnId() As Integer
        Get
            Return GetData(Of Integer)("PKColumnId", 0)
        End Get
        Set(ByVal value As Integer)
            SetData("PKColumnId", value)
        End Set
    End Property

    ''' <summary>
    ''' Same XML pass-through as PKTableIdSerialized, written under the attribute name PKColumnId.
    ''' </summary>
    <XmlAttribute(AttributeName:="PKColumnId")>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DefaultValue(0)>
    Public Property PKColumnIdSerialized() As Integer
        Get
            Return PKColumnId
        End Get
        Set(value As Integer)
            PKColumnId = value
        End Set
    End Property

    <Obsolete("Sollte nicht mehr verwendet werden! Verwenden Sie stattdessen die Relationen.")>
    <XmlIgnore()>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.ReadOnly(True)>
    <SRCategory(GetType(Column), "CategoryForeignKeySettings")> _
    <SRDisplayName(GetType(Column), "PKColumnDisplayName")> _
    <SRDescription(GetType(Column), "PKColumnDescription")> _
    Public ReadOnly Property PKColumn() As Column
        Get
            Try
                ' PKTable is evaluated twice here. Both reads go back to the definition file, and
                ' an unresolved table gives Nothing.
                If Me.PKTable Is Nothing Then
                    Return Nothing
                Else
                    Return Me.PKTable.Columns.ItemById(PKColumnId)
                End If
            Catch ex As NullReferenceException
                Return Nothing
            End Try
        End Get
    End Property

    <XmlIgnore()>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.ReadOnly(True)>
    <SRDisplayName(GetType(Table), "DisplayName")> _
    <SRDescription(GetType(Table), "Description")> _
    Public ReadOnly Property Table() As Table
        Get
            ' The owning table is kept as a relation object set by SetTable, not as a serialized
            ' value, so a freshly deserialized column has none until SetTable runs.
            Return GetRelObject(Of Table)("Table")
        End Get
    End Property

    ''' <summary>
    ''' Text for combo boxes: a four-digit number, a primary-key marker, the deleted marker, the
    ''' name, the caption and the type. For example, Number 7, IsKey set and Name "Price" with
    ''' Caption "Cost" gives "0007 [PK] Price (Cost) [" followed by the DataTypeAsString text and
    ''' "]".
    ''' </summary>
    Public ReadOnly Property CboDisplayMember() As String Implements IComboBoxSource.CboDisplayMember
        Get
            Dim s As String = ""
            If String.IsNullOrWhiteSpace(Me.Name) Then
                s = MyBase.ToString
            Else
                ' The format string "0000" pads with zeros to four digits. Larger numbers are
                ' shown in full.
                s &= Me.Number.ToString("0000", CultureInfo.CurrentCulture) & " "
                If Me.IsKey Then
                    s &= "[PK] "
                End If
                ' The localized "Deleted" word is upper-cased and placed in front of the name only
                ' for deleted columns.
                s &= CStr(IIf(Me.Deleted, ResMngr.Get("Deleted").ToUpperInvariant & " ", "")) &
                    Me.Name
                If Not String.IsNullOrWhiteSpace(Me.Caption) Then
                    s &= " (" & Me.Caption & ")"
                End If
                s &= " [" & Me.DataTypeAsString & "]"
            End If
            Return s
        End Get
    End Property

    Public ReadOnly Property CboValueMember() As Object Implements IComboBoxSource.CboValueMember
        Get
            ' Combo boxes bind to the Id, so selection survives renaming and renumbering.
            Return MyBase.Id
        End Get
    End Property

    ''' <summary>
    ''' Tag, DB and SP are fixed texts written into each exported column row.
    ''' </summary>
    <XmlIgnore()>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.ReadOnly(True)>
    <ExportToAttribute(ExportTo.Excel, ColumnWidth:=10)>
    Friend Shared ReadOnly Property Tag() As String
        Get
            Return "F"
        End Get
    End Property

    <XmlIgnore()>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.ReadOnly(True)>
    <ExportToAttribute(ExportTo.Excel, ColumnWidth:=20)>
    Friend Shared ReadOnly Property DB() As String
        Get
            Return "1"
        End Get
    End Property

    <XmlIgnore()>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.ReadOnly(True)>
    <ExportToAttribute(ExportTo.Excel, ColumnWidth:=30)>
    Friend ReadOnly Property TableName() As String
        Get
            ' Reads the name through the owning table, so the column must be attached to a table.
            Return Me.Table.Name
        End Get
    End Property

    <XmlIgnore()>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.ReadOnly(True)>
    <ExportToAttribute(ExportTo.Excel, ColumnWidth:=120)>
    Friend Shared ReadOnly Property SP() As String
        Get
            Return ""
        End Get
    End Property

#End Region ' Properties

#Region " Methods "

    ''' <summary>
    ''' Returns a fresh DataTypeInfo built from the current values. Changing it does not affect the
    ''' column.
    ''' </summary>
    Public Function GetDataTypeInfo() As DataTypeInfo
        Return New DataTypeInfo(Me.DataType, Me.Size, Me.Scale)
    End Function

    ''' <summary>
    ''' The copy into the version must happen before the base accept, because it still needs the
    ''' snapshot taken before the first edit.
    ''' </summary>
    Public Overrides Sub AcceptChanges()
        SaveChangesIntoVersion()
        MyBase.AcceptChanges()
    End Sub

    Private Sub SaveChangesIntoVersion()
        ' Copying only happens for an attached column whose version reports IsView and belongs to
        ' a definition file. Otherwise only the base accept runs.
        If Me.Table IsNot Nothing AndAlso Me.Table.DBVersion IsNot Nothing AndAlso Me.Table.DBVersion.DBDefinitionFile IsNot Nothing AndAlso Me.Table.DBVersion.IsView Then
            ' Without a snapshot nothing was edited since the last accept. During a clone the copy
            ' is skipped as well.
            If origColumn IsNot Nothing AndAlso Not cloningInProgress Then
                ' When the edit calls for a new version, the column is stamped with the current
                ' version's number and the table gets the same stamp.
                If Me.IsNewVersionRequired(origColumn) Then
                    Me.Version = Me.Table.DBVersion.Number
                    Me.Table.Version = Me.Version
                End If
                ' Dropping the snapshot here means a second accept without new edits copies
                ' nothing.
                origColumn = Nothing
                ' Version holen bzw. anlegen und dann dorthin kopieren
                Dim v As DBVersion = Me.Table.DBVersion.DBDefinitionFile.Versions(Me.Version)
                ' The target version is looked up by this column's Version number. If it does not
                ' exist, that is an error, not a reason to create one.
                If v Is Nothing Then
                    Throw New InvalidOperationException(Format("ExceptionVersionNotFound", Me.Version.ToString(CultureInfo.CurrentCulture)))
                End If
                ' Both shared flags are turned on for the copy and later put back to their
                ' earlier values, not simply reset to False, also when the copy ends early or
                ' fails.
                Dim oldNoRunChangedEvent As Boolean = DBDefinitionFile.NoRunChangedEvent
                DBDefinitionFile.NoRunChangedEvent = True
                Dim oldDisableStrongVersionCheck As Boolean = DBVersions.DisableStrongVersionCheck
                DBVersions.DisableStrongVersionCheck = True

                Try
                    ' The same table is found in the target version by Id. If it is missing, it is
                    ' cloned there together with its columns.
                    Dim t As Table = v.Tables.ItemById(Me.Table.Id)
                    If t Is Nothing Then
                        t = DirectCast(Me.Table.Clone(True), Table)
                        ' Table.Clone can return Nothing. The Finally block still restores both
                        ' flags, but v.AcceptChanges is then skipped.
                        If t Is Nothing Then
                            Return
                        End If
                        t.Version = v.Number
                        v.Tables.Add(t)
                    End If
                    ' The column is matched by Id inside the target table. A missing one gets a
                    ' clone of this column.
                    Dim c As Column = t.Columns.ItemById(MyBase.Id)
                    If c Is Nothing Then
                        c = DirectCast(Me.Clone, Column)
                        t.Columns.Add(c)
                    ElseIf c IsNot Me Then
                        ' A separate instance receives this column's values. When the lookup
                        ' returns this very object, nothing needs copying.
                        c.SaveChanges(Me)
                    End If
                Finally
                    DBVersions.DisableStrongVersionCheck = oldDisableStrongVersionCheck
                    DBDefinitionFile.NoRunChangedEvent = oldNoRunChangedEvent
                End Try
                ' Accepts the target version after the flags are restored, so its own accept runs
                ' with the caller's event settings.
                v.AcceptChanges()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Overwrites this column with the values of another column. It is used to bring a column held
    ''' in another version up to date.
    ''' </summary>
    Private Sub SaveChanges(ByVal other As Column)
        If other Is Nothing Then
            Throw New ArgumentException(MyBase.Get("ExceptionNullReference"), "other")
        End If
        ' All properties of Column are listed through TypeDescriptor, including those hidden from
        ' the property grid, and each is copied one by one.
        Dim props As ComponentModel.PropertyDescriptorCollection = ComponentModel.TypeDescriptor.GetProperties(GetType(Column))
        Dim prop As ComponentModel.PropertyDescriptor = Nothing
        Dim oldNoRunChangedEvent As Boolean = DBDefinitionFile.NoRunChangedEvent
        DBDefinitionFile.NoRunChangedEvent = True
        Me.BeginEdit()
        For i As Integer = 0 To props.Count - 1
            prop = props(i)
            ' Read-only properties such as Table are skipped. Version and Deleted are also
            ' excluded by name, so the target keeps its own version stamp and deletion flag.
            If prop.IsReadOnly OrElse prop.Name.Equals("Version", StringComparison.OrdinalIgnoreCase) OrElse prop.Name.Equals("Deleted", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If
            ' Each value goes through its normal setter. With change events suppressed, the
            ' OnPropertyChanged side effects such as size defaults or key rebuilding do not fire
            ' during the copy.
            prop.SetValue(Me, prop.GetValue(other))
        Next
        ' EndEdit runs before the caller's event flag is restored, so the edit completes while
        ' events are still suppressed.
        Me.EndEdit()
        DBDefinitionFile.NoRunChangedEvent = oldNoRunChangedEvent
    End Sub

    ''' <summary>
    ''' Same text as CboDisplayMember, but without the number and key marker. A column without a
    ''' name gives an empty string instead of the base text.
    ''' </summary>
    Public Overrides Function ToString() As String
        If String.IsNullOrWhiteSpace(Me.Name) Then
            Return ""
        Else
            Dim result As String =
                CStr(IIf(Me.Deleted, ResMngr.Get("Deleted").ToUpperInvariant & " ", "")) &
                Me.Name
            If Not String.IsNullOrWhiteSpace(Me.Caption) Then
                result &= " (" & Me.Caption & ")"
            End If
            result &= " [" & Me.DataTypeAsString & "]"
            Return result
        End If
    End Function

    ''' <summary>
    ''' Finds the search text as a case-insensitive substring of Name, Caption or Description and
    ''' adds one result per matching field. For example, "pri" against Name "Price" and Caption
    ''' "Unit price" gives two results. An empty search text matches all three fields, because
    ''' IndexOf of an empty string returns 0.
    ''' </summary>
    Friend Function Search(ByVal searchText As String) As List(Of SearchResult)
        Dim results As New List(Of SearchResult)
        If Me.Name.IndexOf(searchText, StringComparison.CurrentCultureIgnoreCase) > -1 Then
            results.Add(New SearchResult("Name", Me, SearchResultTypes.Column, Me.Table))
        End If
        If Me.Caption.IndexOf(searchText, StringComparison.CurrentCultureIgnoreCase) > -1 Then
            results.Add(New SearchResult("Caption", Me, SearchResultTypes.Column, Me.Table))
        End If
        If Me.Description.IndexOf(searchText, StringComparison.CurrentCultureIgnoreCase) > -1 Then
            results.Add(New SearchResult("Description", Me, SearchResultTypes.Column, Me.Table))
        End If
        Return results
    End Function

    ''' <summary>
    ''' The only way to attach a column to a table. Passing Nothing throws instead of detaching the
    ''' column.
    ''' </summary>
    Friend Sub SetTable(ByVal table As Table)
        If table Is Nothing Then
            Throw New ArgumentException(MyBase.Get("ExceptionNullReference"), "table")
        End If
        SetRelObject("Table", table, True)
    End Sub

    ''' <summary>
    ''' Called after IsKey changes. Rebuilds column 0's Key list from the columns marked as key in a
    ''' composite-key table. New columns and tables without a composite key are left alone.
    ''' </summary>
    Private Sub SetKeyString()
        If Not MyBase.IsNew Then
            If Me.Table Is Nothing Then
                Throw New InvalidOperationException(MyBase.Get("ExceptionAddColumnToTable"))
            End If
            ' Only composite-key tables keep a key list, and it is stored on column 0.
            If Me.Table.CompositeKey Then
                Try
                    ClearKeyErrorsInClm0()
                    ' Column 0 holds the list, so without it the list has nowhere to go. The error
                    ' is put on this column's IsKey instead.
                    Dim clm0 As Column = Me.Table.Columns.Find(0)
                    If clm0 Is Nothing Then
                        SetColumnError(MyBase.Get("ValidatingMissingZeroColumn"), "IsKey")
                        Exit Sub
                    End If

                    Dim keyString As String = ""
                    ' Key columns are ordered by number, so the list is always ascending. For
                    ' example, key columns 5 and 2 give "2,5".
                    Dim primaryColumns As List(Of Column) =
                        (From c As Column In Me.Table.Columns
                         Where c.IsKey
                         Select c
                         Order By c.Number).ToList
                    ' A single key column must be column 0. For example, only column 3 marked
                    ' gives the list "3" plus an error on column 0.
                    If primaryColumns.Count = 1 Then
                        If primaryColumns(0).Number <> 0 Then
                            clm0.SetColumnError(MyBase.Get("ValidatingPrimaryKeyMustBeZero"), "IsKey")
                        End If
                        ' Each number gets a trailing comma. The last comma is cut off further
                        ' down.
                        keyString = primaryColumns(0).Number.ToString(CultureInfo.InvariantCulture) & ","
                    Else
                        ' der zus. Schlüssel hat mehr als einen Clm., muss aber eine PK sein
                        For Each primaryColumn As Column In primaryColumns
                            If primaryColumn.IsKey Then
                                ' With several key columns, column 0 must not be one of them. The
                                ' error goes on column 0 but the list is still written.
                                If primaryColumn.Number = 0 Then
                                    clm0.SetColumnError(MyBase.Get("ValidatingZeroColumnNotInCompositePrimaryKey"), "IsKey")
                                End If
                                keyString &= primaryColumn.Number.ToString(CultureInfo.InvariantCulture) & ","
                            End If
                        Next
                    End If

                    ' Column 0 is edited inside BeginEdit and EndEdit, so its Key change is
                    ' committed as one edit.
                    clm0.BeginEdit()
                    ' When no column is marked, an empty list is stored together with an error.
                    ' Cutting off a comma would fail on the empty string.
                    If keyString = "" Then
                        clm0.SetColumnError(MyBase.Get("ValitatingNoPrimaryKeyColumnsSelected"), "IsKey")
                        clm0.Key = keyString
                    Else
                        ' Removes the trailing comma, so "2,5," becomes "2,5".
                        keyString = keyString.Substring(0, keyString.Length - 1)
                        clm0.Key = keyString
                    End If
                    clm0.EndEdit()

                Catch ex As Exception
                    Throw
                End Try
            Else
                ' Kein zus. Schlüssel
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the table's error and column 0's general, Key and IsKey errors before key checks run
    ''' again. Without this, old messages would remain after the cause is fixed.
    ''' </summary>
    Private Sub ClearKeyErrorsInClm0()
        Me.Table.ClearError()
        Dim clm0 As Column = Me.Table.Columns.Find(0)
        If clm0 IsNot Nothing Then
            clm0.ClearError()
            clm0.ClearColumnError("Key")
            clm0.ClearColumnError("IsKey")
        End If
    End Sub

    ''' <summary>
    ''' Checks every rule and collects all failures instead of stopping at the first, so every bad
    ''' property gets its own message. Returns False if any check fails.
    ''' </summary>
    Protected Overrides Function Validating() As Boolean
        Dim result As Boolean = True
        ' Ids must be positive. Uniqueness of the Id within the table is checked next.
        If MyBase.Id <= 0 Then
            result = False
            SetColumnError("Die ID darf nicht kleiner oder gleich 0 sein!", "Id")
        End If
        ' Duplicate checks only run while the column is attached to a table.
        If Me.Table IsNot Nothing Then
            If Me.Table.Columns.ExistsId(MyBase.Id) Then
                result = False
                SetColumnError("Die """ & MyBase.Id.ToString(CultureInfo.InvariantCulture) & """ wird bereits verwendet!", "Id")
            End If
        End If

        ' Deleted columns are only checked on their Id. Name, type and key rules no longer apply
        ' to them.
        If Me.Deleted Then
            ' bei gelöschten Columns überflüssige Validierungen vermeiden
            Return result
        End If

        ' Enum values of 0 or less count as no type chosen.
        If Me.DataType <= 0 Then
            SetColumnError("Es muss ein Datentyp angegeben werden!", "DataTypeAsString")
            result = False
        End If
        ' Character and image columns need a size. Any nonzero value passes, so -1 is allowed as
        ' the "max" size.
        If Me.DataType = DataType.VarChar OrElse Me.DataType = DataType.Image Then
            If Me.Size = 0 Then
                result = False
                SetColumnError("Die grösse des Datentyps muss mind. 1 oder -1 für ""max"" sein!", "Size")
            End If
        End If
        ' A column cannot claim a version newer than the version object that holds its table.
        If Me.Table IsNot Nothing AndAlso Me.Table.DBVersion IsNot Nothing AndAlso Me.Version > Me.Table.DBVersion.Number Then
            result = False
            SetColumnError("Die Versionsnummer darf nicht grösser als die Verionsnummer des Versionsobjekts der Tabelle sein!", "Version")
        End If
        If Me.Number < 0 Then
            result = False
            SetColumnError("Die Nummer muss eine positive Zahl oder 0 sein!", "Number")
        End If
        ' Number, Name and Caption must be unique within the table. This column's Index is passed
        ' to each check.
        If Me.Table IsNot Nothing AndAlso Me.Table.Columns.Exists(Me.Number, MyBase.Index) Then
            result = False
            SetColumnError("Die Nummer """ & Me.Number.ToString(CultureInfo.CurrentCulture) & """ wird bereits verwendet!", "Number")
        End If
        If Me.Name Is Nothing OrElse String.IsNullOrEmpty(Me.Name) Then
            result = False
            SetColumnError("Der Name darf nicht leer sein!", "Name")
        End If
        If Me.Table IsNot Nothing AndAlso Me.Table.Columns.Exists(Me.Name, MyBase.Index) Then
            result = False
            SetColumnError("Der Name """ & Me.Name & """ wird bereits verwendet!", "Name")
        End If
        If Me.Caption Is Nothing OrElse String.IsNullOrEmpty(Me.Caption) Then
            result = False
            SetColumnError("Die Bezeichnung darf nicht leer sein!", "Caption")
        End If
        If Me.Table IsNot Nothing AndAlso Me.Table.Columns.ExistsCaption(Me.Caption, MyBase.Index) Then
            result = False
            SetColumnError("Die Bezeichnung """ & Me.Caption & """ wird bereits verwendet!", "Caption")
        End If
        ' Runs the key-list analysis in validate mode, which only reports errors and changes no
        ' IsKey flags.
        If Not AnalyzeKey(True) Then
            result = False
        End If
        ' A referenced table without a referenced column is incomplete. Setting no table at all is
        ' fine.
        If Me.PKTableId > 0 AndAlso Me.PKColumnId <= 0 Then
            result = False
            SetColumnError("Wenn eine Tabellen-ID gesetzt wurde, muss auch eine Spalten-ID gesetzt werden!", "PKColumnId")
        End If
        ' Checks that the default value fits the data type.
        If Not ValidateDefaultValue() Then
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Checks that the default value fits the data type. Any failure is recorded on DefaultValue.
    ''' </summary>
    Private Function ValidateDefaultValue() As Boolean
        Dim result As Boolean = True
        ' Blank default values are always accepted, whatever the type.
        If Me.DefaultValue Is Nothing OrElse String.IsNullOrWhiteSpace(Me.DefaultValue) Then
            Return result
        End If
        ' Character columns take any text. Image and AutoNumber columns take none. Every other
        ' type must be convertible to its .NET type.
        Select Case Me.DataType
            Case DataType.VarChar
                result = True
            Case DataType.Image, DataType.[AutoNumber]
                SetColumnError("Für den Datentyp """ & Me.DataType.ToString & """ ist ein Standardwert nicht zulässig!", "DefaultValue")
                result = False
            Case Else
                Try
                    ' A conversion exception counts the same as a failed conversion, so validation
                    ' never throws here.
                    result = Me.DataType.CanParseToNetType(Me.DefaultValue)
                    If Not result Then
                        SetColumnError("Der Standardwert kann nicht in den Datentyp """ & Me.DataType.ToString & """ konvertiert werden!", "DefaultValue")
                    End If
                Catch ex As Exception
                    result = False
                    SetColumnError("Der Standardwert kann nicht in den Datentyp """ & Me.DataType.ToString & """ konvertiert werden!", "DefaultValue")
                End Try
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Checks the stored Key property, not a text passed in by the caller.
    ''' </summary>
    Private Function AnalyzeKey(ByVal validate As Boolean) As Boolean
        Return AnalyzeKey(Me.Key, validate)
    End Function

    ''' <summary>
    ''' Reads column 0's key list and reports its errors on Key. With validate False it also
    ''' applies the list: IsKey is cleared on key columns not listed, then set on every listed
    ''' column that exists. Only a saved column 0 of a composite key table is handled. Returns
    ''' False when the key list has errors.
    ''' </summary>
    Private Function AnalyzeKey(ByVal keyString As String, ByVal validate As Boolean) As Boolean
        Dim result As Boolean = True
        ' New columns are skipped, so a fresh column 0 can be saved before its key list is filled
        ' in.
        If MyBase.IsNew Then
            Return result
        End If
        If Me.Table Is Nothing Then
            Throw New InvalidOperationException(MyBase.Get("ExceptionAddColumnToTable"))
        End If
        ' Tables without a composite key have no list to check.
        If Not Me.Table.CompositeKey Then
            Return True
        End If
        ' Only column 0 carries the list. Every other column passes at once.
        If Me.Number <> 0 Then
            Return result
        End If
        Try
            ClearKeyErrorsInClm0()
            ' An empty list on column 0 is an error in both modes.
            If keyString Is Nothing OrElse String.IsNullOrEmpty(keyString) Then
                SetColumnError(MyBase.Get("ValitatingNoPrimaryKeyColumnsSelected"), "Key")
                result = False
                Return result
            End If
            ' No spaces are trimmed here, but TryParse and IsNumeric both accept surrounding
            ' spaces. For example, "2, 5" still gives 2 and 5.
            Dim keySplitter() As String = keyString.Split(","c)
            Dim clms As List(Of Column) =
                (From c As Column In Me.Table.Columns
                 Where c.IsKey
                 Select c
                 Order By c.Number).ToList
            ' Apply mode first unmarks every key column whose number is not in the list. Entries
            ' that cannot be parsed never match anything.
            If Not validate Then
                ' Zuerst diejenigen löschen, die nicht mehr in der liste sind
                For Each clm As Column In clms
                    Dim found As Boolean = False
                    For Each clmNrStr As String In keySplitter
                        Dim clmNr As Integer
                        If Integer.TryParse(clmNrStr, clmNr) AndAlso clmNr = clm.Number Then
                            found = True
                            Exit For
                        End If
                    Next
                    ' Each IsKey change may be reported through OnPropertyChanged, which rebuilds
                    ' column 0's list through SetKeyString.
                    If Not found Then
                        clm.IsKey = False
                    End If
                Next
            End If
            Dim errTxt As String = ""
            ' Every entry is checked for a numeric value and an existing column. Messages are
            ' gathered into one text separated by line breaks.
            For Each clmNrStr As String In keySplitter
                If IsNumeric(clmNrStr) Then
                    Dim clmNr As Integer = CInt(clmNrStr)
                    Dim clm As Column = Me.Table.Columns.Find(clmNr)
                    If clm Is Nothing Then
                        errTxt &= Format("ValidatingColumnNrNotExists", clmNrStr) & vbNewLine
                    Else
                        ' The same rules as SetKeyString, seen from the list. For example, "0,3"
                        ' reports that 0 may not be part of a composite key, and "3" alone reports
                        ' that a single key must be 0.
                        If clmNr = 0 And keySplitter.Length > 1 Then
                            errTxt &= MyBase.Get("ValidatingZeroColumnNotInCompositePrimaryKey") & vbNewLine
                        ElseIf clmNr <> 0 And keySplitter.Length = 1 Then
                            errTxt &= MyBase.Get("ValidatingPrimaryKeyMustBeZero") & vbNewLine
                        End If
                        ' In apply mode every listed column that exists is marked as key, even
                        ' when a rule message was produced for it.
                        If Not validate Then
                            clm.BeginEdit()
                            clm.IsKey = True
                            clm.EndEdit()
                        End If
                    End If
                Else
                    ' "?" marks a key part with no matching column, as written by
                    ' SetForeignKeyString. It is skipped without an error, while any other text is
                    ' reported as not a number.
                    If clmNrStr <> "?" Then
                        errTxt &= Format("ValidatingIsNotNumber", clmNrStr) & vbNewLine
                    End If
                End If
            Next
            ' All messages are attached to Key in one call, replacing the errors cleared at the
            ' start.
            If Not String.IsNullOrEmpty(errTxt) Then
                result = False
                SetColumnError(errTxt, "Key")
            End If
        Catch ex As Exception
            Throw
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Fills this column's Key with the numbers of the local columns that match the referenced
    ''' table's key columns. Returns True only when Key was written, and False for column 0, new
    ''' columns, a missing or non-composite referenced table, or an unset or unkeyed referenced
    ''' column.
    ''' </summary>
    Private Function SetForeignKeyString() As Boolean
        Dim result As Boolean = False
        If MyBase.IsNew Then
            Return result
        End If
        If Me.Table Is Nothing Then
            Throw New InvalidOperationException(MyBase.Get("ExceptionAddColumnToTable"))
        End If
        ' Column 0 keeps its own primary-key list and is never given a foreign-key string.
        If Me.Number = 0 Then
            Return result
        End If
        If Me.PKTableId <= 0 Then
            Return result
        End If
        If Me.PKTable Is Nothing OrElse Not Me.PKTable.CompositeKey Then
            Return False
        End If
        If Me.PKColumnId = 0 Then
            Return result
        End If
        ' A referenced column with a blank Key leaves this column's Key unchanged.
        If Me.PKColumn Is Nothing OrElse String.IsNullOrWhiteSpace(Me.PKColumn.Key) Then
            Return result
        End If
        Try
            ' The referenced table's key columns are taken in number order, so the positions in
            ' the result follow that order.
            Dim clms As List(Of Column) =
                (From c As Column In Me.PKTable.Columns
                 Where c.IsKey
                 Select c
                 Order By c.Number).ToList
            Dim keyString As New StringBuilder
            For Each keyColumn As Column In clms
                ' For a name with an underscore, only the part after the first underscore is
                ' matched, using FindByPartialName. For example, "Order_Id" looks for "Id".
                Dim underscoreIndex As Integer = keyColumn.Name.IndexOf("_"c)
                If underscoreIndex > -1 Then
                    Dim partName As String = keyColumn.Name.Substring(underscoreIndex + 1)
                    ' Each key column adds exactly one entry: the matched local number, or "?"
                    ' when nothing matches. For example, "Order_Id" matching local column 4 and
                    ' "Code" with no match give "4,?".
                    Dim matchedColumn As Column = Me.Table.Columns.FindByPartialName(partName)
                    If matchedColumn IsNot Nothing Then
                        If keyString.Length > 0 Then
                            keyString.Append(",")
                        End If
                        keyString.Append(matchedColumn.Number.ToString)
                    Else
                        If keyString.Length > 0 Then
                            keyString.Append(",")
                        End If
                        keyString.Append("?")
                    End If
                Else
                    ' A name without an underscore has to match a local column name through Find.
                    Dim matchedColumn As Column = Me.Table.Columns.Find(keyColumn.Name)
                    If matchedColumn IsNot Nothing Then
                        If keyString.Length > 0 Then
                            keyString.Append(",")
                        End If
                        keyString.Append(matchedColumn.Number.ToString)
                    Else
                        If keyString.Length > 0 Then
                            keyString.Append(",")
                        End If
                        keyString.Append("?")
                    End If
                End If
            Next
            ' Key is written inside BeginEdit and EndEdit like other programmatic edits.
            Me.BeginEdit()
            Me.Key = keyString.ToString
            Me.EndEdit()
            result = True
        Catch ex As Exception
            Throw
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Applies dependent changes after a property changes, then raises the base notification last,
    ''' so listeners see the already adjusted values.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName()> Optional ByVal propertyName As String = Nothing)
        ' While events are suppressed by a clone, a copy or a version save, no side effects run
        ' and only the base notification fires.
        If DBDefinitionFile.NoRunChangedEvent Then
            MyBase.OnPropertyChanged(propertyName)
            Return
        End If
        ' A detached column has no last version to read, so it skips the side effects as well.
        If Me.Table Is Nothing OrElse Me.Table.DBVersion Is Nothing OrElse Me.Table.DBVersion.DBDefinitionFile Is Nothing Then
            MyBase.OnPropertyChanged(propertyName)
            Return
        End If
        ' The last version's number is read for every change, even though only the Deleted branch
        ' uses it.
        Dim lVers As Integer = Me.Table.DBVersion.DBDefinitionFile.GetLastVersion.Number
        Select Case propertyName
            ' A type change resets size and scale to fit the new type. For example, switching to
            ' Decimal with size and scale 0 gives 19 and 4, while switching to VarChar with size 0
            ' gives 50 and scale 0.
            Case "DataType"
                Select Case Me.DataType
                    Case DataType.VarChar
                        If Me.Size = 0 Then
                            Me.Size = 50
                        End If
                        Me.Scale = 0
                    Case DataType.Image
                        ' Images are always stored with size -1, the "max" size that Validating
                        ' accepts.
                        Me.Size = -1
                        Me.Scale = 0
                    ' Decimal keeps an existing size and scale and only fills in values that are
                    ' zero.
                    Case DataType.Decimal
                        If Me.Size = 0 Then
                            Me.Size = 19
                        End If
                        If Me.Scale = 0 Then
                            Me.Scale = 4
                        End If
                    ' All other types carry no size or scale.
                    Case Else
                        Me.Size = 0
                        Me.Scale = 0
                End Select
                OnPropertyChanged("DataTypeAsString")
            Case "Size"
                ' Any size given to an image column is forced back to -1.
                If Me.DataType = DataType.Image Then
                    Me.Size = -1
                End If
                OnPropertyChanged("DataTypeAsString")
            Case "Scale"
                OnPropertyChanged("DataTypeAsString")
            ' Marking or unmarking a key column rebuilds column 0's key list.
            Case "IsKey"
                SetKeyString()
            ' Editing the list applies it, so the IsKey flags follow the text.
            Case "Key"
                AnalyzeKey(False)
            Case "Deleted"
                ' Deleting or restoring a column moves its version up to the last version. A newer
                ' version stamp is never lowered.
                If Me.Version < lVers Then
                    Me.Version = lVers
                End If
            Case "PKTableId"
                ' Clearing the referenced table also clears the referenced column.
                If Me.PKTableId <= 0 Then
                    Me.PKColumnId = 0
                End If
            Case "PKColumnId"
                ' Clearing the referenced column empties Key. Choosing one rebuilds Key from the
                ' referenced table's key columns.
                If Me.PKColumnId = 0 Then
                    Me.Key = ""
                Else
                    SetForeignKeyString()
                End If
        End Select
        MyBase.OnPropertyChanged(propertyName)
    End Sub

    ''' <summary>
    ''' Takes the snapshot before the first change since the last accept. It is skipped during
    ''' cloning, which avoids a clone inside a clone.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanging(<System.Runtime.CompilerServices.CallerMemberName()> Optional ByVal propertyName As String = Nothing)
        If cloningInProgress Then
            Return
        End If
        ' Only the first change takes a snapshot, so the snapshot holds the state from before the
        ' whole series of edits.
        If origColumn Is Nothing Then
            origColumn = DirectCast(MyClass.Clone, Column)
        End If
        ' The base notification is suppressed together with change events, but the snapshot is
        ' still taken.
        If Not DBDefinitionFile.NoRunChangedEvent Then
            MyBase.OnPropertyChanging(propertyName)
        End If
    End Sub

#Region " Equals "

    ''' <summary>
    ''' Objects of another runtime type are never equal, even subclasses of Column.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse Not Me.GetType.Equals(obj.GetType) Then
            Return False
        End If
        Return Me.Equals(DirectCast(obj, Column))
    End Function

    ''' <summary>
    ''' Two columns are equal when their numbers match and their names match case-insensitively. Id,
    ''' table and every other property are ignored.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As Column) As Boolean Implements IEquatable(Of Column).Equals
        If other Is Nothing Then
            Return False
        End If
        If Me.Number <> other.Number Then
            Return False
        End If
        ' Name is read from the keyed store with an empty-string default.
        Return Me.Name.Equals(other.Name, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Unlike Object.Equals, this returns False when both arguments are Nothing.
    ''' </summary>
    Public Shared Overloads Function Equals(ByVal a As Object, ByVal b As Object) As Boolean
        If a Is Nothing Then
            Return False
        End If
        Return a.Equals(b)
    End Function

#End Region ' Equals

#Region " HashCode "

    ''' <summary>
    ''' Hashes the number followed by the upper-cased name, for example "3ID" for 3 and "id", which
    ''' matches the case-insensitive Equals. Number 31 with "ID" gives the same text; such columns
    ''' are unequal but share a hash.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Dim result As String = Me.Number.ToString(CultureInfo.InvariantCulture)
        If Me.Name IsNot Nothing Then
            result &= Me.Name.ToUpperInvariant
        End If
        Return result.GetHashCode
    End Function

#End Region ' HashCode

#Region " Compare "

    ''' <summary>
    ''' Nothing sorts before any column. Columns are ordered by number, then by name ignoring case.
    ''' </summary>
    Public Shared Function Compare(ByVal a As Column, ByVal b As Column) As Integer
        If a Is Nothing Then
            If b Is Nothing Then
                Return 0
            Else
                Return -1
            End If
        End If
        If b Is Nothing Then
            Return 1
        End If
        ' Compares numbers first, so 2 sorts before 10 regardless of name.
        Dim resI As Integer = a.Number.CompareTo(b.Number)
        If resI <> 0 Then
            Return resI
        End If
        Return String.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase)
    End Function

#Region " Operators "

    ''' <summary>
    ''' Two Nothing values are equal. Otherwise the instance Equals decides.
    ''' </summary>
    Public Shared Operator =(ByVal objA As Column, ByVal objB As Column) As Boolean
        If objA Is Nothing Then
            Return objB Is Nothing
        End If
        Return objA.Equals(objB)
    End Operator

    Public Shared Operator <>(ByVal objA As Column, ByVal objB As Column) As Boolean
        If objA Is Nothing Then
            Return objB IsNot Nothing
        End If
        Return Not objA.Equals(objB)
    End Operator

    ''' <summary>
    ''' Nothing is less than any column and not less than Nothing, which matches Compare.
    ''' </summary>
    Public Shared Operator <(ByVal objA As Column, ByVal objB As Column) As Boolean
        If objA Is Nothing Then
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
    ''' Mirror of the less-than operator: any column is greater than Nothing.
    ''' </summary>
    Public Shared Operator >(ByVal objA As Column, ByVal objB As Column) As Boolean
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

#End Region ' Operators

    ''' <summary>
    ''' Delegates to the shared Compare, so sorting and the operators agree.
    ''' </summary>
    Public Function CompareTo(ByVal other As Column) As Integer Implements IComparable(Of Column).CompareTo
        Return Compare(Me, other)
    End Function

#End Region ' Compare

#Region " ICloneable "

    ''' <summary>
    ''' Makes a deep copy by writing this column to XML in memory and reading it back. The copy is
    ''' attached to the same table and starts with no pending changes.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        ' A clone already running anywhere returns Nothing. Callers such as SaveChangesIntoVersion
        ' check for that.
        If cloningInProgress Then
            Return Nothing
        End If
        cloningInProgress = True
        Dim clonedColumn As Column
        ' Remembers whether this column had pending changes, so that state can be put back after
        ' the copy is made.
        Dim hadChanges As Boolean = Me.HasChanges
        Dim oldNoRunChangedEvent As Boolean = DBDefinitionFile.NoRunChangedEvent
        DBDefinitionFile.NoRunChangedEvent = True
        Using stream As New System.IO.MemoryStream()
            ' Uses the definition file's writer settings, so the copy goes through the same XML
            ' form as saved files. Members marked XmlIgnore, such as Table, are not copied this
            ' way.
            Dim writer As Xml.XmlWriter = Xml.XmlWriter.Create(stream, DBDefinitionFile.GetXmlWriterSettings)
            Dim serializer As New XmlSerializer(GetType(Column))
            serializer.Serialize(writer, Me)
            stream.Seek(0, System.IO.SeekOrigin.Begin)
            Dim reader As New Xml.XmlTextReader(stream)
            clonedColumn = DirectCast(serializer.Deserialize(reader), Column)
        End Using
        ' The table relation is not part of the XML, so it is set again on the copy.
        If Me.Table IsNot Nothing Then
            clonedColumn.SetTable(Me.Table)
        End If
        ' The copy starts with no pending changes and no snapshot.
        clonedColumn.AcceptChanges()
        ' If this column had pending changes before the copy, it is marked as changed again, so
        ' cloning leaves that state as it was.
        If hadChanges Then
            SetHasChanges()
        End If
        DBDefinitionFile.NoRunChangedEvent = oldNoRunChangedEvent
        cloningInProgress = False
        Return clonedColumn
    End Function

#End Region ' ICloneable

#End Region ' Methods

End Class
