Imports Atus.Core
Imports Atus.Core.Extensions
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports System.Xml.Serialization

<Serializable(), XmlType(), XmlRoot(), Exportable()>
<SRDisplayName(GetType(DBDefinitionFile), "DisplayName"),
    SRDescription(GetType(DBDefinitionFile), "Description")>
Public Class DBDefinitionFile
    Inherits EditableObjectExtendedResx
    Implements ICloneable

#Region "Constants und Variablen für innere Datei-Informationen"

    ''' <summary>
    ''' Enthält die Dateierweiterung des jeweiligen Daten-Objektes
    ''' </summary>
    Friend Const FileExtension As String = ".dbdf"

#End Region

#Region "Methoden und Funktionen zum Bearbeiten des Objektes"

    ''' <summary>
    ''' Erstellt eine neue leere Definitionsdatei
    ''' </summary>
    Public Sub New()
        ' XmlSerializer also builds instances through this constructor, so every deserialized copy
        ' starts with SchemaVersion "2" before attributes are read.
        _schemaVersion = "2"
        ' A new file counts as stored. SetNotStored acts only while this is True, so the first
        ' committed change flips it to False and stamps EditedBy and Modified.
        _isStored = True
    End Sub
    ''' <summary>
    ''' Erstellt die Definitionsdatei und öffnet die angegebene Datei
    ''' </summary>
    ''' <param name="fileName">Enthält den Dateipfad der geöffnet werden soll</param>
    Public Sub New(fileName As String)
        ' The field is still False while Open runs, so SetNotStored does nothing during loading.
        ' Setting True afterwards makes the opened file count as stored.
        Open(fileName)
        _isStored = True
    End Sub
    ''' <summary>
    ''' Erstellt die Definitionsdatei und öffnet die Datei aus einem Array
    ''' </summary>
    ''' <param name="fileData">Enthält die Daten der Datei</param>
    Public Sub New(fileData As Byte())
        Open(fileData)
        _isStored = True
    End Sub

    ''' <summary>
    ''' Enthält die Daten-Version des dbdf-Formates
    ''' </summary>
    Private _schemaVersion As String
    ''' <summary>
    ''' Gibt die Version des dbdf-Formates zurück oder legt diese fest
    ''' </summary>
    ''' <returns>Gibt die Version des dbdf-Formates als <see cref="String"/> zurück, wenn keine Dateiversion festgelegt ist wird ein leerer Text zurückgegeben</returns>
    <XmlAttribute(), Browsable(True)> _
    <DefaultValue("")> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "SchemaVersionDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "SchemaVersionDescription")>
    Public Property SchemaVersion As String
        Get
            Return _schemaVersion
        End Get
        Set(value As String)
            ' VB string equality treats Nothing and "" as equal, so assigning "" over Nothing
            ' raises no change.
            If _schemaVersion = value Then Return
            OnPropertyChanging()
            _schemaVersion = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Gibt den Namen der geöffneten Datei zurück oder legt diesen fest
    ''' </summary>
    ''' <returns>Gibt den Namen der geöffneten Datei als <see cref="String"/> zurück</returns>
    ''' <remarks>
    ''' Ohne die Dateierweiterung
    ''' </remarks>
    <XmlIgnore(), Browsable(True)> _
    <DefaultValue("")> _
    <[ReadOnly](False)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "NameDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "NameDescription")>
    Public Property Name As String
        Get
            ' The setter compares through this getter, so assigning Nothing or "" to an unset name
            ' raises nothing.
            Return If(_name Is Nothing, "", _name)
        End Get
        Set(value As String)
            If Me.Name = value Then Return
            OnPropertyChanging()
            _name = value
            OnPropertyChanged()
        End Set
    End Property
    Private _name As String

    ''' <summary>
    ''' Gibt den Order zurück in dem die Datei abgelegt werden soll oder ist
    ''' </summary>
    ''' <returns>Gibt den Ordner als <see cref="String"/> zurück</returns>
    ''' <remarks>
    ''' Ohne Name der Datei und der Dateierweiterung
    ''' </remarks>
    <XmlIgnore(), Browsable(True)> _
    <DefaultValue("")> _
    <[ReadOnly](False)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "PathDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "PathDescription")>
    Public Property Path As String
        Get
            Return If(_path Is Nothing, "", _path)
        End Get
        Set(value As String)
            If Me.Path = value Then Return
            OnPropertyChanging()
            _path = value
            OnPropertyChanged()
        End Set
    End Property
    Private _path As String

    ''' <summary>
    ''' Enthält die Dateierweiterung des jeweiligen Daten-Objektes
    ''' </summary>
    Private _extension As String
    ''' <summary>
    ''' Gibt die Dateierweiterung des jeweiligen Daten-Objektes zurück
    ''' </summary>
    ''' <returns>Gibt die Dateierweiterung als <see cref="String"/> zurück</returns>
    <XmlIgnore(), Browsable(True)> _
    <DefaultValue("")> _
    <ExportTo(ExportTo.None)> _
    <[ReadOnly](True)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "ExtensionDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "ExtensionDescription")>
    Public Property Extension As String
        Get
            Return If(_extension Is Nothing, "", _extension)
        End Get
        Set(value As String)
            If Me.Extension = value Then Return
            OnPropertyChanging()
            _extension = value
            OnPropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Gibt an ob die Daten Verschlüsselt vorliegen
    ''' </summary>
    ''' <returns>Gibt zurück ob die Daten Verschlüsselt vorliegen</returns>
    <XmlAttribute(), Browsable(True), DefaultValue(False)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "IsCodedDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "IsCodedDescription")>
    Public Property IsCoded() As Boolean
        Get
            Return Me.GetData(Of Boolean)(NameOf(IsCoded), False)
        End Get
        Set(value As Boolean)
            Me.SetData(NameOf(IsCoded), value)
        End Set
    End Property

    ''' <summary>
    ''' Gibt den Produktnamen der mit der Datei arbeitet zurück oder legt diesen fest
    ''' </summary>
    ''' <returns>Gibt den Produktnamen als <see cref="String"/> zurück</returns>
    <XmlAttribute(), Browsable(True)> _
    <DefaultValue("")> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "ProductDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "ProductDescription")>
    Public Property Product() As String
        Get
            Return Me.GetData(Of String)(NameOf(Product), "")
        End Get
        Set(value As String)
            Me.SetData(NameOf(Product), value)
        End Set
    End Property

    ''' <summary>
    ''' Gibt den Benutzernamen zurück von der letzen Bearbeitung
    ''' </summary>
    ''' <returns>Gibt den Benutzernamen als <see cref="String"/> zurück</returns>
    <XmlAttribute(), Browsable(True)> _
    <DefaultValue("")> _
    <[ReadOnly](True)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "EditedByDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "EditedByDescription")>
    Public Property EditedBy() As String
        Get
            Return Me.GetData(Of String)(NameOf(EditedBy), "")
        End Get
        Set(value As String)
            Me.SetData(NameOf(EditedBy), value)
        End Set
    End Property
    ''' <summary>
    ''' Gibt das Datum der letzten Bearbeitung zurück
    ''' </summary>
    ''' <returns>Gibt das Datum der letzten Bearbeitung als <see cref="DateTime"/> zurück</returns>
    <XmlAttribute(), Browsable(True)> _
    <[ReadOnly](True)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "ModifiedDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "ModifiedDescription")>
    Public Property Modified() As Date
        Get
            Return Me.GetData(Of Date)(NameOf(Modified))
        End Get
        Set(value As Date)
            Me.SetData(NameOf(Modified), value)
        End Set
    End Property
    ''' <summary>
    ''' Gibt den Dateipfad zur Hauptdefinitionsdatei zurück oder legt diesen fest
    ''' </summary>
    ''' <returns>Gibt den Dateipfad zur Hauptdefinitionsdatei als <see cref="String"/> zurück</returns>
    ''' <remarks>
    ''' Dieser Wert sollte nur von den Compilerprogrammen beschreibbar sein
    ''' </remarks>
    <XmlAttribute(), Browsable(False)> _
    <DefaultValue("")> _
    <[ReadOnly](True)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "ReferencePathDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "ReferencePathDescription")>
    Public Property ReferencePath() As String
        Get
            Return Me.GetData(Of String)(NameOf(ReferencePath), "")
        End Get
        Set(value As String)
            Me.SetData(NameOf(ReferencePath), value)
        End Set
    End Property
    ''' <summary>
    ''' Gibt an ob Änderungsereignisse ausgelöst werden sollen
    ''' </summary>
    ''' <value>True wenn keine Änderungsereignisse ausgelöst werden sollen, ansonsten False</value>
    <XmlIgnore(), Browsable(False)> _
    <DefaultValue(True)> _
    <[ReadOnly](True)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "NoRunChangedEventDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "NoRunChangedEventDescription")>
    Friend Shared Property NoRunChangedEvent() As Boolean
        Get
            ' NoRunChangedEvent is Shared, so switching it affects every instance at once. It
            ' starts True, so no instance raises change notifications until ActivateEvents runs or
            ' Clone restores a False value.
            Return _noRunChangedEvent
        End Get
        Set(value As Boolean)
            _noRunChangedEvent = value
        End Set
    End Property
    Private Shared _noRunChangedEvent As Boolean = True

    ''' <summary>
    ''' Gibt die Aufteilung in Bereiche zurück
    ''' </summary>
    ''' <returns>Gibt die Aufteilung in Bereiche als <see cref="Groups"/> zurück</returns>
    <XmlElement(GetType(Groups)), Browsable(True)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "GroupsDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "GroupsDescription")>
    Public ReadOnly Property Groups As Groups
        Get
            If Me.GetRelObject(Of Groups)(NameOf(Groups)) Is Nothing Then
                Me.SetRelObject(NameOf(Groups), New Groups(Me))
            End If
            Return Me.GetRelObject(Of Groups)(NameOf(Groups))
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Versionen zurück
    ''' </summary>
    ''' <returns>Gibt die Versionen als <see cref="DBVersions"/> zurück</returns>
    <XmlIgnore(), Browsable(True), [ReadOnly](False)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "VersionsDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "VersionsDescription")>
    Public ReadOnly Property Versions As DBVersions
        Get
            If Me.GetRelObject(Of DBVersions)(NameOf(Versions)) Is Nothing Then
                Me.SetRelObject(NameOf(Versions), New DBVersions(Me))
                ' The ListChanged handler is attached here when the list is created, and by
                ' OpenXml to the loaded list that it puts in place.
                AddHandler Me.GetRelObject(Of DBVersions)(NameOf(Versions)).ListChanged, AddressOf Versions_ListChanged
            End If
            Return Me.GetRelObject(Of DBVersions)(NameOf(Versions))
        End Get
    End Property

    ''' <summary>
    ''' Writes the versions to XML as Versions with one DBVersion element each. The default indexer of
    ''' DBVersions looks up by number, so XmlSerializer cannot write that list itself.
    ''' </summary>
    <XmlArray(NameOf(Versions)), XmlArrayItem(GetType(DBVersion)), Browsable(False)>
    Public Property VersionsSerialized As DBVersion()
        Get
            Return Me.Versions.ToArray()
        End Get
        Set(value As DBVersion())
            For Each ver As DBVersion In value
                Me.Versions.Add(ver)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Gibt die Beziehungen zurück
    ''' </summary>
    ''' <returns>Gibt die Beziehungen als <see cref="Relations"/> zurück</returns>
    <XmlElement(GetType(Relations)), Browsable(False), [ReadOnly](False)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "RelationsDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "RelationsDescription")>
    Public ReadOnly Property Relations As Relations
        Get
            If Me.GetRelObject(Of Relations)(NameOf(Relations)) Is Nothing Then
                Me.SetRelObject(NameOf(Relations), New Relations(Me))
            End If
            Return Me.GetRelObject(Of Relations)(NameOf(Relations))
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Anzahl der Spalten zurück die in dem Schlüssel hinzugefügt wurden
    ''' </summary>
    ''' <returns>Gibt die Anzahl der Spalten als <see cref="Integer"/> zurück</returns>
    <XmlIgnore(), Browsable(True)> _
    <DefaultValue(0)> _
    <[ReadOnly](True)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "TotalColumnsDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "TotalColumnsDescription")>
    Public ReadOnly Property TotalColumns As Integer
        Get
            ' GetLastVersion adds a version when none exist, so reading this can change Versions.
            If Me.LastVersionWithAllTables Is Nothing Then
                Return 0
            End If
            Return Me.LastVersionWithAllTables.TotalColumns
        End Get
    End Property

    ''' <summary>
    ''' Gibt den Dateinamen und den Pfad des Objektes zurück
    ''' </summary>
    ''' <returns>Gibt den Dateinamen und den Pfad des Objektes als <see cref="String"/> zurück, wenn kein Pfade festgelegt ist wird ein leerer Text zurückgegeben</returns>
    ''' <remarks>
    ''' Dieses Feature ist nur Lesbar
    ''' </remarks>
    <XmlIgnore(), Browsable(True)> _
    <DefaultValue("")> _
    <[ReadOnly](True)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "FileNameDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "FileNameDescription")>
    Public ReadOnly Property FileName As String
        Get
            ' Any blank part makes the result empty. For example, "defs", "Main" and ".dbdf" give
            ' "defs\Main.dbdf".
            If String.IsNullOrWhiteSpace(Me.Path) Then Return ""
            If String.IsNullOrWhiteSpace(Me.Name) Then Return ""
            If String.IsNullOrWhiteSpace(Me.Extension) Then Return ""
            Return System.IO.Path.Combine(Me.Path, Me.Name & Me.Extension)
        End Get
    End Property

    ''' <summary>
    ''' Gibt die aktuellste Version zurück
    ''' </summary>
    ''' <returns>Gibt die aktuellste Version als <see cref="DBVersion"/> zurück, wenn keine Version vorhanden ist wird eine neue Version angelegt</returns>
    <XmlIgnore(), Browsable(False), [ReadOnly](True)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "GetLastVersionDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "GetLastVersionDescription")>
    Public ReadOnly Property GetLastVersion As DBVersion
        Get
            ' Reading this property on an empty list adds a version. That raises ItemAdded, which
            ' also clears the cached LastVersionWithAllTables.
            If Me.Versions.Count <= 0 Then
                Return Me.Versions.AddNew()
            End If
            ' The highest Number is passed to Item. With Numbers 1, 2 and 3 this calls Item(3).
            Dim id As Integer = Me.Versions.Max(Function(ver) ver.Number)
            Return Me.Versions.Item(id)
        End Get
    End Property
    ''' <summary>
    ''' Gibt die aktuellste Version mit allen Tabellen zurück
    ''' </summary>
    ''' <returns>Gibt die aktuellste Version als <see cref="DBVersion"/> zurück, Wenn keine Version vorhanden ist dann <c>Nothing</c></returns>
    ''' <remarks>
    ''' Ausgenommen sind Löschmarkierte Tabellen
    ''' </remarks>
    <XmlIgnore(), Browsable(False), [ReadOnly](True)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "LastVersionWithAllTablesDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "LastVersionWithAllTablesDescription")>
    Public ReadOnly Property LastVersionWithAllTables As DBVersion
        Get
            ' The cached view is kept until Versions_ListChanged clears it on an add or delete.
            If Me.GetRelObject(Of DBVersion)(NameOf(LastVersionWithAllTables)) Is Nothing Then
                Dim ver As DBVersion = Me.GetLastVersion
                If ver Is Nothing Then
                    Return Nothing
                End If
                ' The view of the version is cached, not the version object itself.
                Me.SetRelObject(NameOf(LastVersionWithAllTables), ver.View)
            End If
            Return Me.GetRelObject(Of DBVersion)(NameOf(LastVersionWithAllTables))
        End Get
    End Property

    ''' <summary>
    ''' Gibt an ob die Datei bereits gespeichert wurde
    ''' </summary>
    ''' <returns>Gibt an ob die Datei bereits gespeichert wurde, wenn es als Neue Datei gilt dann False, ansonsten True</returns>
    ''' <remarks>
    ''' Sollten schon Daten geändert worden sein dann bleibt der Wert auf True, erst wenn die Datei das erste Mal gespeichert oder geöffnet wurde kann der Wert auf False gesetzt werden
    ''' </remarks>
    <XmlIgnore(), Browsable(False), [ReadOnly](True)> _
    <DefaultValue(True)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "IsStoredDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "IsStoredDescription")>
    Public ReadOnly Property IsStored As Boolean
        Get
            Return _isStored
        End Get
    End Property
    Private _isStored As Boolean

    ''' <summary>
    ''' Gibt an ob die Versionen gelöscht werden können oder nicht
    ''' </summary>
    ''' <returns>Gibt an ob die Version gelöscht werden kann als <see cref="Boolean"/> zurück, True wenn die Version gelöscht werden kann, ansonsten False</returns>
    <XmlIgnore(), Browsable(False), [ReadOnly](True)> _
    <ExportTo(ExportTo.None)> _
    <SRCategory(GetType(ResMngr), "CategoryGeneral")> _
