' Models foreign-key relations between tables of a database definition: each Relation refers to a
' primary-key table and a foreign-key table by id, and holds a RelationColumns list that pairs
' primary-key and foreign-key column ids. Back-references are pushed down on insertion and through
' SetDBDefinition and SetRelation. Inserting into Relations hands the owning definition file to
' each relation, and inserting into RelationColumns hands the owning relation to each column.
' Table objects are looked up lazily from the definition's LastVersionWithAllTables and cached
' until the matching id changes. Equality, hashing and ordering of relations all derive from a
' unique code built from the table and column ids. Cloning round-trips through XML serialization.
Imports System.IO
Imports Atus.Core
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text
Imports System.Runtime.CompilerServices
Imports Atus.Core.Extensions


#Region "Collections"

''' <summary>
''' Pairs of primary-key and foreign-key column ids for one relation; the owner given to the
''' constructor is required and is the value handed to each column.
''' </summary>
<Serializable()> _
<System.Xml.Serialization.XmlType()> _
Public Class RelationColumns
    Inherits BaseObjects(Of RelationColumn)

    ''' <summary>
    ''' The owner handed to every inserted column; it is replaced only through SetRelation.
    ''' </summary>
    Private _relation As Relation
    Friend Sub New(ByVal relation As Relation)

        If relation Is Nothing Then
            Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "relation")
        End If

        _relation = relation
    End Sub

#Region "Property's"

    <XmlIgnore()>
    Default Public ReadOnly Property Item(ByVal pkColumnId As Integer, ByVal fkColumnId As Integer) As RelationColumn
        Get
            ' The lookup needs both ids to match and returns Nothing instead of throwing when no
            ' pair matches.
            Return Me.Find(pkColumnId, fkColumnId)
        End Get
    End Property

    <System.Xml.Serialization.XmlIgnore()> _
    <Browsable(False)> _
    <[ReadOnly](True)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Relation), "DisplayName"), SRDescription(GetType(Relation), "Description")> _
    Public ReadOnly Property Relation() As Relation
        Get
            Return _relation
        End Get
    End Property

#End Region
#Region "Methods"

    ''' <summary>
    ''' Rejects Nothing and the very same object already in the list; the check is by reference, so
    ''' another object carrying identical ids still passes.
    ''' </summary>
    Public Overloads Sub Add(ByVal relationColumn As RelationColumn)

        If relationColumn Is Nothing Then
            Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "relationColumn")
        End If
        If Me.Exists(relationColumn) Then
            Throw New ArgumentException("Die Version """ & relationColumn.ToString() & """ wurde der Liste bereits hinzugefügt!", "relationColumn")
        End If

        MyBase.Add(relationColumn)
    End Sub
    ''' <summary>
    ''' A linear scan that returns the first pair matching both ids.
    ''' </summary>
    Private Function Find(ByVal pkColumnId As Integer, ByVal fkColumnId As Integer) As RelationColumn
        For Each itm In Me
            If itm.PkColumnId = pkColumnId And itm.FkColumnId = fkColumnId Then
                Return itm
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Reports whether another entry, not the one at excludeIndex, already uses the same id pair;
    ''' passing an item's own Index checks it against the rest without matching itself.
    ''' </summary>
    Friend Overloads Function Exists(ByVal pkColumnId As Integer, ByVal fkColumnId As Integer, ByVal excludeIndex As Integer) As Boolean
        For Each itm In Me
            If itm.PkColumnId = pkColumnId And itm.FkColumnId = fkColumnId And itm.Index <> excludeIndex Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Compares by reference, not by id values.
    ''' </summary>
    Public Overloads Function Exists(ByVal relationColumn As RelationColumn) As Boolean
        For Each itm In Me
            If itm Is relationColumn Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Replaces the owner and re-points every current column to it, so the list and its items agree
    ''' after a swap; Nothing throws ArgumentNullException here, unlike the ArgumentException from
    ''' the constructor.
    ''' </summary>
    Friend Sub SetRelation(ByVal relation As Relation)

        If relation Is Nothing Then
            Throw New ArgumentNullException("relation")
        End If

        _relation = relation
        For Each itm In Me
            itm.SetRelation(_relation)
        Next
    End Sub

