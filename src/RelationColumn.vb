' Represents one column pairing inside a Relation: the id of a column in the relation's PK table
' and the id of a column in its FK table. The Column objects are resolved lazily from those ids
' through the relation's tables and cached as related objects; OnPropertyChanged drops a cached
' column whenever its id changes, so the next read resolves it again. Validating requires both ids
' to be positive and the pair to be unique among the relation's RelationColumns. Equality, hashing
' and ordering all use the id pair, PK first, and Clone copies through an XML round trip while
' change handling is suppressed.
Imports Ixtelix.Core

<Serializable, Xml.Serialization.XmlType, _
 ComponentModel.DefaultProperty("Name"), _
 SRDisplayName(GetType(RelationColumn), "DisplayName"), _
 SRDescription(GetType(RelationColumn), "Description")> _
Public Class RelationColumn
    Inherits BaseObject
    Implements IComparable(Of RelationColumn)
    Implements IComboBoxSource
    Implements ICloneable

#Region " Constructors "

    ''' <summary>
    ''' The required ParameterlessConstructor in Serializeable Objects
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Internal Constructor that it usable in the same Library
    ''' </summary>
    ''' <param name="relation">Relation</param>
    Friend Sub New(relation As Relation)
        ' Binds the new pairing to its relation at once; SetRelation throws on Nothing.
        Me.SetRelation(relation)
    End Sub

#End Region

#Region " Properties "

    <Xml.Serialization.XmlAttribute, _
     ComponentModel.Browsable(True), _
     ComponentModel.DefaultValue(0), _
     SRCategory(GetType(ResMngr), "CategoryGeneral"), _
     SRDisplayName(GetType(RelationColumn), "PkColumnIdDisplayName"), _
     SRDescription(GetType(RelationColumn), "PkColumnIdDescription")> _
    Public Property PkColumnId() As Integer
        Get
            ' Only the id is stored; 0 means unset, which Validating rejects.
            Return Me.GetData(Of Integer)("PkColumnId", 0)
        End Get
        Set(value As Integer)
            Me.SetData("PkColumnId", value)
        End Set
    End Property

    <Xml.Serialization.XmlAttribute, _
     ComponentModel.Browsable(True), _
     ComponentModel.DefaultValue(0), _
     SRCategory(GetType(ResMngr), "CategoryGeneral"), _
     SRDisplayName(GetType(RelationColumn), "FkColumnIdDisplayName"), _
     SRDescription(GetType(RelationColumn), "FkColumnIdDescription")> _
    Public Property FkColumnId() As Integer
        Get
            Return Me.GetData(Of Integer)("FkColumnId", 0)
        End Get
        Set(value As Integer)
            Me.SetData("FkColumnId", value)
        End Set
    End Property

    <Xml.Serialization.XmlIgnore, _
     ComponentModel.Browsable(False), _
     ComponentModel.[ReadOnly](True)> _
    Public ReadOnly Property PkColumn() As Column
        Get
            ' The cache is filled only when empty. Without a relation or PK table the getter
            ' returns Nothing and caches nothing, and an id that ItemById does not resolve leaves
            ' the cache empty, so the next read tries again.
            If Me.GetRelObject(Of Column)("PkColumn") Is Nothing Then
                If Me.Relation Is Nothing Then Return Nothing
                If Me.Relation.PkTable Is Nothing Then Return Nothing

                Me.SetRelObject("PkColumn", Me.Relation.PkTable.Columns.ItemById(Me.PkColumnId))
            End If
            Return Me.GetRelObject(Of Column)("PkColumn")
        End Get
    End Property

    <Xml.Serialization.XmlIgnore, _
     ComponentModel.Browsable(False), _
     ComponentModel.[ReadOnly](True)> _
    Public ReadOnly Property FkColumn() As Column
        Get
            ' Mirrors PkColumn, using the relation's FK table and FkColumnId.
            If Me.GetRelObject(Of Column)("FkColumn") Is Nothing Then
                If Me.Relation Is Nothing Then Return Nothing
                If Me.Relation.FkTable Is Nothing Then Return Nothing

                Me.SetRelObject("FkColumn", Me.Relation.FkTable.Columns.ItemById(Me.FkColumnId))
            End If
            Return Me.GetRelObject(Of Column)("FkColumn")
        End Get
    End Property

    <Xml.Serialization.XmlIgnore, _
     ComponentModel.Browsable(False), _
     ComponentModel.[ReadOnly](True), _
     SRCategory(GetType(ResMngr), "CategoryGeneral"), _
     SRDisplayName(GetType(Relation), "DisplayName"), _
     SRDescription(GetType(Relation), "Description")> _
    Public ReadOnly Property Relation() As Relation
        Get
            Return Me.GetRelObject(Of Relation)("Relation")
        End Get
    End Property

    Public ReadOnly Property CboDisplayMember() As String Implements IComboBoxSource.CboDisplayMember
        Get
            ' Formats "PkId - PkName / FkId - FkName": ids 12 and 7 with columns CustomerId and Id
            ' give "12 - CustomerId / 7 - Id"; unresolved names stay blank, giving "12 -  / 7 - ".
            Dim output As New Text.StringBuilder()
            output.Append(Me.PkColumnId.ToString())
            output.Append(" - ")
            If Not Me.PkColumn Is Nothing Then output.Append(Me.PkColumn.Name)
            output.Append(" / ")
            output.Append(Me.FkColumnId.ToString())
            output.Append(" - ")
            If Not Me.FkColumn Is Nothing Then output.Append(Me.FkColumn.Name)
            Return output.ToString()
        End Get
    End Property

    Public ReadOnly Property CboValueMember() As Object Implements IComboBoxSource.CboValueMember
        Get
            Return Me.Id
        End Get
    End Property

