Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports System.Xml.Serialization

Imports Ixtelix.Core
Imports Ixtelix.Core.Extensions

''' <summary>
''' Gruppe zum Gruppieren von Tabellen
''' </summary>
<Serializable>
<XmlType>
<DefaultProperty("Name")>
<SRDisplayName(GetType(Group), "DisplayName")>
<SRDescription(GetType(Group), "Description")>
Public Class Group
    Inherits BaseObject
    Implements IComparable(Of Group), IComboBoxSource, ICloneable

#Region "Constructor"

    Public Sub New()
        'Dieser Konstuktor ist ein Default-Konstuktor welcher für den Xml-Deserializer und den BidingList gebraucht wird.
    End Sub

    ''' <summary>
    ''' dbVersion may be Nothing here; the DBVersion property then falls back to
    ''' LastVersionWithAllTables.
    ''' </summary>
    Friend Sub New(dbDefinition As DBDefinitionFile,
            dbVersion As DBVersion)

        Me.SetDBDefinition(dbDefinition, dbVersion)

    End Sub

#End Region

#Region "Public Properties"

    <XmlAttribute>
    <Browsable(True)>
    <DefaultValue("")>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(Group), "NameDisplayName")>
    <SRDescription(GetType(Group), "NameDescription")>
    Public Property Name As String
        Get
            Return MyBase.GetData(Of String)(NameOf(Name), "")
        End Get
        Set(value As String)
            MyBase.SetData(Of String)(NameOf(Name), value)
        End Set
    End Property

    <XmlElement>
    <Browsable(True)>
    <DefaultValue("")>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(Group), "DescriptionDisplayName")>
    <SRDescription(GetType(Group), "DescriptionDescription")>
    Public Property Description As String
        Get
            Return MyBase.GetData(Of String)(NameOf(Description), "")
        End Get
        Set(value As String)
            MyBase.SetData(Of String)(NameOf(Description), value)
        End Set
    End Property

    ''' <summary>
    ''' Gibt alle Tabellen der Gruppe zurück
    ''' </summary>
    ''' <returns></returns>
    <XmlIgnore>
    <Browsable(False)>
    <[ReadOnly](True)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(Group), "TablesDisplayName")>
    <SRDescription(GetType(Group), "TablesDescription")>
    Public ReadOnly Property Tables As Tables
        Get

            Dim list = New List(Of Table)

            If DBVersion Is Nothing Then
                Return Nothing
            End If

            If DBVersion.Tables Is Nothing Then
                Return Nothing
            End If

            'Wenn keine Tabellen vorhanden sind, geleich auslaufen
            If DBVersion.Tables.Count <= 0 Then Return New Tables(DBVersion, DBVersion.Tables, list)

            ' Only tables of this group's version whose GroupId equals Id, sorted by Name.
            ' Returns Nothing without a version, and an empty Tables when the version has no
            ' tables.
            Dim groupTables = From tbl As Table In DBVersion.Tables
                      Where tbl.GroupId = Id
                      Order By tbl.Name
                      Select tbl

            'Jetzt erst erzeugen. Wenn sie vertauscht werden, werden sie zwar auch vertauscht aber bei der nächsten abfrage waren
            list = groupTables.ToList

            'Immer neu erzeugen, da sie sonst verbunden sind
            Return New Tables(DBVersion, DBVersion.Tables, list)
        End Get
    End Property

    ''' <summary>
    ''' Gibt an ob Tabellen vorhanden sind
    ''' </summary>
    ''' <returns></returns>
    <XmlIgnore>
    <Browsable(False)>
    <[ReadOnly](True)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(Group), "HasTablesDisplayName")>
    <SRDescription(GetType(Group), "HasTablesDescription")>
    Public ReadOnly Property HasTables As Boolean
        Get
            ' Each read of Tables builds a new filtered list, so this property filters twice.
            If Tables Is Nothing Then Return False
            If Tables.Count > 0 Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Verweis auf die DBDefinitionFile
    ''' </summary>
    ''' <returns></returns>
    <XmlIgnore>
    <Browsable(False)>
    <[ReadOnly](True)>
    <ExportTo(ExportTo.NoInfos)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(DBDefinitionFile), "DisplayName")>
    <SRDescription(GetType(DBDefinitionFile), "Description")>
    Public ReadOnly Property DBDefinitionFile As DBDefinitionFile
        Get
            Return MyBase.GetRelObject(Of DBDefinitionFile)(NameOf(DBDefinitionFile))
        End Get
    End Property

    ''' <summary>
    ''' Referenz zur DBVersion
    ''' </summary>
    ''' <returns></returns>
    <XmlIgnore>
    <Browsable(False)>
    <[ReadOnly](True)>
    <SRCategory(GetType(ResMngr), "CategoryGeneral")>
    <SRDisplayName(GetType(DBVersion), "DisplayName")>
    <SRDescription(GetType(DBVersion), "Description")>
    Public ReadOnly Property DBVersion As DBVersion
        Get
            ' The fallback version is stored once it is found. Later calls return that stored
            ' version until SetDbVersion or SetDBDefinition replaces it. If the fallback is
            ' Nothing, it is looked up again on the next call.
            If MyBase.GetRelObject(Of DBVersion)(NameOf(DBVersion)) Is Nothing Then

                If DBDefinitionFile Is Nothing Then Return Nothing

                'Die letzte Version holen, in welcher alle Tabellen vorhanden sind.
                MyBase.SetRelObject(Of DBVersion)(NameOf(DBVersion), DBDefinitionFile.LastVersionWithAllTables, True)

            End If

            Return MyBase.GetRelObject(Of DBVersion)(NameOf(DBVersion))
        End Get
    End Property

#End Region

#Region "Public Interface Implementations"

    Public ReadOnly Property CboDisplayMember As String Implements IComboBoxSource.CboDisplayMember
        Get
            Return Me.Name
        End Get
    End Property

    Public ReadOnly Property CboValueMember As Object Implements IComboBoxSource.CboValueMember
        Get
            Return Me.Id
        End Get
    End Property

#End Region

#Region "Public Methodes"

    ''' <summary>
    ''' Return Name
    ''' </summary>
    Public Overrides Function ToString() As String
        'Das darf kein Name.ToString sein, da dies zu einer Endlosschleife führt

        If String.IsNullOrWhiteSpace(Name) Then Return ""

        Return Name
    End Function