#End Region
#Region "Protected"

    ''' <summary>
    ''' Runs before the item reaches the base list, so each column inserted this way already knows
    ''' its relation.
    ''' </summary>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As RelationColumn)
        item.SetRelation(_relation)
        MyBase.InsertItem(index, item)
    End Sub

#End Region

End Class

''' <summary>
''' Collection of relations tied to one definition file; the file is required and is handed to each
''' relation on insert.
''' </summary>
<Serializable()> _
<System.Xml.Serialization.XmlType()> _
Public Class Relations
    Inherits BaseObjects(Of Relation)

    Friend Sub New(ByVal dbDefinition As DBDefinitionFile)

        If dbDefinition Is Nothing Then
            Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "dbDefinition")
        End If

        _dbDefinition = dbDefinition
    End Sub

    ''' <summary>
    ''' Builds a filtered view from originalList. The base call has to come first, so the null check
    ''' follows it, and then every item in the view is re-pointed to dbDefinition.
    ''' </summary>
    Friend Sub New(ByVal dbDefinition As DBDefinitionFile, ByVal originalList As Relations, ByVal filteredCollection As IEnumerable(Of Relation))
        MyBase.New(originalList, filteredCollection)
        If dbDefinition Is Nothing Then
            Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "dbDefinition")
        End If
        SetDBDefinition(dbDefinition)
    End Sub


#Region "Property's"

    <XmlIgnore()> _
    Default Public ReadOnly Property Item(ByVal name As String) As Relation
        Get
            ' Name lookup ignores case under the current culture; a blank name or no match gives
            ' Nothing.
            Return FindByName(name)
        End Get
    End Property

    <System.Xml.Serialization.XmlIgnore()> _
        <Browsable(False)> _
        <[ReadOnly](True)> _
        <SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(DBDefinitionFile), "DisplayName"), SRDescription(GetType(DBDefinitionFile), "Description")> _
        Public ReadOnly Property DBDefinitionFile() As DBDefinitionFile 'Verweis auf die Tabellendefinitionen (Vater!)
        Get
            Return _dbDefinition
        End Get
    End Property

#End Region
#Region "Methods"

    ''' <summary>
    ''' Duplicates are detected with the overloaded = operator, which compares unique codes. A
    ''' distinct object that links the same tables through the same column ids is therefore
    ''' rejected.
    ''' </summary>
    Public Overloads Sub Add(ByVal relation As Relation)

        If relation Is Nothing Then
            Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "relation")
        End If
        If Me.Exists(relation) Then
            Throw New ArgumentException("Die Relation """ & relation.ToString() & """ wurde der Liste bereits hinzugefügt!", "relation")
        End If

        MyBase.Add(relation)
    End Sub

    ''' <summary>
    ''' Matches the text produced by GetUniqueCode, such as "3;5;4;7", ignoring case; blank input
    ''' gives Nothing.
    ''' </summary>
    Public Function FindByUniqueCode(ByVal code As String) As Relation
        If String.IsNullOrWhiteSpace(code) Then Return Nothing
        Return Me.Where(Function(itm) String.Equals(itm.GetUniqueCode(), code, StringComparison.OrdinalIgnoreCase)).FirstOrDefault()
    End Function
    Private Function FindByName(ByVal name As String) As Relation
        If String.IsNullOrWhiteSpace(name) Then Return Nothing
        Return Me.Where(Function(itm) String.Equals(itm.Name, name, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault()
    End Function
    ''' <summary>
    ''' Name clash test used by Relation.Validating: names are compared after ToUpperInvariant, and
    ''' the entry at excludeIndex is skipped. A Nothing or empty name never clashes. The culture
    ''' used here differs from the name indexer.
    ''' </summary>
    Friend Overloads Function Exists(ByVal name As String, ByVal excludeIndex As Integer) As Boolean
        If name Is Nothing OrElse String.IsNullOrEmpty(name) Then
            Return False
        End If
        For Each itm In Me
            If itm.Name.ToUpperInvariant() = name.ToUpperInvariant() And itm.Index <> excludeIndex Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Uses the overloaded =, so this is equality by unique code, not by reference.
    ''' </summary>
    Public Overloads Function Exists(ByVal relation As Relation) As Boolean
        For Each itm In Me
            If itm = relation Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Re-points the collection and every relation it currently holds to a new definition file.
    ''' </summary>
    Friend Sub SetDBDefinition(ByVal dbDefinition As DBDefinitionFile)

        If dbDefinition Is Nothing Then
            Throw New ArgumentNullException("dbDefinition")
        End If

        _dbDefinition = dbDefinition

        For Each itm In Me
            itm.SetDBDefinition(_dbDefinition)
        Next
    End Sub

