' Keeps the Column objects that belong to one Table and renders several table-related values as
' display text for property grids. Columns checks version and uniqueness rules when a column is
' added, assigns the owner table on every insertion, and gives new rows the next free number and
' the newest version. In a view version, removing a column also removes it from the same table in
' the definition file's last version. Its lookups match by reference, Id, name, number or caption,
' and some skip deleted columns or one index. The converters only turn values into strings and
' refuse string input.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Xml.Serialization

Imports Ixtelix.Core
Imports Ixtelix.Core.Extensions

<Serializable, XmlTypeAttribute()> Public Class Columns
  Inherits BaseObjects(Of Column)

  ''' <summary>
  ''' Marked non-serialized, so after deserialization it stays Nothing until SetTable is called;
  ''' Add, InsertItem and AddNewCore all read it and fail without it.
  ''' </summary>
  <NonSerialized()> Private _table As Table

  Friend Sub New(ByVal table As Table)
    If (table Is Nothing) Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), NameOf(table))
    SetTable(table)
  End Sub

  <XmlIgnore()>
  <Browsable(False)>
  <[ReadOnly](False)>
  <SRDisplayName(GetType(Table), NameOf(Table.ActiveColumnsDisplayName))>
  <SRDescription(GetType(Table), NameOf(Table.ActiveColumnsDescription))>
  Public ReadOnly Property ActiveColumns As ReadOnlyCollection(Of Column)
    Get
      ' Builds a new snapshot on each call, so later changes to the collection do not show in a
      ' collection already returned. Example: numbers 3, 1 and a deleted 2 give the order 1, 3.
      Dim list = (From c As Column In Me Where Not c.Deleted Order By c.Number).ToList
      Return New ReadOnlyCollection(Of Column)(list)
    End Get
  End Property

  <XmlIgnore()>
  <Browsable(False)>
  <[ReadOnly](False)>
  <SRDisplayName(GetType(Table), NameOf(Table.DisplayName))>
  <SRDescription(GetType(Table), NameOf(Table.Description))>
  Public ReadOnly Property Table As Table
    Get
      Return Me._table
    End Get
  End Property

  ''' <summary>
  ''' Adds through the version and duplicate checks below before the base list sees the column; a
  ''' null column is rejected first, which ExistsById relies on.
  ''' </summary>
  Public Overloads Sub Add(ByVal column As Column)
    If column Is Nothing Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), NameOf(column))

    ' With the strong check the versions must match exactly; without it the column may be older
    ' but never newer. Example: for table version 5, a column of version 4 passes only when the
    ' check is disabled, and version 6 always fails.
    If (Not DBVersions.DisableStrongVersionCheck) Then
      If (column.Version <> Me._table.Version) Then
        Throw New InvalidOperationException("Die Version der Spalte """ & column.Name & """ muss gleich wie die Version der Tabelle """ & Me._table.Name & """ sein, der die Spalte hinzugefügt wird!")
      End If
    ElseIf (column.Version > Me._table.Version) Then
      Throw New InvalidOperationException("Die Version der Spalte """ & column.Name & """ darf nicht grösser als die Version der Tabelle """ & Me._table.Name & """ sein, der die Spalte hinzugefügt wird!")
    End If

    ' Rejects the same instance first, then any other column with the same Id, deleted columns
    ' included.
    If (Me.Exists(column)) Then Throw New ArgumentException("Die Spalte """ & column.ToString & """ wurde der Liste bereits hinzugefügt!", NameOf(column))
    If (Me.ExistsById(column)) Then Throw New ArgumentException("Die Spalte """ & column.ToString & """ mit der ID """ & column.Id.ToString(CultureInfo.CurrentCulture) & """ wurde der Liste bereits hinzugefügt!", NameOf(column))

    MyBase.Add(column)
  End Sub

  ''' <summary>
  ''' Clones the source and adds the clone through Add, so the same version and Id checks apply; if
  ''' this list already holds a column with the source's Id, the call throws.
  ''' </summary>
  Friend Sub CopyColumnAndAdd(ByVal srcCol As Column)
    If (srcCol Is Nothing) Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), NameOf(srcCol))
    Me.Add(DirectCast(srcCol.Clone, Column))
  End Sub

  ''' <summary>
  ''' Replaces only the owner reference; columns already in the list are not reassigned here, only
  ''' new insertions get this table.
  ''' </summary>
  Friend Sub SetTable(ByVal table As Table)
    If (table Is Nothing) Then Throw New ArgumentException(ResMngr.Get("ExceptionNullReference"), NameOf(table))
    Me._table = table
  End Sub

  ''' <summary>
  ''' Matches by Id and returns the first hit, whether or not that column is deleted.
  ''' </summary>
  Public Overloads Function Find(ByVal col As Column) As Column
    If (col Is Nothing) Then Return Nothing

    For Each c As Column In Me
      If (c.Id = col.Id) Then Return c
    Next
    Return Nothing
  End Function

  Public Overloads Function Find(ByVal name As String) As Column
    ' The comparison is ordinal and ignores case; deleted columns can also be returned.
    If (name Is Nothing OrElse String.IsNullOrEmpty(name)) Then Return Nothing

    For Each c As Column In Me
      If (c.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) Then Return c
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns the first column with this number, deleted ones included, or Nothing if none has it.
  ''' </summary>
  Public Overloads Function Find(ByVal number As Int32) As Column
    For Each c As Column In Me
      If (c.Number = number) Then Return c
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Checks for a clash with another live column's number, leaving out the column whose Index
  ''' equals excludeIndex. Example: number 1 at Index 0 and number 2 at Index 1; Exists(2, 1) is
  ''' False, while Exists(2, 0) is True.
  ''' </summary>
  Friend Overloads Function Exists(ByVal number As Int32, ByVal excludeIndex As Int32) As Boolean
    If (Me.Count = 0) Then Return False
    Dim result = (From itm In Me Where Not (itm.Deleted) AndAlso itm.Number = number AndAlso Not (itm.Index = excludeIndex))
    If (result.Count >= 1) Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Counts deleted columns too and compares invariant upper case, unlike the overload with
  ''' excludeIndex, which skips deleted columns and uses current-culture case rules, so the two can
  ''' disagree on the same name.
  ''' </summary>
  Public Overloads Function Exists(ByVal name As String) As Boolean
    If (name Is Nothing OrElse String.IsNullOrEmpty(name)) Then Return False

    For Each c As Column In Me
      If (c.Name.ToUpperInvariant = name.ToUpperInvariant) Then Return True
    Next
    Return False
  End Function

  ''' <summary>
  ''' A blank or whitespace-only name never clashes, and neither does a deleted column.
  ''' </summary>
  Friend Overloads Function Exists(ByVal name As String, ByVal excludeIndex As Int32) As Boolean
    If (String.IsNullOrWhiteSpace(name)) Then Return False
    If (Me.Count = 0) Then Return False
    Dim result = (From itm In Me Where Not (itm.Deleted) AndAlso String.Equals(itm.Name, name, StringComparison.CurrentCultureIgnoreCase) AndAlso Not (itm.Index = excludeIndex))
    If (result.Count >= 1) Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Same rules as the name check, applied to Caption: current-culture case-insensitive, deleted
  ''' columns and the excluded Index ignored.
  ''' </summary>
  Friend Function ExistsCaption(caption As String, excludeIndex As Int32) As Boolean
    If (String.IsNullOrWhiteSpace(caption)) Then Return False
    If (Me.Count = 0) Then Return False
    Dim result = (From itm In Me Where Not (itm.Deleted) AndAlso String.Equals(itm.Caption, caption, StringComparison.CurrentCultureIgnoreCase) AndAlso Not (itm.Index = excludeIndex))
    If (result.Count >= 1) Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Reference identity only; a different object with the same Id returns False here.
  ''' </summary>
  Friend Overloads Function Exists(ByVal column As Column) As Boolean
    For Each c As Column In Me
      If (c Is column) Then Return True
    Next
    Return False
  End Function

  ''' <summary>
  ''' Compares Id across all columns including deleted ones; the argument must not be Nothing, since
  ''' its Id is read.
  ''' </summary>
  Friend Overloads Function ExistsById(ByVal column As Column) As Boolean
    For Each c As Column In Me
      If (c.Id = column.Id) Then Return True
    Next
    Return False
  End Function

  ''' <summary>
  ''' Uses the base OriginalList rather than the visible items and returns the highest number plus
  ''' one, or 0 when it is missing or empty. Example: numbers 1, 4, 2 give 5, so a gap below the
  ''' maximum is never filled.
  ''' </summary>
  Friend Function GetNextNumber() As Int32
    If (Me.OriginalList Is Nothing) Then Return 0
    If (Me.OriginalList.Count <= 0) Then Return 0
    Return (Me.OriginalList.Max(Function(tmp) tmp.Number) + 1)
  End Function

  ''' <summary>
  ''' Every insertion path reaches this override, so each stored column gets this collection's table
  ''' before it enters the list.
  ''' </summary>
  Protected Overrides Sub InsertItem(ByVal index As Int32, ByVal item As Column)
    If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
    item.SetTable(Me._table)
    MyBase.InsertItem(index, item)
  End Sub

  Protected Overrides Sub RemoveItem(ByVal index As Int32)
    ' For a view version, the matching column is first removed from the table with the same Id in
    ' the definition file's last version, and that list's changes are accepted at once. Then the
    ' local removal runs.
    If (Me.Table.DBVersion.IsView) Then
      Dim col = Me(index)
      If (col IsNot Nothing) Then
        Dim lastTable = Me.Table.DBVersion.DBDefinitionFile.GetLastVersion.Tables.ItemById(Me.Table.Id)
        If (lastTable IsNot Nothing) Then
          lastTable.Columns.Remove(col)
          lastTable.Columns.AcceptChanges()
        End If
      End If
    End If
    MyBase.RemoveItem(index)
  End Sub

  Protected Overrides Function AddNewCore() As Object
    ' The base creates and inserts the item, so InsertItem has already set its table. The number
    ' and version are assigned afterwards.
    Dim newItem As Column = DirectCast(MyBase.AddNewCore(), Column)
    newItem.Number = Me._table.Columns.GetNextNumber()
    ' New columns always take the definition file's last version number, not this table's version.
    newItem.Version = Me._table.DBVersion.DBDefinitionFile.GetLastVersion.Number
    Return newItem
  End Function

End Class

'
' Converts the instance of the Relations object into a string representation.
'
Friend Class ConverterRelations
  Inherits TypeConverter

  ''' <summary>
  ''' String is the only target this converter adds; other targets go to the base converter.
  ''' </summary>
  Public Overloads Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
    If destinationType Is GetType(String) Then
      Return True
    End If
    Return MyBase.CanConvertTo(context, destinationType)
  End Function

  Public Overloads Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
    If (destinationType Is GetType(String) AndAlso TypeOf value Is Relations) Then
      Dim s = DirectCast(value, Relations)
      ' Shows only the relation count, formatted with the culture of the request.
      Return ResMngr.Format("CountOfRelations", s.Count.ToString(culture))
    End If
    Return MyBase.ConvertTo(context, culture, value, destinationType)
  End Function

  ''' <summary>
  ''' Refusing string input keeps the value from being edited as text.
  ''' </summary>
  Public Overloads Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
    If sourceType Is GetType(String) Then
      Return False
    End If
    Return MyBase.CanConvertFrom(context, sourceType)
  End Function

End Class

'
' Converts the instance of the Columns object into a string representation.
'
Friend Class ConverterColumns
  Inherits TypeConverter

  Public Overloads Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
    If destinationType Is GetType(String) Then
      Return True
    End If
    Return MyBase.CanConvertTo(context, destinationType)
  End Function

  Public Overloads Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
    If (destinationType Is GetType(String) AndAlso TypeOf value Is Columns) Then
      Dim s = DirectCast(value, Columns)
      ' Deleted columns are the total minus the active ones. Example: 10 columns with 3 deleted
      ' pass 10, 7 and 3 to the format.
      Dim deleted As Int32 = (s.Count - s.ActiveColumns.Count)
      Return ResMngr.Format("CountOfColumns", s.Count.ToString(culture), s.ActiveColumns.Count.ToString(culture), deleted.ToString(culture))
    End If
    Return MyBase.ConvertTo(context, culture, value, destinationType)
  End Function

  Public Overloads Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
    If sourceType Is GetType(String) Then
      Return False
    End If
    Return MyBase.CanConvertFrom(context, sourceType)
  End Function
End Class

'
' Converts the instance of the GroupId int32 value into a string representation.
'
Friend Class ConverterGroupId
  Inherits TypeConverter

  Public Overloads Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
    If destinationType Is GetType(String) Then
      Return True
    End If
    Return MyBase.CanConvertTo(context, destinationType)
  End Function

  Public Overloads Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
    ' Without a context or an owning instance, the value gets the base converter's default text.
    If (context Is Nothing) Then
      Return MyBase.ConvertTo(context, culture, value, destinationType)
    End If

    If (context.Instance Is Nothing) Then
      Return MyBase.ConvertTo(context, culture, value, destinationType)
    End If

    ' Only a group id on a Table is resolved; ids below 1 show the "None" text.
    If (destinationType Is GetType(String) AndAlso TypeOf value Is Int32 AndAlso TypeOf context.Instance Is Table) Then
      Dim t = DirectCast(context.Instance, Table)
      Dim id As Int32 = CInt(value)
      If (id < 1) Then Return ResMngr.Get("None")
      Dim grp As Group
      Try
        grp = t.DBVersion.DBDefinitionFile.Groups.ItemById(id)
      Catch ex As Exception
        ' A failed lookup falls back to the default text, as does a group that is not found.
        Return MyBase.ConvertTo(context, culture, value, destinationType)
      End Try
      If (grp IsNot Nothing) Then
        Return grp.Id.ToString(culture) & " - " & grp.Name
      End If
    End If
    Return MyBase.ConvertTo(context, culture, value, destinationType)
  End Function

  Public Overloads Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
    If sourceType Is GetType(String) Then
      Return False
    End If
    Return MyBase.CanConvertFrom(context, sourceType)
  End Function

End Class

'
' Converts the instance of the TableId int32 value into a string representation.
'
Friend Class ConverterTableId
  Inherits TypeConverter

  Public Overloads Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
    If destinationType Is GetType(String) Then
      Return True
    End If
    Return MyBase.CanConvertTo(context, destinationType)
  End Function

  Public Overloads Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
    If (context Is Nothing) Then
      Return MyBase.ConvertTo(context, culture, value, destinationType)
    End If

    If (context.Instance Is Nothing) Then
      Return MyBase.ConvertTo(context, culture, value, destinationType)
    End If

    ' Ids below 1 show "None". Otherwise the table is looked up in the last version holding all
    ' tables, so tables from other versions can still be named.
    If (destinationType Is GetType(String) AndAlso TypeOf value Is Int32) Then
      Dim tableId As Int32 = CInt(value)
      If (tableId < 1) Then Return ResMngr.Get("None")

      Dim t As Table = Nothing
      ' Only a Column instance starts a lookup; any other owner leaves t empty and gives the
      ' not-found text.
      If (TypeOf context.Instance Is Column) Then
        Dim col = DirectCast(context.Instance, Column)
        Try
          t = col.Table.DBVersion.DBDefinitionFile.LastVersionWithAllTables.Tables.ItemById(tableId)
        Catch ex As Exception
          Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Try
      End If

      If (t IsNot Nothing) Then
        Return t.Id.ToString(culture) & " - " & t.Name & " (" & t.Caption & ")"
      Else
        ' A missing table gives a not-found message containing the raw id, while an exception
        ' during lookup gives the default text.
        Return ResMngr.Format("TableNotFound", value)
      End If

    End If
    Return MyBase.ConvertTo(context, culture, value, destinationType)
  End Function

  Public Overloads Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
    If sourceType Is GetType(String) Then
      Return False
    End If
    Return MyBase.CanConvertFrom(context, sourceType)
  End Function
End Class

'
' Converts the instance of the PKColumnId int32 value into a string representation.
'
Friend Class ConverterColumnId
  Inherits TypeConverter

  Public Overloads Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
    If destinationType Is GetType(String) Then
      Return True
    End If
    Return MyBase.CanConvertTo(context, destinationType)
  End Function

  Public Overloads Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
    If (context Is Nothing) Then
      Return MyBase.ConvertTo(context, culture, value, destinationType)
    End If

    If (context.Instance Is Nothing) Then
      Return MyBase.ConvertTo(context, culture, value, destinationType)
    End If

    ' The id is read as a column in the table given by the owning column's PKTableId. Ids below 1
    ' show "None".
    If (destinationType Is GetType(String) AndAlso TypeOf value Is Int32) Then
      Dim refColumn As Column = Nothing
      Dim id As Int32 = CInt(value)
      If (id < 1) Then Return ResMngr.Get("None")

      Dim pkTableId As Int32
      If (TypeOf context.Instance Is Column) Then
        Dim col = DirectCast(context.Instance, Column)
        Try
          pkTableId = col.PKTableId
          ' A failure anywhere in this chained lookup is caught and gives the default text, not
          ' the not-found message.
          refColumn = col.Table.DBVersion.DBDefinitionFile.LastVersionWithAllTables.Tables.ItemById(pkTableId).Columns.ItemById(id)
        Catch ex As Exception
          Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Try
      End If

      If (refColumn IsNot Nothing) Then
        Return refColumn.Id.ToString(culture) & " - " & refColumn.Name & " (" & refColumn.Caption & ")"
      Else
        ' This is reached when no Column owner was given, or when the lookup ended without finding
        ' a column.
        Return ResMngr.Format("ColumnNotFound", value)
      End If

    End If
    Return MyBase.ConvertTo(context, culture, value, destinationType)
  End Function

  Public Overloads Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
    If sourceType Is GetType(String) Then
      Return False
    End If
    Return MyBase.CanConvertFrom(context, sourceType)
  End Function
End Class
