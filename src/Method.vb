' Represents a named, versioned method entry of a database version, keeping Name, Description and
' Version in the base object's keyed data store and its DBVersion as a related object. When a
' method whose version is a view has pending changes, AcceptChanges first writes them into the
' concrete version found by its Version number, either copying its properties onto the matching
' method there or adding a clone. The shared NoRunChangedEvent flag on DBDefinitionFile links the
' parts: while it is set, change notifications are dropped and no write-back happens, which
' SaveChanges and Clone use to keep their own accepts from writing back again. Equality, hashing
' and ordering all use the name alone, ignoring case.
Imports Ixtelix.Core

<Serializable, Xml.Serialization.XmlType, _
 ComponentModel.DefaultProperty("Name"),  _
 SRDisplayName(GetType(Method), "DisplayName"), _
 SRDescription(GetType(Method), "Description")> _
Public Class Method
    Inherits BaseObject
    Implements IComparable(Of Method)
    Implements IComboBoxSource
    Implements ICloneable

#Region " Constructors "

    ''' <summary>
    ''' The required ParameterlessConstructor in Serializeable Objects
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#Region " Properties "

    <Xml.Serialization.XmlAttribute, _
     ComponentModel.Browsable(True), _
     ComponentModel.DefaultValue(""), _
     SRCategory(GetType(ResMngr), "CategoryGeneral"), _
     SRDisplayName(GetType(Method), "NameDisplayName"), _
     SRDescription(GetType(Method), "NameDescription")> _
    Public Property Name() As String
        Get
            ' An unset name reads as an empty string, which Validating rejects.
            Return Me.GetData(Of String)("Name", "")
        End Get
        Set(value As String)
            Me.SetData("Name", value)
        End Set
    End Property

    <Xml.Serialization.XmlElement, _
     ComponentModel.Browsable(True), _
     ComponentModel.DefaultValue(""), _
     SRCategory(GetType(ResMngr), "CategoryGeneral"), _
     SRDisplayName(GetType(Method), "DescriptionDisplayName"), _
     SRDescription(GetType(Method), "DescriptionDescription")> _
    Public Property Description() As String
        Get
            Return Me.GetData(Of String)("Description", "")
        End Get
        Set(value As String)
            Me.SetData("Description", value)
        End Set
    End Property

    <Xml.Serialization.XmlAttribute, _
     ComponentModel.Browsable(True), _
     ComponentModel.DefaultValue(0), _
     SRCategory(GetType(ResMngr), "CategoryGeneral"), _
     SRDisplayName(GetType(Method), "VersionDisplayName"), _
     SRDescription(GetType(Method), "VersionDescription")> _
    Public Property Version() As Integer
        Get
            ' Names the concrete version this method belongs to; 0 when unset.
            ' SaveChangesIntoVersion uses it to find the target version, and SaveChanges never
            ' overwrites it.
            Return Me.GetData(Of Integer)("Version", 0)
        End Get
        Set(value As Integer)
            Me.SetData("Version", value)
        End Set
    End Property

    <Xml.Serialization.XmlIgnore, _
     ComponentModel.Browsable(False), _
     ComponentModel.[ReadOnly](True), _
     SRCategory(GetType(ResMngr), "CategoryGeneral"), _
     SRDisplayName(GetType(DBVersion), "DisplayName"), _
     SRDescription(GetType(DBVersion), "Description")> _
    Public ReadOnly Property DBVersion() As DBVersion
        Get
            ' Nothing until SetDbVersion is called, which Methods.InsertItem and Clone do.
            Return Me.GetRelObject(Of DBVersion)("DBVersion")
        End Get
    End Property

    Public ReadOnly Property CboDisplayMember() As String Implements IComboBoxSource.CboDisplayMember
        Get
            Return Me.Name
        End Get
    End Property

    Public ReadOnly Property CboValueMember() As Object Implements IComboBoxSource.CboValueMember
        Get
            Return Me.Id
        End Get
    End Property

#End Region

