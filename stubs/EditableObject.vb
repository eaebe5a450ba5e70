' Stand-in for the missing base library Ixtelix.Core (see the README): change tracking with a property bag.
Imports System.Runtime.CompilerServices

Namespace Ixtelix.Core

    ''' <summary>
    ''' What objects and lists share: changes, errors and their acceptance.
    ''' </summary>
    Friend Interface ITracked
        ReadOnly Property HasChanges As Boolean
        ReadOnly Property HasErrors As Boolean
        ReadOnly Property [Error] As String
        Sub AcceptChanges()
    End Interface

    ''' <summary>
    ''' Keeps property values in a bag and marks the object changed when one of them changes.
    ''' </summary>
    Public MustInherit Class EditableObject
        Implements INotifyPropertyChanged, INotifyPropertyChanging, IEditableObject

        Private ReadOnly _data As New Dictionary(Of String, Object)
        Private _hasOwnChanges As Boolean
        Private _editData As Dictionary(Of String, Object)
        Private _editHasOwnChanges As Boolean

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging

        ''' <summary>
        ''' While False, SetData stores values without events and without a change mark.
        ''' </summary>
        Public Shared Property RaiseChangedEvents As Boolean = True

        Public Overridable ReadOnly Property HasChanges As Boolean
            Get
                Return _hasOwnChanges
            End Get
        End Property

        Protected Function GetData(Of T)(name As String, Optional defaultValue As T = Nothing) As T
            Dim value As Object = Nothing
            If _data.TryGetValue(name, value) Then Return CType(value, T)
            Return defaultValue
        End Function

        Protected Sub SetData(Of T)(name As String, value As T)
            Dim oldValue As Object = Nothing
            If _data.TryGetValue(name, oldValue) AndAlso Object.Equals(oldValue, value) Then Return
            If Not RaiseChangedEvents Then
                _data(name) = value
                Return
            End If
            OnPropertyChanging(name)
            _data(name) = value
            SetHasChanges()
            OnPropertyChanged(name)
        End Sub

        Protected Sub SetHasChanges()
            If _hasOwnChanges Then Return
            _hasOwnChanges = True
            OnHasChangesChanged(True)
        End Sub

        Protected Overridable Sub OnHasChangesChanged(hasChanges As Boolean)
        End Sub

        Protected Overridable Sub OnPropertyChanging(<CallerMemberName> Optional propertyName As String = Nothing)
            If RaiseChangedEvents Then RaiseEvent PropertyChanging(Me, New PropertyChangingEventArgs(propertyName))
        End Sub

        Protected Overridable Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
            If RaiseChangedEvents Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' Clears the own change mark; EditableObjectExtended completes the acceptance.
        ''' </summary>
        Public Overridable Sub AcceptChanges()
            If Not _hasOwnChanges Then Return
            _hasOwnChanges = False
            OnHasChangesChanged(False)
        End Sub

        Public Sub BeginEdit() Implements IEditableObject.BeginEdit
            If _editData IsNot Nothing Then Return
            ' The copy saves only the value bag and the change mark and shares the stored objects,
            ' so CancelEdit restores replaced values but not changes made inside a stored object.
            _editData = New Dictionary(Of String, Object)(_data)
            _editHasOwnChanges = _hasOwnChanges
        End Sub

        Public Sub EndEdit() Implements IEditableObject.EndEdit
            _editData = Nothing
        End Sub

        Public Sub CancelEdit() Implements IEditableObject.CancelEdit
            If _editData Is Nothing Then Return
            _data.Clear()
            For Each entry In _editData
                _data.Add(entry.Key, entry.Value)
            Next
            _hasOwnChanges = _editHasOwnChanges
            _editData = Nothing
            ' An empty property name in PropertyChangedEventArgs is the .NET convention for "all
            ' properties changed", which matches restoring the whole bag at once.
            OnPropertyChanged(String.Empty)
        End Sub

    End Class

    ''' <summary>
    ''' Adds related objects, errors (IDataErrorInfo) and a cascading AcceptChanges.
    ''' </summary>
    Public MustInherit Class EditableObjectExtended
        Inherits EditableObject
        Implements IDataErrorInfo, ITracked

        Private ReadOnly _relObjects As New Dictionary(Of String, Object)
        Private ReadOnly _parentNames As New HashSet(Of String)
        Private ReadOnly _errors As New Dictionary(Of String, String)
        Private _isNew As Boolean = True
        Private _accepting As Boolean
        Private _visiting As Boolean

        Public Shared Property NoRaiseAcceptChangesCommitted As Boolean

        Public ReadOnly Property IsNew As Boolean
            Get
                Return _isNew
            End Get
        End Property

        ''' <summary>
        ''' The owned related objects and lists; back references (parents) are never followed.
        ''' </summary>
        Private Function OwnedObjects() As List(Of ITracked)
            Return (From entry In _relObjects
                    Where Not _parentNames.Contains(entry.Key) AndAlso TypeOf entry.Value Is ITracked
                    Select CType(entry.Value, ITracked)).ToList()
        End Function

        ''' <summary>
        ''' Evaluates over the owned objects; an object reached again while being asked answers False.
        ''' </summary>
        Private Function AnyOwned(test As Func(Of ITracked, Boolean)) As Boolean
            If _visiting Then Return False
            _visiting = True
            Try
                Return OwnedObjects().Any(test)
            Finally
                _visiting = False
            End Try
        End Function

        Public Overrides ReadOnly Property HasChanges As Boolean Implements ITracked.HasChanges
            Get
                Return MyBase.HasChanges OrElse AnyOwned(Function(owned) owned.HasChanges)
            End Get
        End Property

        Public ReadOnly Property HasErrors As Boolean Implements ITracked.HasErrors
            Get
                Return _errors.Count > 0 OrElse AnyOwned(Function(owned) owned.HasErrors)
            End Get
        End Property

        Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error, ITracked.Error
            Get
                Dim texts As New List(Of String)(_errors.Values)
                If Not _visiting Then
                    _visiting = True
                    Try
                        texts.AddRange(OwnedObjects().Select(Function(owned) owned.Error))
                    Finally
                        _visiting = False
                    End Try
                End If
                Return String.Join(Environment.NewLine, texts.Where(Function(text) Not String.IsNullOrEmpty(text)))
            End Get
        End Property

        Default Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
            Get
                Dim text As String = Nothing
                _errors.TryGetValue(columnName, text)
                Return If(text, "")
            End Get
        End Property

        Protected Sub SetColumnError(text As String, columnName As String)
            _errors(columnName) = text
        End Sub

        Protected Sub ClearColumnError(columnName As String)
            _errors.Remove(columnName)
        End Sub

        Protected Sub ClearError()
            _errors.Clear()
        End Sub

        Protected Function GetRelObject(Of T)(name As String) As T
            Dim value As Object = Nothing
            If _relObjects.TryGetValue(name, value) Then Return CType(value, T)
            Return Nothing
        End Function

        Protected Sub SetRelObject(Of T)(name As String, value As T, Optional isParent As Boolean = False)
            SetRelObject(name, CObj(value), isParent)
        End Sub

        Protected Sub SetRelObject(name As String, value As Object, Optional isParent As Boolean = False)
            If value Is Nothing Then
                _relObjects.Remove(name)
                _parentNames.Remove(name)
                Return
            End If
            _relObjects(name) = value
            If isParent Then _parentNames.Add(name) Else _parentNames.Remove(name)
        End Sub

        Protected Function HasRelObject(name As String) As Boolean
            Return _relObjects.ContainsKey(name)
        End Function

        ''' <summary>
        ''' Accepts the owned objects, validates this one, commits and then clears its mark; errors stay readable.
        ''' </summary>
        Public Overrides Sub AcceptChanges() Implements ITracked.AcceptChanges
            If _accepting Then Return
            _accepting = True
            Try
                Dim hadChanges As Boolean = HasChanges
                For Each owned In OwnedObjects()
                    owned.AcceptChanges()
                Next
                ClearError()
                Validating()
                If Not NoRaiseAcceptChangesCommitted Then OnAcceptChangesCommitted(hadChanges)
                MyBase.AcceptChanges()
                _isNew = False
            Finally
                _accepting = False
            End Try
        End Sub

        Protected Overridable Function Validating() As Boolean
            Return True
        End Function

        Protected Overridable Sub OnAcceptChangesCommitted(hasChanges As Boolean)
        End Sub

    End Class

    ''' <summary>
    ''' Texts from the resources named after the object's own type.
    ''' </summary>
    Public MustInherit Class EditableObjectExtendedResx
        Inherits EditableObjectExtended

        Protected Function [Get](resourceName As String) As String
            Return ResourceLookup.GetManager(Me.GetType()).GetString(resourceName)
        End Function

        Protected Function Format(resourceName As String, ParamArray args() As Object) As String
            Return String.Format(Globalization.CultureInfo.CurrentCulture, [Get](resourceName), args)
        End Function

    End Class

    ''' <summary>
    ''' Adds the persistent Id and a process-wide unique Index.
    ''' </summary>
    Public MustInherit Class CompilerObject
        Inherits EditableObjectExtendedResx

        Private Shared s_lastIndex As Integer
        Private ReadOnly _index As Integer = Threading.Interlocked.Increment(s_lastIndex)

        <Xml.Serialization.XmlAttribute("Id")>
        Public Property Id As Integer
            Get
                Return GetData(Of Integer)(NameOf(Id))
            End Get
            Set(value As Integer)
                SetData(NameOf(Id), value)
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return _index
            End Get
        End Property

    End Class

    Public MustInherit Class BaseObject
        Inherits CompilerObject
    End Class

End Namespace