#End Region

#Region "Friend Methodes"

    Friend Function Search(searchText As String) As List(Of SearchResult)
        Dim result = New List(Of SearchResult)
        ' Case-insensitive substring match in the current culture gives one result per
        ' matching property, so at most two. An empty searchText matches both properties, and
        ' a Nothing searchText makes IndexOf throw.
        If Me.Name.IndexOf(searchText, StringComparison.CurrentCultureIgnoreCase) > -1 Then result.Add(New SearchResult(NameOf(Name), Me, SearchResultTypes.Group, Me.DBDefinitionFile))
        If Me.Description.IndexOf(searchText, StringComparison.CurrentCultureIgnoreCase) > -1 Then result.Add(New SearchResult(NameOf(Description), Me, SearchResultTypes.Group, Me.DBDefinitionFile))
        Return result
    End Function

    Friend Sub SetDBDefinition(dbDefinition As DBDefinitionFile, dbVersion As DBVersion)
        If dbDefinition Is Nothing Then Throw New ArgumentNullException("dbDefinition")

        ' Unlike SetDbVersion, this accepts a Nothing dbVersion.
        MyBase.SetRelObject(Of DBDefinitionFile)(NameOf(DBDefinitionFile), dbDefinition, True)
        MyBase.SetRelObject(Of DBVersion)(NameOf(DBVersion), dbVersion, True)
    End Sub

    Friend Sub SetDbVersion(dbVersion As DBVersion)
        If dbVersion Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), NameOf(dbVersion))

        MyBase.SetRelObject(Of DBVersion)(NameOf(DBVersion), dbVersion, True)
    End Sub

    Protected Overrides Function Validating() As Boolean

        Dim vOk As Boolean = True

        ' Both checks always run, so both errors can be set at the same time. The uniqueness
        ' check is skipped while no definition file is attached.
        If Me.Name Is Nothing OrElse String.IsNullOrEmpty(Me.Name) Then
            vOk = False
            SetColumnError("Der Name darf nicht leer sein!", NameOf(Name))
        End If

        If Me.DBDefinitionFile IsNot Nothing AndAlso Me.DBDefinitionFile.Groups.Exists(Me.Name, Me.Index) Then
            vOk = False
            SetColumnError("Der Name """ & Me.Name & """ wird bereits verwendet!", NameOf(Name))
        End If

        'case 1:    Prüfen ob Name nicht leer
        'case 2:    Prüfen ob ein zweites Element mit diesem Namen vorhanden ist

        Return vOk
    End Function

    Protected Overrides Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        ' Property changes raise no event while the group has no definition file or
        ' NoRunChangedEvent is set.
        If Me.DBDefinitionFile IsNot Nothing AndAlso
             Not DBDefinitionFile.NoRunChangedEvent Then
            MyBase.OnPropertyChanged(propertyName)
        End If
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse
            Not Me.GetType.Equals(obj.GetType) Then

            Return False
        Else
            With CType(obj, Group)
                ' Equality uses only Name, compared case-insensitively through invariant upper
                ' case, so "Kern" equals "KERN" whatever their Id or Description. GetHashCode
                ' uses the same key, so equal groups hash alike.
                Return Name.ToUpperInvariant() = .Name.ToUpperInvariant()
            End With
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Name.ToUpperInvariant().GetHashCode()
    End Function

    ''' <summary>
    ''' Nothing sorts before any group. Names are compared case-insensitively in the current
    ''' culture.
    ''' </summary>
    Public Shared Function Compare(ByVal a As Group, ByVal b As Group) As Integer
        If a Is Nothing Then
            If b Is Nothing Then
                Return 0 ' a == null and b == null
            Else
                Return -1 ' a == null but b != null
            End If
        Else
            If b Is Nothing Then
                Return 1 ' a != null but b == null
            Else
                Return String.Compare(a.Name, b.Name, StringComparison.CurrentCultureIgnoreCase)
            End If
        End If
    End Function

    Public Shared Operator =(ByVal objA As Group, ByVal objB As Group) As Boolean
        ' Two Nothing operands are equal.
        If objA Is Nothing Then Return objB Is Nothing

        Return objA.Equals(objB)
    End Operator

    Public Shared Operator <>(ByVal objA As Group, ByVal objB As Group) As Boolean
        If objA Is Nothing Then Return objB IsNot Nothing

        Return Not objA.Equals(objB)
    End Operator

    Public Shared Operator <(ByVal objA As Group, ByVal objB As Group) As Boolean
        ' objA Nothing is less than any group, as in Compare, but not less than Nothing.
        If objA Is Nothing Then Return objB IsNot Nothing
        If objB Is Nothing Then Return False

        If objA.CompareTo(objB) < 0 Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Shared Operator >(ByVal objA As Group, ByVal objB As Group) As Boolean
        ' Any group is greater than objB Nothing; Nothing is not greater than Nothing.
        If objB Is Nothing Then Return objA IsNot Nothing
        If objA Is Nothing Then Return False

        If objA.CompareTo(objB) > 0 Then
            Return True
        Else
            Return False
        End If
    End Operator

#Region "IComparable"

    Public Function CompareTo(ByVal other As Group) As Integer Implements IComparable(Of Group).CompareTo
        Return Compare(Me, other)
    End Function

#End Region

#End Region

#Region "Public Interface"

    Public Function Clone() As Object Implements ICloneable.Clone

        Dim group As Group

        ' Clone requires an attached definition file. Change events are switched off while
        ' cloning, and the earlier flag value is restored afterwards, also when cloning fails,
        ' instead of simply clearing it.
        Dim _NoRunChangedEvent = DBDefinitionFile.NoRunChangedEvent
        DBDefinitionFile.NoRunChangedEvent = True

        Try
            Using ms As New MemoryStream

                'Wichtig, nur bei "autoflush" und "false" ist der klonvorgang fehlerfrei
                Dim writer As XmlWriter = XmlWriter.Create(ms, DBDefinitionFile.GetXmlWriterSettings())

                Dim serializer As New XmlSerializer(GetType(Group))
                ' Only members the XmlSerializer writes are copied. The XmlIgnore references such
                ' as DBVersion are not copied and are reattached below.
                serializer.Serialize(writer, Me)
                ' Rewinds the stream; otherwise the reader would start at its end.
                ms.Seek(0, SeekOrigin.Begin)

                Dim reader As New System.Xml.XmlTextReader(ms)
                group = CType(serializer.Deserialize(reader), Group)
            End Using

            ' The clone shares this group's definition file and version and is not copied from
            ' them.
            group.SetDBDefinition(Me.DBDefinitionFile, Me.DBVersion)
            group.AcceptChanges()
        Finally
            DBDefinitionFile.NoRunChangedEvent = _NoRunChangedEvent
        End Try
        Return group
    End Function

#End Region

End Class