#Region " Methods "

    Public Overrides Sub AcceptChanges()
        ' The write-back reads HasChanges, so it runs ahead of the base accept.
        Me.SaveChangesIntoVersion()
        MyBase.AcceptChanges()
    End Sub

    Private Sub SaveChangesIntoVersion()
        ' All conditions must hold: events not suppressed, a version with a definition file,
        ' pending changes, and a version that is a view. Edits made through a version that is not
        ' a view are accepted with no copy.
        If Not DBDefinitionFile.NoRunChangedEvent _
                AndAlso Not Me.DBVersion Is Nothing _
                AndAlso Not Me.DBVersion.DBDefinitionFile Is Nothing _
                AndAlso Me.HasChanges AndAlso Me.DBVersion.IsView Then
            ' The target is looked up in the definition file's Versions with this method's own
            ' Version number; a missing entry throws rather than being skipped.
            Dim ver As DBVersion = Me.DBVersion.DBDefinitionFile.Versions(Me.Version)
            If ver Is Nothing Then Throw New InvalidOperationException("Version """ & Me.Version.ToString() & """ konnte nicht gefunden werden!")

            ' The matching method is found by Id. If the target version lacks it, a clone is
            ' added, and adding through Methods.InsertItem points the clone at that collection's
            ' version; otherwise the existing entry takes over this method's values.
            Dim met As Method = ver.Methods.ItemById(Me.Id)
            If met Is Nothing Then
                met = DirectCast(Me.Clone(), Method)
                ver.Methods.Add(met)
            Else
                met.SaveChanges(Me)
            End If

            ' The target version is stamped with the current user name and local time, then
            ' accepted.
            ver.EditedBy = My.User.Name
            ver.Modified = DateTime.Now
            ver.AcceptChanges()
        End If
    End Sub

    Private Sub SaveChanges(other As Method)
        If other Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "other")

        ' Copies onto this method every writable property TypeDescriptor reports for Method,
        ' inherited ones included, reading each value from other. Version is skipped so the target
        ' keeps its own number, and read-only ones such as DBVersion are skipped too.
        Dim allProperties As ComponentModel.PropertyDescriptorCollection = ComponentModel.TypeDescriptor.GetProperties(GetType(Method))
        Dim prop As ComponentModel.PropertyDescriptor
        Dim oldNoRunChangedEvent As Boolean = DBDefinitionFile.NoRunChangedEvent

        ' Suppressing events keeps each property set quiet and makes the AcceptChanges below skip
        ' SaveChangesIntoVersion, so the copy does not write back again.
        DBDefinitionFile.NoRunChangedEvent = True

        For i As Integer = 0 To allProperties.Count - 1
            prop = allProperties(i)
            If Not prop.IsReadOnly AndAlso Not prop.Name.Equals("Version", StringComparison.OrdinalIgnoreCase) Then _
                prop.SetValue(Me, prop.GetValue(other))
        Next

        Me.AcceptChanges()
        ' Restores the caller's setting rather than forcing False, so an outer suppression stays
        ' in force.
        DBDefinitionFile.NoRunChangedEvent = oldNoRunChangedEvent
    End Sub

    Friend Function Search(searchText As String) As List(Of SearchResult)
        Dim lst As New List(Of SearchResult)

        ' Matches anywhere in Name and Description, ignoring case in the current culture, giving
        ' one result per matching field, so zero to two entries. An empty search text matches at
        ' position 0 and hits both fields; Nothing makes IndexOf throw.
        If Me.Name.IndexOf(searchText, StringComparison.CurrentCultureIgnoreCase) > -1 Then lst.Add( _
           New SearchResult("Name", Me, SearchResultTypes.Method, Me.DBVersion))
        If Me.Description.IndexOf(searchText, StringComparison.CurrentCultureIgnoreCase) > -1 Then lst.Add( _
           New SearchResult("Description", Me, SearchResultTypes.Method, Me.DBVersion))

        Return lst
    End Function

    Friend Sub SetDbVersion(dbVersion As DBVersion)
        If dbVersion Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "dbVersion")
        Me.SetRelObject("DBVersion", dbVersion, True)
    End Sub

    Public Overrides Function ToString() As String
        ' An unnamed method prints as an empty string; otherwise name "GetAll" with Version 3
        ' gives "GetAll (V3)".
        If Me.Name Is Nothing OrElse String.IsNullOrEmpty(Me.Name) Then Return ""
        Return Me.Name & " (V" & Me.Version.ToString() & ")"
    End Function

#Region " Protected "

    Protected Overrides Function Validating() As Boolean
        Dim ret As Boolean = True

        ' Collects every error instead of stopping at the first, so an empty name and a duplicate
        ' name can both mark the Name column.
        If Me.Name Is Nothing OrElse String.IsNullOrEmpty(Me.Name) Then
            ret = False
            Me.SetColumnError("Der Name darf nicht leer sein!", "Name")
        End If

        ' Uniqueness is checked only when a version is set, against that version's Methods,
        ' skipping this method's own Index.
        If Not Me.DBVersion Is Nothing Then
            If Me.DBVersion.Methods.Exists(Me.Name, Me.Index) Then
                ret = False
                Me.SetColumnError("Der Name """ & Me.Name & """ wird bereits verwendet!", "Name")
            End If
        End If

        Return ret
    End Function

    Protected Overrides Sub OnPropertyChanged(<Runtime.CompilerServices.CallerMemberName()> Optional propertyName As String = Nothing)
        ' While the shared flag is set, notifications for every property are dropped.
        If Not DBDefinitionFile.NoRunChangedEvent Then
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
        ' Only type and name count: "GetAll" V1 and "getall" V2 are equal, and an instance of a
        ' subclass never equals a Method.
        If obj Is Nothing OrElse Not Me.[GetType]().Equals(obj.[GetType]()) Then
            Return False
        Else
            Dim objA As Method = DirectCast(obj, Method)
            Return Me.Name.ToUpperInvariant() = objA.Name.ToUpperInvariant()
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes the upper-cased name so methods that are equal under Equals share a hash.
        Return Me.Name.ToUpperInvariant().GetHashCode()
    End Function

    ''' <summary>
    ''' Nothing sorts before any method; otherwise names compare ignoring case in the current
    ''' culture, while Equals uses invariant upper-casing.
    ''' </summary>
    Public Shared Function Compare(a As Method, b As Method) As Integer
        If a Is Nothing Then
            If b Is Nothing Then Return 0
            Return -1
        End If

        If b Is Nothing Then Return 1

        Return String.Compare(a.Name, b.Name, StringComparison.CurrentCultureIgnoreCase)
    End Function

    Public Shared Operator =(objA As Method, objB As Method) As Boolean
        ' Two Nothing values are equal; otherwise Equals decides, and it returns False for a
        ' Nothing right side.
        If objA Is Nothing Then
            Return objB Is Nothing
        Else
            Return objA.Equals(objB)
        End If
    End Operator

    Public Shared Operator <>(objA As Method, objB As Method) As Boolean
        If objA Is Nothing Then
            Return objB IsNot Nothing
        Else
            Return Not objA.Equals(objB)
        End If
    End Operator

    Public Shared Operator <(objA As Method, objB As Method) As Boolean
        ' Nothing ranks below any method, matching Compare; two Nothing values are not less than
        ' each other.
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

    Public Shared Operator >(objA As Method, objB As Method) As Boolean
        ' A method ranks above Nothing, and Nothing is never greater than anything.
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
    Public Function CompareTo(other As Method) As Integer Implements IComparable(Of Method).CompareTo
        Return Method.Compare(Me, other)
    End Function

#End Region

#Region " ICloneable "

    ''' <summary>
    ''' Copies through an XmlSerializer round trip, so only members the serializer writes carry
    ''' over; DBVersion is XmlIgnore and is reattached afterwards.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim obj As Method

        Dim oldNoRunChangedEvent As Boolean = DBDefinitionFile.NoRunChangedEvent
        ' Events stay suppressed until the copy is accepted, so that accept does not write the
        ' copy into a version. The flag is put back also when the copy fails.
        DBDefinitionFile.NoRunChangedEvent = True

        Try
            Using ms As New IO.MemoryStream()
                Dim xw As Xml.XmlWriter = Xml.XmlWriter.Create(ms, DBDefinitionFile.GetXmlWriterSettings())
                Dim xs As New Xml.Serialization.XmlSerializer(GetType(Method))

                xs.Serialize(xw, Me)
                ms.Seek(0, IO.SeekOrigin.Begin)

                Dim xr As New Xml.XmlTextReader(ms)
                obj = DirectCast(xs.Deserialize(xr), Method)
            End Using

            ' SetDbVersion throws on Nothing, so cloning needs this method to have a version; the
            ' copy is then accepted so it starts with no pending changes.
            obj.SetDbVersion(Me.DBVersion)
            obj.AcceptChanges()
        Finally
            DBDefinitionFile.NoRunChangedEvent = oldNoRunChangedEvent
        End Try

        Return obj
    End Function

#End Region

End Class