#End Region
#Region "Protected"

    ''' <summary>
    ''' Gives each inserted relation the collection's definition file before the base insert.
    ''' </summary>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Relation)
        item.SetDBDefinition(_dbDefinition)
        MyBase.InsertItem(index, item)
    End Sub

#End Region
#Region "Private"

    Private _dbDefinition As DBDefinitionFile

#End Region

End Class

#End Region


''' <summary>
''' One relation between a primary-key table and a foreign-key table, stored by id. Plain values
''' live in the base object's data store through GetData and SetData, and linked objects live in its
''' relation-object store.
''' </summary>
<Serializable(), XmlType()> _
<DefaultProperty("Name")> _
<SRDisplayName(GetType(Relation), "DisplayName"), SRDescription(GetType(Relation), "Description")> _
Public Class Relation
    Inherits BaseObject
    Implements IComparable(Of Relation)
    Implements IComboBoxSource
    Implements ICloneable

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Attaches to a definition file at once. The parameterless constructor, which XmlSerializer
    ''' needs, leaves the relation unattached until SetDBDefinition is called, as Clone does.
    ''' </summary>
    Friend Sub New(ByVal dbDefinition As DBDefinitionFile)
        SetDBDefinition(dbDefinition)

    End Sub

#Region "Property's"

    <XmlAttribute(), Browsable(True), DefaultValue("")> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Relation), "NameDisplayName"), SRDescription(GetType(Relation), "NameDescription")> _
    Public Property Name() As String
        Get
            Return Me.GetData("Name", "")
        End Get
        Set(ByVal value As String)
            Me.SetData("Name", value)
        End Set
    End Property

    <XmlAttribute(), Browsable(True), DefaultValue(0)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Relation), "PkTableIdDisplayName"), SRDescription(GetType(Relation), "PkTableIdDescription")> _
    Public Property PkTableId() As Integer
        Get
            Return Me.GetData("PkTableId", 0)
        End Get
        Set(ByVal value As Integer)
            Me.SetData("PkTableId", value)
        End Set
    End Property

    <XmlAttribute(), Browsable(True), DefaultValue(0)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Relation), "FkTableIdDisplayName"), SRDescription(GetType(Relation), "FkTableIdDescription")> _
    Public Property FkTableId() As Integer
        Get
            Return Me.GetData("FkTableId", 0)
        End Get
        Set(ByVal value As Integer)
            Me.SetData("FkTableId", value)
        End Set
    End Property

    <XmlAttribute(), Browsable(True), DefaultValue(0)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Relation), "DependencyDataActionDisplayName"), SRDescription(GetType(Relation), "DependencyDataActionDescription")> _
    Public Property DependencyDataAction() As DependencyUpdateAction
        Get
            Return Me.GetData("DependencyDataAction", DependencyUpdateAction.None)
        End Get
        Set(ByVal value As DependencyUpdateAction)
            Me.SetData("DependencyDataAction", value)
        End Set
    End Property

    <XmlElement(GetType(RelationColumns))> _
    <Browsable(False)> _
    <[ReadOnly](False)> _
    <ExportToAttribute(ExportTo.XML)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Relation), "RelationFieldsDisplayName"), SRDescription(GetType(Relation), "RelationFieldsDescription")> _
    Public ReadOnly Property RelationColumns() As RelationColumns
        Get
            ' Created on first read with this relation as owner, so the columns inserted into it
            ' receive this relation; XmlSerializer fills the collection returned here when
            ' reading.
            If Me.GetRelObject(Of RelationColumns)("RelationColumns") Is Nothing Then
                Me.SetRelObject("RelationColumns", New RelationColumns(Me))
            End If
            Return Me.GetRelObject(Of RelationColumns)("RelationColumns")
        End Get
    End Property


    <XmlIgnore()> _
        <Browsable(False)> _
        <[ReadOnly](True)> _
        Public ReadOnly Property PkTable() As Table
        Get
            ' Looked up lazily by PkTableId in the definition's LastVersionWithAllTables and then
            ' cached. It returns Nothing while the relation is unattached or that version is
            ' missing. A failed lookup is retried on the next read because the cache stays empty.
            If GetRelObject(Of Table)("PkTable") Is Nothing Then
                If Me.DBDefinitionFile Is Nothing Then
                    Return Nothing
                End If
                If Me.DBDefinitionFile.LastVersionWithAllTables Is Nothing Then
                    Return Nothing
                End If
                Me.SetRelObject("PkTable", Me.DBDefinitionFile.LastVersionWithAllTables.Tables.ItemById(PkTableId))
            End If
            Return GetRelObject(Of Table)("PkTable")
        End Get
    End Property
    <XmlIgnore()> _
        <Browsable(False)> _
        <[ReadOnly](True)> _
        Public ReadOnly Property FkTable() As Table
        Get
            ' Same lazy lookup and cache as PkTable, keyed by FkTableId; OnPropertyChanged clears
            ' it when FkTableId changes.
            If GetRelObject(Of Table)("FkTable") Is Nothing Then
                If Me.DBDefinitionFile Is Nothing Then
                    Return Nothing
                End If
                If Me.DBDefinitionFile.LastVersionWithAllTables Is Nothing Then
                    Return Nothing
                End If
                Me.SetRelObject("FkTable", Me.DBDefinitionFile.LastVersionWithAllTables.Tables.ItemById(FkTableId))
            End If
            Return GetRelObject(Of Table)("FkTable")
        End Get
    End Property
    <XmlIgnore()> _
        <Browsable(False)> _
        <[ReadOnly](True)> _
        <SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(DBDefinitionFile), "DisplayName"), SRDescription(GetType(DBDefinitionFile), "Description")> _
        Public ReadOnly Property DBDefinitionFile() As DBDefinitionFile 'Verweis auf die Tabellendefinitionen (Vater!)
        Get
            ' Filled only by SetDBDefinition; it stays Nothing for a relation built with the
            ' parameterless constructor.
            Return GetRelObject(Of DBDefinitionFile)("DBDefinitionFile")
        End Get
    End Property
    <XmlIgnore()> _
        <Browsable(False)> _
        <[ReadOnly](True)> _
        <SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Relation), "FkColumnInfoDisplayName"), SRDescription(GetType(Relation), "FkColumnInfoDescription")> _
        <DefaultValue("")> _
      Public ReadOnly Property FkColumnInfo() As String
        Get
            Return GetColumnInfo(False, False)
        End Get
    End Property
    <XmlIgnore()> _
        <Browsable(False)> _
        <[ReadOnly](True)> _
        <SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Relation), "PkColumnInfoDisplayName"), SRDescription(GetType(Relation), "PkColumnInfoDescription")> _
        <DefaultValue("")> _
      Public ReadOnly Property PkColumnInfo() As String
        Get
            Return GetColumnInfo(True, False)
        End Get
    End Property
    <XmlIgnore()> _
        <Browsable(False)> _
        <[ReadOnly](True)> _
        <SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Relation), "FkColumnInfoWithCaptionDisplayName"), SRDescription(GetType(Relation), "FkColumnInfoWithCaptionDescription")> _
        <DefaultValue("")> _
      Public ReadOnly Property FkColumnInfoWithCaption() As String
        Get
            Return GetColumnInfo(False, True)
        End Get
    End Property
    <XmlIgnore()> _
        <Browsable(False)> _
        <[ReadOnly](True)> _
        <SRCategory(GetType(ResMngr), "CategoryGeneral"), SRDisplayName(GetType(Relation), "PkColumnInfoWithCaptionDisplayName"), SRDescription(GetType(Relation), "PkColumnInfoWithCaptionDescription")> _
        <DefaultValue("")> _
      Public ReadOnly Property PkColumnInfoWithCaption() As String
        Get
            Return GetColumnInfo(True, True)
        End Get
    End Property

    ''' <summary>
    ''' The combo box shows the name and binds the Id.
    ''' </summary>
    Public ReadOnly Property CboDisplayMember() As String Implements IComboBoxSource.CboDisplayMember
        Get
            Return Name
        End Get
    End Property

    Public ReadOnly Property CboValueMember() As Object Implements IComboBoxSource.CboValueMember
        Get
            Return Me.Id
        End Get
    End Property

#End Region
#Region "Methods"

    Public Overrides Function ToString() As String
        If Me.Name Is Nothing OrElse String.IsNullOrEmpty(Me.Name) Then
            Return ""
        End If

        Return Me.Name
    End Function

    ''' <summary>
    ''' Builds the identity key: PkTableId, each PkColumnId, FkTableId, then each FkColumnId, joined
    ''' by ";". The table id is appended first, so the length check is always true and every later
    ''' value gets a separator. Example: PkTableId 3, pairs (5,7) and (6,8), FkTableId 4 give
    ''' "3;5;6;4;7;8". The order of the columns in the list therefore changes the code.
    ''' </summary>
    Public Function GetUniqueCode() As String
        Dim sb As New StringBuilder()
        sb.Append(PkTableId)
        For Each itm In Me.RelationColumns
            If sb.Length > 0 Then sb.Append(";")
            sb.Append(itm.PkColumnId)
        Next
        If sb.Length > 0 Then sb.Append(";")
        sb.Append(FkTableId)
        For Each itm In Me.RelationColumns
            If sb.Length > 0 Then sb.Append(";")
            sb.Append(itm.FkColumnId)
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Joins the chosen side's column names with ", " and adds " (Caption)" when withCaption is
    ''' set; with no columns it returns the NoColumnsExists text. A pair whose column does not
    ''' resolve adds nothing, but a separator still follows it: names A, unresolved, C give "A, ,
    ''' C".
    ''' </summary>
    Public Function GetColumnInfo(ByVal returnPkCol As Boolean, ByVal withCaption As Boolean) As String
        Dim sb As New StringBuilder()
        If Me.RelationColumns.Count = 0 Then
            sb.Append(Me.Get("NoColumnsExists"))
        Else
            For Each itm In Me.RelationColumns
                If sb.Length > 0 Then sb.Append(", ")

                If returnPkCol Then
                    If itm.PkColumn IsNot Nothing Then
                        sb.Append(itm.PkColumn.Name)
                        If withCaption Then
                            sb.Append(" (")
                            sb.Append(itm.PkColumn.Caption)
                            sb.Append(")")
                        End If
                    End If
                Else
                    If itm.FkColumn IsNot Nothing Then
                        sb.Append(itm.FkColumn.Name)
                        If withCaption Then
                            sb.Append(" (")
                            sb.Append(itm.FkColumn.Caption)
                            sb.Append(")")
                        End If
                    End If
                End If
            Next
        End If
        Return sb.ToString()
    End Function

#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' Sort key from the pairs ordered by foreign column Number, then PkColumnId, each padded to
    ''' four digits. Number 2 with PkColumnId 15 gives "0002/0015", and no columns gives "0000". The
    ''' FkColumn of every pair must resolve, since its Number is read. The padding keeps text order
    ''' equal to numeric order up to 9999.
    ''' </summary>
    Friend Function GetColIds4Sort() As String
        Dim sb As New StringBuilder()
        If Me.RelationColumns.Count = 0 Then
            sb.Append("0000")
        Else
            For Each itm In Me.RelationColumns.OrderBy(Function(itm1) itm1.FkColumn.Number).ThenBy(Function(itm1) itm1.PkColumnId)
                If sb.Length > 0 Then sb.Append(";")
                sb.Append(itm.FkColumn.Number.ToString("0000"))
                sb.Append("/")
                sb.Append(itm.PkColumnId.ToString("0000"))
            Next
        End If
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Stores the owning file in the relation-object store under "DBDefinitionFile", where the
    ''' DBDefinitionFile property reads it.
    ''' </summary>
    Friend Sub SetDBDefinition(ByVal dbDefinition As DBDefinitionFile)

        If dbDefinition Is Nothing Then
            Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "dbDefinition")
        End If

        Me.SetRelObject("DBDefinitionFile", dbDefinition, True)
    End Sub

#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' Fails on an empty name. Otherwise, when the relation is attached, it fails if another
    ''' relation in the file has the same name ignoring case, with its own Index excluded. Errors
    ''' are recorded against the Name column through SetColumnError.
    ''' </summary>
    Protected Overrides Function Validating() As Boolean
        Dim result As Boolean = True

        If Me.Name Is Nothing OrElse String.IsNullOrEmpty(Me.Name) Then
            result = False
            Me.SetColumnError("Der Name darf nicht leer sein!", "Name")
        ElseIf DBDefinitionFile IsNot Nothing Then
            If DBDefinitionFile.Relations.Exists(Name, Index) Then
                result = False
                Me.SetColumnError("Der Name """ & Name & """ wird bereits verwendet!", "Name")
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' While the file's NoRunChangedEvent is set, no change is raised at all, including for
    ''' propertyName itself. Otherwise a change to PkTableId or FkTableId first drops the cached
    ''' table and raises a change for PkTable or FkTable, then raises the change for the id.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        If Not DBDefinitionFile.NoRunChangedEvent Then
            Select Case propertyName
                Case "PkTableId"
                    SetRelObject("PkTable", Nothing)
                    MyBase.OnPropertyChanged("PkTable")
                Case "FkTableId"
                    SetRelObject("FkTable", Nothing)
                    MyBase.OnPropertyChanged("FkTable")
            End Select
            MyBase.OnPropertyChanged(propertyName)
        End If
    End Sub

#End Region

#Region "Override Equals really compare"

    ''' <summary>
    ''' Two relations are equal when their unique codes match, so equality depends on table and
    ''' column ids and not on Name or Id.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse Not Me.GetType().Equals(obj.GetType()) Then
            Return False
        Else
            Dim other As Relation = DirectCast(obj, Relation)
            Return String.Equals(Me.GetUniqueCode(), other.GetUniqueCode(), StringComparison.OrdinalIgnoreCase)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Upper-cased so that the hash agrees with the case-insensitive comparison in Equals.
        Return Me.GetUniqueCode().ToUpperInvariant().GetHashCode()
    End Function

    ''' <summary>
    ''' Nothing sorts before any relation. Relations that are not Nothing compare their unique codes
    ''' as text, not as numbers: "10;1;2;1" sorts before "3;1;2;1" because "1" precedes "3".
    ''' </summary>
    Public Overloads Shared Function Compare(ByVal a As Relation, ByVal b As Relation) As Integer
        If a Is Nothing Then
            If b Is Nothing Then
                Return 0
            Else
                Return -1
            End If
        Else
            If b Is Nothing Then
                Return 1
            Else
                Return String.Compare(a.GetUniqueCode(), b.GetUniqueCode(), StringComparison.OrdinalIgnoreCase)
            End If
        End If
    End Function

#End Region
#Region "Operator Overloads"

    ''' <summary>
    ''' Two Nothing operands are equal.
    ''' </summary>
    Public Shared Operator =(ByVal objA As Relation, ByVal objB As Relation) As Boolean
        If objA Is Nothing Then Return objB Is Nothing
        ' Delegates to Equals, so = compares unique codes rather than references.
        Return objA.Equals(objB)
    End Operator

    Public Shared Operator <>(ByVal objA As Relation, ByVal objB As Relation) As Boolean
        If objA Is Nothing Then Return objB IsNot Nothing
        Return Not objA.Equals(objB)
    End Operator

    ''' <summary>
    ''' A left Nothing is less than any relation, but not less than another Nothing.
    ''' </summary>
    Public Shared Operator <(ByVal objA As Relation, ByVal objB As Relation) As Boolean
        If objA Is Nothing Then Return objB IsNot Nothing
        If objB Is Nothing Then Return False
        If objA.CompareTo(objB) < 0 Then Return True

        Return False
    End Operator

    ''' <summary>
    ''' Any relation is greater than a right Nothing; Nothing is not greater than Nothing.
    ''' </summary>
    Public Shared Operator >(ByVal objA As Relation, ByVal objB As Relation) As Boolean
        If objB Is Nothing Then Return objA IsNot Nothing
        If objA Is Nothing Then Return False
        If objA.CompareTo(objB) > 0 Then Return True

        Return False
    End Operator

    Public Function CompareTo(other As Relation) As Integer Implements IComparable(Of Relation).CompareTo
        Return Compare(Me, other)
    End Function

#End Region
#Region "Implementation of ICloneable"

    ''' <summary>
    ''' Clones the instance
    ''' </summary>
    ''' <returns>A cloned object with a full copy of all elements, assigned to the same definition file</returns>
    Public Function Clone() As Object Implements ICloneable.Clone
        ' Change events are suppressed while the copy is built, then the previous flag value
        ' is restored rather than simply set to False, also when the copy fails.
        Dim oldNoRunChangedEvent As Boolean = DBDefinitionFile.NoRunChangedEvent
        DBDefinitionFile.NoRunChangedEvent = True
        'Clone the relation
        Dim relation As Relation
        Try
            Using stream As New MemoryStream()
                ' The relation is written to memory as XML with the file's writer settings and
                ' read back as a new object. Members marked XmlIgnore do not travel, including the
                ' definition file and the cached tables.
                Dim writer As XmlWriter = XmlWriter.Create(stream, DBDefinitionFile.GetXmlWriterSettings())
                Dim formatter As XmlSerializer = New XmlSerializer(GetType(Relation))
                formatter.Serialize(writer, Me)
                ' Rewinds to the start so that reading begins at the written XML.
                stream.Seek(0, SeekOrigin.Begin)
                relation = DirectCast(formatter.Deserialize(New XmlTextReader(stream)), Relation)
            End Using
            ' Reattaches the copy to the source's file, since that back-reference is lost in the
            ' round trip, then marks the copy as unchanged.
            relation.SetDBDefinition(Me.DBDefinitionFile)
            relation.AcceptChanges()
        Finally
            DBDefinitionFile.NoRunChangedEvent = oldNoRunChangedEvent
        End Try
        Return relation
    End Function

#End Region

End Class


''' <summary>
''' Defines a result for the searching algorithm.
''' </summary>
Public Class SearchResult

    ''' <summary>
    ''' Immutable holder: the values are set once here and exposed only through read-only
    ''' properties.
    ''' </summary>
    Public Sub New(ByVal propertyName As String, ByVal value As Object, ByVal objectType As SearchResultTypes, ByVal parent As Object)
        _propertyName = propertyName
        _object = value
        _type = objectType
        _parent = parent
    End Sub
    Private _propertyName As String
    Private _object As Object
    Private _type As SearchResultTypes
    Private _parent As Object

    Public ReadOnly Property PropertyName() As String
        Get
            Return _propertyName
        End Get
    End Property

    Public ReadOnly Property [Object]() As Object
        Get
            Return _object
        End Get
    End Property

    Public ReadOnly Property ObjectType() As SearchResultTypes
        Get
            Return _type
        End Get
    End Property

    Public ReadOnly Property Parent() As Object
        Get
            Return _parent
        End Get
    End Property

End Class