#End Region

#Region " Methods "

    Public Overrides Function ToString() As String
        ' Builds the same text as CboDisplayMember, in the same way.
        Dim output As New Text.StringBuilder()
        output.Append(Me.PkColumnId.ToString())
        output.Append(" - ")
        If Not Me.PkColumn Is Nothing Then output.Append(Me.PkColumn.Name)
        output.Append(" / ")
        output.Append(Me.FkColumnId.ToString())
        output.Append(" - ")
        If Not Me.FkColumn Is Nothing Then output.Append(Me.FkColumn.Name)
        Return output.ToString()
    End Function

#Region " Friend "

    Friend Sub SetRelation(relation As Relation)
        ' The relation is the source for resolving both columns and for the uniqueness check in
        ' Validating.
        If relation Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "relation")
        Me.SetRelObject("Relation", relation, True)
    End Sub

#End Region

#Region " Protected "

    Protected Overrides Function Validating() As Boolean
        Dim ret As Boolean = True

        ' Zero and negative ids are both rejected, and each failure marks its own column.
        If Me.PkColumnId <= 0 Then
            ret = False
            Me.SetColumnError("Die PK Spalten-ID darf nicht 0 sein!", "PkColumnId")
        End If

        If Me.FkColumnId <= 0 Then
            ret = False
            Me.SetColumnError("Die FK Spalten-ID darf nicht 0 sein!", "FkColumnId")
        End If

        If Not Me.Relation Is Nothing Then
            ' Checks the relation's other pairings, skipping this item's Index; a clash marks both
            ' id columns, so either field shows the error.
            If Me.Relation.RelationColumns.Exists(Me.PkColumnId, Me.FkColumnId, Me.Index) Then
                ret = False
                Me.SetColumnError("Die kombination von Spalten-ID """ & Me.PkColumnId.ToString() & """ und """ & Me.FkColumnId.ToString() & """ wird bereits verwendet!", "PkColumnId")
                Me.SetColumnError("Die kombination von Spalten-ID """ & Me.PkColumnId.ToString() & """ und """ & Me.FkColumnId.ToString() & """ wird bereits verwendet!", "FkColumnId")
            End If
        End If

        Return ret
    End Function

    Protected Overrides Sub OnPropertyChanged(<Runtime.CompilerServices.CallerMemberName()> Optional propertyName As String = Nothing)
        ' While the shared flag is set, everything is skipped, including clearing the cached
        ' columns.
        If Not DBDefinitionFile.NoRunChangedEvent Then
            Select Case propertyName
                Case "PkColumnId"
                    ' Clearing the cache forces PkColumn to resolve against the new id; the nested
                    ' call for "PkColumn" matches no case and only reaches the base notification.
                    Me.SetRelObject("PkColumn", Nothing)
                    Me.OnPropertyChanged("PkColumn")
                Case "FkColumnId"
                    ' Same as the PK case, for the FK column.
                    Me.SetRelObject("FkColumn", Nothing)
                    Me.OnPropertyChanged("FkColumn")
            End Select

            MyBase.OnPropertyChanged(propertyName)
        End If
    End Sub

#End Region

#End Region

#Region " Operator "

    ''' <summary>
    ''' Returns if the Values of the Properties are the same or not
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not Me.[GetType]().Equals(obj.[GetType]()) Then
            Return False
        Else
            Dim objA As RelationColumn = DirectCast(obj, RelationColumn)
            ' Equal when both ids match: (12, 7) equals any other (12, 7) regardless of relation
            ' or Index.
            If Not Object.Equals(Me.PkColumnId, objA.PkColumnId) Then
                Return False
            Else
                Return Object.Equals(Me.FkColumnId, objA.FkColumnId)
            End If
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Pads each id to five digits and hashes the joined text: Pk 12 and Fk 7 give
        ' "0001200007". Longer ids print in full, and equal pairs always yield equal text,
        ' matching Equals.
        Return (Me.PkColumnId.ToString("00000") & Me.FkColumnId.ToString("00000")).GetHashCode()
    End Function

    Public Shared Function Compare(a As RelationColumn, b As RelationColumn) As Integer
        If a Is Nothing Then
            If b Is Nothing Then Return 0
            Return -1
        End If

        If b Is Nothing Then Return 1

        ' Orders by PkColumnId, then FkColumnId: (3, 9) precedes (4, 1), and (3, 2) precedes (3,
        ' 9).
        Dim i As Integer = a.PkColumnId.CompareTo(b.PkColumnId)
        If i <> 0 Then
            Return i
        Else
            Return a.FkColumnId.CompareTo(b.FkColumnId)
        End If
    End Function

    Public Shared Operator =(objA As RelationColumn, objB As RelationColumn) As Boolean
        ' Two Nothing values are equal; otherwise Equals decides.
        If objA Is Nothing Then
            Return objB Is Nothing
        Else
            Return objA.Equals(objB)
        End If
    End Operator

    Public Shared Operator <>(objA As RelationColumn, objB As RelationColumn) As Boolean
        If objA Is Nothing Then
            Return objB IsNot Nothing
        Else
            Return Not objA.Equals(objB)
        End If
    End Operator

    Public Shared Operator <(objA As RelationColumn, objB As RelationColumn) As Boolean
        ' Nothing ranks below any pairing, consistent with Compare.
        If objA Is Nothing Then
            Return objB IsNot Nothing
        ElseIf objB Is Nothing Then
            Return False
        ElseIf objA.CompareTo(objB) < 0 Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Shared Operator >(objA As RelationColumn, objB As RelationColumn) As Boolean
        ' A pairing ranks above Nothing, and Nothing is never greater than anything.
        If objB Is Nothing Then
            Return objA IsNot Nothing
        ElseIf objA Is Nothing Then
            Return False
        ElseIf objA.CompareTo(objB) > 0 Then
            Return True
        Else
            Return False
        End If
    End Operator

#End Region

#Region " IComparable "

    ''' <summary>
    ''' Comparison with another instance of the object
    ''' </summary>
    Public Function CompareTo(other As RelationColumn) As Integer Implements IComparable(Of RelationColumn).CompareTo
        Return RelationColumn.Compare(Me, other)
    End Function

#End Region

#Region " ICloneable "

    ''' <summary>
    ''' Round-trips through XmlSerializer, so the two XmlAttribute ids carry over but related
    ''' objects, including cached columns, do not.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim obj As RelationColumn

        Dim oldNoRunChangedEvent As Boolean = DBDefinitionFile.NoRunChangedEvent
        ' Change handling is suppressed while the copy is built and accepted, and the previous
        ' setting is put back afterwards.
        DBDefinitionFile.NoRunChangedEvent = True

        Using ms As New IO.MemoryStream()
            Dim xw As Xml.XmlWriter = Xml.XmlWriter.Create(ms, DBDefinitionFile.GetXmlWriterSettings())
            Dim xs As New Xml.Serialization.XmlSerializer(GetType(RelationColumn))

            xs.Serialize(xw, Me)
            ms.Seek(0, IO.SeekOrigin.Begin)

            Dim xr As New Xml.XmlTextReader(ms)
            obj = DirectCast(xs.Deserialize(xr), RelationColumn)
        End Using

        ' The relation is reattached only when the source has one, so a pairing with no relation
        ' clones without calling SetRelation.
        If Me.HasRelObject("Relation") Then obj.SetRelation(Me.Relation)
        ' Accepted so the clone starts with no pending changes.
        obj.AcceptChanges()

        DBDefinitionFile.NoRunChangedEvent = oldNoRunChangedEvent

        Return obj
    End Function

#End Region

End Class