<SRDisplayName(GetType(DBDefinitionFile), "CanRemoveObjectDisplayName"),
    SRDescription(GetType(DBDefinitionFile), "CanRemoveObjectDescription")>
    Public ReadOnly Property CanRemoveObject() As Boolean
        Get
            ' This is True with zero or one version and False with two or more.
            Return Me.Versions.Count <= 1
        End Get
    End Property

#Region "Methoden zum öffnen der Datei"

    ''' <summary>
    ''' Öffnet die Datei in der Anwendung
    ''' </summary>
    ''' <param name="fileName">Enthält den Dateipfad der geöffnet werden soll</param>
    ''' <exception cref="ArgumentException">Wenn kein Dateiname übergeben wurde oder die Datei nicht vorhanden ist</exception>
    ''' <exception cref="ArgumentException">Wenn die angegebene Datei nicht das richtige Dateiformat hat</exception>
    Public Sub Open(ByVal fileName As String)
        ' Test ob ein Dateiname übergeben wurde
        If fileName Is Nothing OrElse String.IsNullOrEmpty(fileName) Then Throw New ArgumentException("Es wurde kein Dateiname übergeben!", NameOf(fileName))
        ' All checks run before the Try, so invalid input changes neither the name fields nor the
        ' event flags. The extension is matched ignoring case, so ".DBDF" is accepted.
        If File.Exists(fileName) = False Then Throw New ArgumentException("Die übergebene Datei """ & fileName & """ konnte nicht gefunden werden!", NameOf(fileName))
        If System.IO.Path.GetExtension(fileName).Equals(FileExtension, StringComparison.OrdinalIgnoreCase) = False Then Throw New ArgumentException("Falsche Dateierweiterung. Es können nur Dateien mit der Erweiterung """ & FileExtension & """ geöffnet werden.", NameOf(fileName))
        Try
            ' The name fields are set before events are deactivated, so their notifications,
            ' including FileName, can still be raised.
            Me.Name = System.IO.Path.GetFileNameWithoutExtension(fileName)
            Me.Extension = System.IO.Path.GetExtension(fileName)
            Me.Path = System.IO.Path.GetDirectoryName(fileName)
            DeactivateEvents(False)
            ' Vorhandene Datei abholen und öffnen
            OpenXml(fileName)

        Catch ex As Exception
            Throw
        Finally
            ' Sortierung hinzufügen wieder
            AddSorting()
            ' This runs even when reading failed, so NoRunChangedEvent always ends False after
            ' Open.
            ActivateEvents()
        End Try

    End Sub
    ''' <summary>
    ''' Öffnet die Datei aus einem Array
    ''' </summary>
    ''' <param name="fileData">Enthält die Daten der Datei</param>
    ''' <exception cref="ArgumentNullException">Wenn das <paramref name="fileData"/>-Array <c>Nothing</c> ist</exception>
    ''' <exception cref="ArgumentException">Wenn das <paramref name="fileData"/>-Array leer ist</exception>
    Public Sub Open(ByVal fileData As Byte())
        ' Testen ob eine Datei übergeben wurde
        If fileData Is Nothing Then Throw New ArgumentNullException(NameOf(fileData))
        If fileData.Length = 0 Then Throw New ArgumentException("Das Byte-Array ist leer!", NameOf(fileData))

        Try
            ' This overload sets no Name, Path or Extension, and leaves ReferencePath as read.
            ' FileName therefore stays as it was, and Save throws on a new instance.
            DeactivateEvents(False)

            ' Stream erstellen
            Using memStreamFile As New MemoryStream()
                ' Schreiben
                memStreamFile.Write(fileData, 0, fileData.Length)
                ' The stream is rewound so the reader starts at the first written byte.
                memStreamFile.Seek(0, SeekOrigin.Begin)

                ' Datei Öffnen
                OpenXml(memStreamFile)
            End Using
        Catch ex As Exception
            Throw
        Finally
            ' Sortierung hinzufügen wieder
            AddSorting()
            ActivateEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Öffnet die Datei und übernimmt deren Inhalt
    ''' </summary>
    ''' <param name="fileName">Enthält den Dateipfad zu einer Datei</param>
    Private Sub OpenXml(ByVal fileName As String)
        ' Wenn der Dateipfad leer ist, Ausnahme auslösen
        If fileName Is Nothing OrElse String.IsNullOrEmpty(fileName) Then Throw New ArgumentException("Es wurde kein Dateiname übergeben!", NameOf(fileName))
        If File.Exists(fileName) = False Then Throw New ArgumentException("Die übergebene Datei """ & fileName & """ konnte nicht gefunden werden!", NameOf(fileName))
        ' Testen ob die Datei das richtige Format hat
        If System.IO.Path.GetExtension(fileName).ToUpperInvariant() <> FileExtension.ToUpperInvariant() Then Throw New ArgumentException("Falsches Dateiformat!", NameOf(fileName))
        ' FileShare.Read lets other readers open the file but blocks writers while it is read.
        ' Afterwards, ReferencePath falls back to this file's folder when it is blank or names a
        ' folder that no longer exists.
        Using fileStream As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            OpenXml(fileStream)
        End Using
        ' Prüft ob der Referenzpfad beim Letzen Speichern festgelegt wurde
        If Me.ReferencePath Is Nothing OrElse String.IsNullOrWhiteSpace(Me.ReferencePath) Then
            ' Wenn kein Referenzpfad angegeben wurde dann den Ordner der geöffneten Datei übernehmen
            Me.ReferencePath = System.IO.Path.GetDirectoryName(fileName)
        ElseIf Directory.Exists(Me.ReferencePath) = False Then
            ' Wenn der übergebene Pfad nicht mehr existiert, dann wieder den aktuellen Pfad übernehmen
            Me.ReferencePath = System.IO.Path.GetDirectoryName(fileName)
        End If
        ' Akzeptieren nachdem eine Datei gerade geöffnet wurde
        AcceptChanges()
    End Sub
    ''' <summary>
    ''' Lädt die Datei aus dem Stream
    ''' </summary>
    ''' <param name="fileStream">Enthält den Stream aus dem die Datei geöffnet werden soll</param>
    ''' <exception cref="ArgumentNullException">Wenn kein Stream an die Methode übergeben wurde</exception>
    Private Sub OpenXml(fileStream As Stream)
        ' Testen ob ein Stream Übergeben wurde
        If fileStream Is Nothing Then Throw New ArgumentNullException(NameOf(fileStream))

        Try
            ' Löschen von Sammlungen, um sicherzustellen, dass keine Einträge doppelt hinzugefügt werden
            If Me.Groups IsNot Nothing Then Me.Groups.Clear()
            ' The lists are emptied before reading. If deserialization throws, they stay empty and
            ' the exception propagates.
            If Me.Versions IsNot Nothing Then Me.Versions.Clear()
            If Me.Relations IsNot Nothing Then Me.Relations.Clear()

            Using xReader As New XmlTextReader(fileStream)
                ' With no resolver, external entities and DTD references are not fetched while
                ' reading.
                xReader.XmlResolver = Nothing
                Dim xml As New XmlSerializer(GetType(DBDefinitionFile))
                ' A complete second instance is built here. Only the properties copied below are
                ' taken over; SchemaVersion is not among them.
                Dim dbDefFile As DBDefinitionFile = CType(xml.Deserialize(xReader), DBDefinitionFile)

                ' Genormte Einträge übernehmen
                Me.IsCoded = dbDefFile.IsCoded
                Me.Product = dbDefFile.Product
                Me.EditedBy = dbDefFile.EditedBy
                Me.Modified = dbDefFile.Modified
                Me.ReferencePath = dbDefFile.ReferencePath

                ' Gruppierungen übernehmen
                Me.SetRelObject(NameOf(Groups), dbDefFile.Groups)
                ' The taken-over lists come from the temporary instance, so each one is handed
                ' this object through SetDBDefinition right after SetRelObject.
                Me.Groups.SetDBDefinition(Me)
                ' Versionsnummern übernehmen
                Me.SetRelObject(NameOf(Versions), dbDefFile.Versions)
                AddHandler Me.Versions.ListChanged, AddressOf Versions_ListChanged
                Me.Versions.SetDBDefinition(Me)
                ' Beziehungen übernehmen
                Me.SetRelObject(NameOf(Relations), dbDefFile.Relations)
                Me.Relations.SetDBDefinition(Me)
            End Using
            ' Akzeptieren nachdem eine Datei gerade geöffnet wurde
            AcceptChanges()

        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

#Region "Methoden zum Speichern der Datei"

    ''' <summary>
    ''' Speichert die Datei an selben Ort wo sie derzeit gespeichert ist
    ''' </summary>
    ''' <exception cref="InvalidOperationException">Wenn noch kein Dateiname festgelegt wurde</exception>
    Public Sub [Save]()
        ' FileName is empty unless Path, Name and Extension are all non-blank. Open(fileName) or
        ' SaveAs sets them; New() and Open(bytes) do not.
        If Me.FileName Is Nothing OrElse String.IsNullOrEmpty(Me.FileName) Then Throw New InvalidOperationException("Es ist keine Datei geöffnet, die gespeichert werden kann!")
        ' Speichert nach den gerade geladenen Eigenschaften wieder die Datei
        Me.SaveAs(Me.FileName)
    End Sub
    ''' <summary>
    ''' Speichert die Datei unter dem vorgegebenen Dateipfad
    ''' </summary>
    ''' <param name="fileName">Enthält den Dateipfad in dem die Datei abgelegt werden soll</param>
    Public Sub SaveAs(fileName As String)
        ' Using GetLastVersion adds a version to an empty file before saving.
        SaveAs(fileName, Me.GetLastVersion)
    End Sub
    ''' <summary>
    ''' Speichert die Datei unter dem vorgegebenen Dateipfad
    ''' </summary>
    ''' <param name="fileName">Enthält den Dateipfad in der die Datei abgelegt werden soll</param>
    ''' <param name="version">Enthält die Version die gespeichert werden soll</param>
    ''' <exception cref="ArgumentException">Wenn kein Dateipfad angegeben wurde oder der Ordner nicht vorhanden ist</exception>
    Private Sub SaveAs(fileName As String, version As DBVersion)
        If fileName Is Nothing OrElse String.IsNullOrEmpty(fileName) Then Throw New ArgumentException("Es wurde kein Dateipfad angegeben!", NameOf(fileName))
        If Directory.Exists(System.IO.Path.GetDirectoryName(fileName)) = False Then Throw New ArgumentException("Der Ordner """ & System.IO.Path.GetDirectoryName(fileName) & """ in dem die Datei gespeichert werden soll konnte nicht gefunden werden!", NameOf(fileName))
        If System.IO.Path.GetExtension(fileName).Equals(FileExtension, StringComparison.OrdinalIgnoreCase) = False Then Throw New ArgumentException("Falsche Dateierweiterung. Es können nur Dateien mit der Erweiterung """ & FileExtension & """ gespeichert werden.", NameOf(fileName))

        ' The version is only checked for Nothing.
        If version Is Nothing Then Throw New ArgumentNullException(NameOf(version))

        Try
            ' These are set before writing. If the write fails, they keep the new values.
            Me.Name = System.IO.Path.GetFileNameWithoutExtension(fileName)
            Me.Extension = System.IO.Path.GetExtension(fileName)
            Me.Path = System.IO.Path.GetDirectoryName(fileName)

            DeactivateEvents(False)
            ' Datei schreiben
            SaveXml(fileName)

        Catch ex As Exception
            Throw
        Finally
            ActivateEvents()
        End Try

        ' prüfen ob die Datei als gespeichert gilt
        If _isStored = False Then
            ' This is reached only after a successful write, because errors above are rethrown.
            ' The event fires only on the change from False to True.
            _isStored = True
            OnIsStoredChangedCore()
        End If
    End Sub
    ''' <summary>
    ''' Speichert die Datei unter den angegebenen Pfad
    ''' </summary>
    ''' <param name="fileName">Enthält den Dateipfad unter dem die Datei abgelegt werden soll</param>
    Private Sub SaveXml(ByVal fileName As String)
        If fileName Is Nothing OrElse String.IsNullOrEmpty(fileName) Then Throw New ArgumentException("Es wurde kein Dateipfad angegeben!", NameOf(fileName))
        If Directory.Exists(System.IO.Path.GetDirectoryName(fileName)) = False Then Throw New ArgumentException("Der Ordner """ & System.IO.Path.GetDirectoryName(fileName) & """ in dem die Datei gespeichert werden soll konnte nicht gefunden werden!", NameOf(fileName))
        Try
            ' The path is rebuilt from Path and Name with the constant extension, so the
            ' argument's spelling is not kept. For example, "defs\Main.DBDF" is written as
            ' "defs\Main.dbdf".
            fileName = System.IO.Path.Combine(Me.Path, Me.Name & FileExtension)
            ' After every save, ReferencePath is the folder that was written to.
            Me.ReferencePath = System.IO.Path.GetDirectoryName(fileName)

            ' Anwenden der derzeitigen Eigenschaften
            AcceptChanges()
            ' Changes are accepted before writing, so they stay accepted even if the write fails.
            ' XmlWriter.Create overwrites an existing file.
            Using xmlWriter As XmlWriter = XmlWriter.Create(fileName, GetXmlWriterSettings)
                ' The file gets a clone, not this object. Clone applies AddSortingById to the
                ' copy, so the written order is by Id with Versions ascending by Number, whatever
                ' sorting this object shows.
                Dim dbDef As DBDefinitionFile = CType(Me.Clone, DBDefinitionFile)
                Dim xml As New XmlSerializer(GetType(DBDefinitionFile))
                ' Serialize DatenDefinitionsFile
                xml.Serialize(xmlWriter, dbDef)

            End Using
            ' Wieder die Sortierung hinzufügen
            RemoveSorting()
            ' Sorting is cleared and reapplied so this object goes back to name order, with
            ' Versions descending.
            AddSorting()

        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Fügt eine Sortierung hinzu damit beim Speichern die Tabellen nach Ihren Namen sortiert abgespeichert werden
    ''' </summary>
    Friend Sub AddSorting()
        ' Versions are sorted newest first. This is the opposite direction to AddSortingById.
        Me.Groups.Sort = NameOf(Group.Name)
        Me.Versions.Sort = NameOf(DBVersion.Number)
        Me.Versions.Direction = ListSortDirection.Descending
        Me.Relations.Sort = NameOf(Relation.Name)

        For Each item As DBVersion In Me.Versions
            AddSorting(item)
        Next
    End Sub
    ''' <summary>
    ''' Fügt eine Sortierung hinzu damit beim Speichern die Tabellen nach Ihren Namen sortiert abgespeichert werden
    ''' </summary>
    Friend Shared Sub AddSorting(version As DBVersion)
        Try
            ' Groups of a version may be Nothing. Tables and Methods are used without a check.
            If version.Groups IsNot Nothing Then version.Groups.Sort = NameOf(Group.Name)
            ' This sort has several keys, separated by commas: Deleted first, then GroupId, then
            ' Name.
            version.Tables.Sort = NameOf(Table.Deleted) & ", " & NameOf(Table.GroupId) & ", " & NameOf(Table.Name)
            version.Methods.Sort = NameOf(Method.Name)
            For Each itm As Table In version.Tables
                itm.Columns.Sort = NameOf(Column.Deleted) & ", " & NameOf(Column.Number)
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Entfernet eine Sortierung das beim Speichern die Tabellen nach Ihren Namen sortiert abgespeichert werden
    ''' </summary>
    Friend Sub RemoveSorting()
        Me.Groups.Sort = Nothing
        Me.Versions.Sort = Nothing
        Me.Relations.Sort = Nothing

        For Each ver As DBVersion In Me.Versions
            If ver.Groups IsNot Nothing Then ver.Groups.Sort = Nothing
            ver.Tables.Sort = Nothing
            ver.Methods.Sort = Nothing
            For Each itm As Table In ver.Tables
                itm.Columns.Sort = Nothing
            Next itm
        Next
    End Sub
    ''' <summary>
    ''' Fügt eine Sortierung hinzu damit die Einträge nach Ihrer Id sortiert werden
    ''' </summary>
    Friend Sub AddSortingById()
        ' Everything is sorted by Id here, and Versions are ascending.
        Me.Groups.Sort = NameOf(CompilerObject.Id)
        Me.Versions.Sort = NameOf(DBVersion.Number)
        Me.Versions.Direction = ListSortDirection.Ascending
        Me.Relations.Sort = NameOf(CompilerObject.Id)

        For Each ver As DBVersion In Me.Versions
            If ver.Groups IsNot Nothing Then ver.Groups.Sort = NameOf(CompilerObject.Id)
            ver.Tables.Sort = NameOf(CompilerObject.Id)
            ver.Methods.Sort = NameOf(CompilerObject.Id)
            For Each itm As Table In ver.Tables
                itm.Columns.Sort = NameOf(CompilerObject.Id)
            Next itm
        Next
    End Sub
    ''' <summary>
    ''' Deaktivert innere Funktionen die das Geladene Dokument sichern damit Geladene Werte nicht als Bearbeitungen erfasst werden
    ''' </summary>
    ''' <param name="skipRaiseChangedEvents">Enthählt den Wert zum Löschen oder Wiederherstellen der Ereignisauslösung von <see cref="EditableObject.RaiseChangedEvents"/></param>
    Friend Sub DeactivateEvents(skipRaiseChangedEvents As Boolean)
        ' These flags are set through the type name and affect all objects, not only this file.
        ' The argument is assigned as is, so passing False turns change events off and passing
        ' True leaves them on.
        EditableObject.RaiseChangedEvents = skipRaiseChangedEvents
        NoRunChangedEvent = True
        EditableObjectExtended.NoRaiseAcceptChangesCommitted = True
        Me.Groups.RaiseListChangedEvents = False
        Me.Versions.RaiseListChangedEvents = False
        Me.Relations.RaiseListChangedEvents = False
    End Sub
    ''' <summary>
    ''' Aktivert innere Funktionen die das Geladene Dokument sichern damit Geladene Werte nicht als Bearbeitungen erfasst werden
    ''' </summary>
    Friend Sub ActivateEvents()
        ' There is no nesting count. Each call switches everything back on, whatever state existed
        ' before the matching DeactivateEvents.
        Me.Groups.RaiseListChangedEvents = True
        Me.Versions.RaiseListChangedEvents = True
        Me.Relations.RaiseListChangedEvents = True
        NoRunChangedEvent = False
        EditableObjectExtended.NoRaiseAcceptChangesCommitted = False
        EditableObject.RaiseChangedEvents = True
    End Sub
    ''' <summary>
    ''' Gibt den Namen der Definionsdatei zurück
    ''' </summary>
    ''' <returns>Gibt den Namen der Definitionsdatei als <see cref="String"/> zurück</returns>
    Public Overrides Function ToString() As String
        If Me.Name Is Nothing OrElse String.IsNullOrEmpty(Me.Name) Then Return ""
        Return Me.Name
    End Function

    ''' <summary>
    ''' The user and the time are stamped only on the change from stored to not stored.
    ''' </summary>
    Private Sub SetNotStored()
        If _isStored Then
            _isStored = False
            OnIsStoredChangedCore()
            Me.EditedBy = My.User.Name
            Me.Modified = Date.Now
        End If
    End Sub
    ''' <summary>
    ''' Überprüft die Werte des Objektes ob diese Korrekt gesetzt sind
    ''' </summary>
    ''' <returns>Gibt zurück ob die Prüfung erfolgreich war</returns>
    Protected Overrides Function Validating() As Boolean
        ' Only Name is checked; an empty name marks the Name column with an error.
        Dim valid As Boolean = True
        If Me.Name Is Nothing OrElse String.IsNullOrEmpty(Me.Name) Then
            valid = False
            SetColumnError("Der Name darf nicht leer sein!", NameOf(Name))
        End If
        Return valid
    End Function

    ''' <summary>
    ''' When changes appear and events are not suppressed, the user and the time are stamped. When
    ''' suppressed, the base call is skipped as well.
    ''' </summary>
    Protected Overrides Sub OnHasChangesChanged(hasChanges As Boolean)
        If hasChanges Then
            If NoRunChangedEvent = True Then Return
            Me.EditedBy = My.User.Name
            Me.Modified = Date.Now
        End If
        MyBase.OnHasChangesChanged(hasChanges)
    End Sub

    ''' <summary>
    ''' When suppressed, the base notification is skipped entirely. A change to Name, Path or
    ''' Extension also announces FileName; that nested call passes through here again and matches no
    ''' case.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        If NoRunChangedEvent Then Return
        Select Case propertyName
            Case NameOf(Name), NameOf(Path), NameOf(Extension)
                OnPropertyChanged(NameOf(FileName))
        End Select
        MyBase.OnPropertyChanged(propertyName)
    End Sub

    ''' <summary>
    ''' Only additions and deletions clear the cache. Other change types keep the cached view.
    ''' </summary>
    Private Sub Versions_ListChanged(sender As Object, e As ListChangedEventArgs)
        Select Case e.ListChangedType
            Case ListChangedType.ItemAdded, ListChangedType.ItemDeleted
                SetRelObject(Of DBVersion)(NameOf(LastVersionWithAllTables), Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' Only a commit that carried changes marks the file as not stored.
    ''' </summary>
    Protected Overrides Sub OnAcceptChangesCommitted(hasChanges As Boolean)
        If hasChanges Then SetNotStored()
        MyBase.OnAcceptChangesCommitted(hasChanges)
    End Sub

    ''' <summary>
    ''' Wird ausgelöst wenn <see cref="IsStored"/> verändert wurde
    ''' </summary>
    Public Event IsStoredChanged As EventHandler

    Private Sub OnIsStoredChangedCore()
        OnIsStoredChanged()
    End Sub
    ''' <summary>
    ''' Löst das Ereignis <see cref="IsStoredChanged"/> aus
    ''' </summary>
    ''' <remarks>
    ''' Die Exportierte Methode ermöglicht es von außen das Ereignis zum Ändern der Eigenschaft auszulösen
    ''' </remarks>
    Protected Overridable Sub OnIsStoredChanged()
        RaiseEvent IsStoredChanged(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Überprüft zwei Objekte auf Gleicheit
    ''' </summary>
    ''' <param name="obj">Enthält die Eingabewerte als Object</param>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Equality uses FileName, case-insensitively, so two files without a path compare equal.
        If obj Is Nothing OrElse Me.GetType().Equals(obj.GetType()) = False Then Return False
        ' Überprüfen der Spezifischen Daten
        Dim data As DBDefinitionFile = CType(obj, DBDefinitionFile)
        ' Objekte anhand der Dateinamen vergleichen
        Return Me.FileName.ToUpperInvariant() = data.FileName.ToUpperInvariant()
    End Function
    ''' <summary>
    ''' Gibt einen HashCode des Objektes zurück
    ''' </summary>
    ''' <returns>Gibt den HashCode des Objektes als <see cref="Integer"/> zurück</returns>
    Public Overrides Function GetHashCode() As Integer
        ' The hash follows FileName. Changing Name, Path or Extension changes the hash of an
        ' object already stored in a hashed collection.
        Return Me.FileName.ToUpperInvariant().GetHashCode()
    End Function
    Public Shared Operator =(ByVal objA As DBDefinitionFile, ByVal objB As DBDefinitionFile) As Boolean
        If objA Is Nothing Then Return objB Is Nothing
        Return objA.Equals(objB)
    End Operator
    Public Shared Operator <>(ByVal objA As DBDefinitionFile, ByVal objB As DBDefinitionFile) As Boolean
        If objA Is Nothing Then Return objB IsNot Nothing
        Return Not objA.Equals(objB)
    End Operator
    ''' <summary>
    ''' Indentation is two spaces and the XML declaration is written. NewLineHandling.None leaves
    ''' line breaks inside values unchanged.
    ''' </summary>
    Friend Shared Function GetXmlWriterSettings() As XmlWriterSettings
        Return New XmlWriterSettings With {
            .Indent = True, .IndentChars = "  ",
            .OmitXmlDeclaration = False, .NewLineHandling = NewLineHandling.None}
    End Function

    ''' <summary>
    ''' This is a deep copy made by an XML round trip, so only serialized members are copied. Name,
    ''' Path and Extension are XmlIgnore, so the copy's FileName is empty.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim clonedFile As DBDefinitionFile
        ' The shared flag is saved here and restored below, so cloning does not leave
        ' notifications switched on or off for other instances.
        Dim noRunBackup As Boolean = NoRunChangedEvent
        NoRunChangedEvent = True

        Using memStreamFile As New MemoryStream()
            Dim xmlWriter As XmlWriter = XmlWriter.Create(memStreamFile, GetXmlWriterSettings)
            Dim xml As New XmlSerializer(GetType(DBDefinitionFile))
            ' Serialize DatenDefinitionsFile
            xml.Serialize(xmlWriter, Me)

            ' The stream is rewound so the serialized data is read back from the start.
            memStreamFile.Seek(0, SeekOrigin.Begin)

            Dim xReader As New XmlTextReader(memStreamFile)
            clonedFile = CType(xml.Deserialize(xReader), DBDefinitionFile)
            ' The copy starts without pending changes and is sorted by Id.
            clonedFile.AcceptChanges()
            clonedFile.AddSortingById()
        End Using

        NoRunChangedEvent = noRunBackup
        Return clonedFile
    End Function

#End Region

End Class
