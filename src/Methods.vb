' Holds the Method entries of one database version and keeps each of them pointed at it. Every
' insert passes through InsertItem, which calls Method.SetDbVersion with the stored version, so
' inserting needs a non-null version; SetDbVersion re-points the whole list. Add refuses null and
' any method equal to one already held, which under Method's equality means the same name ignoring
' case.
Imports Ixtelix.Core

<Serializable, Xml.Serialization.XmlType> _
Public Class Methods
    Inherits BaseObjects(Of Method)

#Region " Felder "

    <NonSerialized> _
    Private _dbVersion As DBVersion

#End Region

#Region " Constructors "

    Friend Sub New(dbVersion As DBVersion)
        ' May be Nothing here; SetDbVersion supplies it later.
        _dbVersion = dbVersion
    End Sub

#End Region

#Region " Methods "

    Public Shadows Sub Add(method As Method)
        If method Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "method")
        ' Equality is by name ignoring case, so "Load" is refused when "LOAD" is present, whatever
        ' their versions.
        If Me.Exists(method) Then Throw New ArgumentException("Die Methode """ & method.ToString() & """ wurde der Liste bereits hinzugefügt!", "method")

        MyBase.Add(method)
    End Sub

    ''' <summary>
    ''' Searches the Method in the Collection
    ''' </summary>
    ''' <param name="name">Name of the Method</param>
    ''' <returns>Method if exists, otherwise <see cref="System.Nothing">Nothing</see></returns>
    Public Function Find(name As String) As Method
        ' Null or empty names return Nothing; otherwise the first match by invariant upper-casing
        ' is returned.
        If name Is Nothing OrElse name.Length <= 0 Then Return Nothing

        For Each obj As Method In Me
            If obj.Name.ToUpperInvariant() = name.ToUpperInvariant() Then Return obj
        Next
        Return Nothing
    End Function

    Friend Sub SetDbVersion(dbver As DBVersion)
        If dbver Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), "dbver")

        _dbVersion = dbver
        For Each method As Method In Me
            method.SetDbVersion(_dbVersion)
        Next
    End Sub

#Region " Private "

    Private Overloads Function Exists(method As Method) As Boolean
        For Each obj As Method In Me
            If obj = method Then Return True
        Next
        Return False
    End Function

#End Region

#Region " Friend "

    ''' <summary>
    ''' Checks if the Method is already defined in this Version
    ''' </summary>
    ''' <param name="name">Name</param>
    ''' <param name="excludeIndex">Row that be excluded by the Check</param>
    Friend Overloads Function Exists(name As String, excludeIndex As Integer) As Boolean
        ' Method.Validating calls this with the method's own Index as excludeIndex, so a method is
        ' not counted against itself.
        If name Is Nothing OrElse String.IsNullOrEmpty(name) Then Return False

        For Each item As Method In Me
            If item.Name.ToUpperInvariant() = name.ToUpperInvariant() And Not item.Index = excludeIndex Then Return True
        Next

        Return False
    End Function

#End Region

#Region " Overrides "

    Protected Overrides Sub InsertItem(index As Integer, item As Method)
        ' Throws through Method.SetDbVersion when this list has no version yet.
        item.SetDbVersion(_dbVersion)

        MyBase.InsertItem(index, item)
    End Sub

#End Region

#End Region

End Class
