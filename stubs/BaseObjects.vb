' Stand-in for the missing base library Ixtelix.Core (see the README): the bindable list of base objects.
Namespace Ixtelix.Core

    ''' <summary>
    ''' A BindingList that gives new items ids, tracks changes, sorts in place and can be a filtered view.
    ''' </summary>
    Public Class BaseObjects(Of T As BaseObject)
        Inherits BindingList(Of T)
        Implements ITracked

        Private ReadOnly _originalList As BaseObjects(Of T)
        Private _hasOwnChanges As Boolean
        Private _sort As String
        Private _direction As ListSortDirection

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A filtered view: the items are held as given, without InsertItem.
        ''' </summary>
        Public Sub New(originalList As BaseObjects(Of T), filteredCollection As IEnumerable(Of T))
            ' BindingList wraps the list it receives, so copying into a new List means adds and
            ' removes on this view do not change filteredCollection.
            MyBase.New(New List(Of T)(filteredCollection))
            _originalList = originalList
        End Sub

        Public ReadOnly Property IsFiltered As Boolean
            Get
                Return _originalList IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property OriginalList As BaseObjects(Of T)
            Get
                Return If(_originalList, Me)
            End Get
        End Property

        Public ReadOnly Property FullList As BaseObjects(Of T)
            Get
                Dim list As BaseObjects(Of T) = Me
                While list.IsFiltered
                    list = list._originalList
                End While
                Return list
            End Get
        End Property

        Public Property Sort As String
            Get
                Return _sort
            End Get
            Set(value As String)
                _sort = value
                ApplySort()
            End Set
        End Property

        Public Property Direction As ListSortDirection
            Get
                Return _direction
            End Get
            Set(value As ListSortDirection)
                _direction = value
                ApplySort()
            End Set
        End Property

        Public ReadOnly Property HasChanges As Boolean Implements ITracked.HasChanges
            Get
                Return _hasOwnChanges OrElse Me.Any(Function(entry) entry IsNot Nothing AndAlso entry.HasChanges)
            End Get
        End Property

        Public ReadOnly Property HasErrors As Boolean Implements ITracked.HasErrors
            Get
                Return Me.Any(Function(entry) entry IsNot Nothing AndAlso entry.HasErrors)
            End Get
        End Property

        Public ReadOnly Property [Error] As String Implements ITracked.Error
            Get
                Return String.Join(Environment.NewLine, From entry In Me Where entry IsNot Nothing AndAlso Not String.IsNullOrEmpty(entry.Error) Select text = entry.Error)
            End Get
        End Property

        Public Function ItemById(id As Integer) As T
            Return Me.FirstOrDefault(Function(entry) entry IsNot Nothing AndAlso entry.Id = id)
        End Function

        ''' <summary>
        ''' True when more than one item carries the id.
        ''' </summary>
        Public Function ExistsId(id As Integer) As Boolean
            Return Me.Where(Function(entry) entry IsNot Nothing AndAlso entry.Id = id).Count() > 1
        End Function

        Public Sub AcceptChanges() Implements ITracked.AcceptChanges
            For Each entry In Me.ToList()
                If entry IsNot Nothing Then entry.AcceptChanges()
            Next
            _hasOwnChanges = False
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            ' Unlike BindingList, which inserts items as given, an item without a positive Id gets
            ' one more than the highest Id in the full list and this view; ids 3 and 7 give 8, and
            ' no ids give 1.
            If item IsNot Nothing AndAlso item.Id <= 0 Then
                item.Id = FullList.Concat(Me).Where(Function(other) other IsNot Nothing).Select(Function(other) other.Id).DefaultIfEmpty(0).Max() + 1
            End If
            _hasOwnChanges = True
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            _hasOwnChanges = True
            MyBase.RemoveItem(index)
        End Sub

        Protected Overrides Sub ClearItems()
            If Count > 0 Then _hasOwnChanges = True
            MyBase.ClearItems()
        End Sub

        ''' <summary>
        ''' Orders the items in place by the property names in Sort, in Direction, and raises a Reset.
        ''' </summary>
        Private Sub ApplySort()
            If String.IsNullOrWhiteSpace(_sort) Then Return
            Dim properties = TypeDescriptor.GetProperties(GetType(T))
            Dim ordered As IOrderedEnumerable(Of T) = Nothing
            For Each name In _sort.Split(","c).Select(Function(part) part.Trim()).Where(Function(part) part.Length > 0)
                Dim prop = properties(name)
                Dim key As Func(Of T, Object) = Function(entry) prop.GetValue(entry)
                If ordered Is Nothing Then
                    ordered = If(_direction = ListSortDirection.Ascending, Items.OrderBy(key, Comparer(Of Object).Default), Items.OrderByDescending(key, Comparer(Of Object).Default))
                Else
                    ordered = If(_direction = ListSortDirection.Ascending, ordered.ThenBy(key, Comparer(Of Object).Default), ordered.ThenByDescending(key, Comparer(Of Object).Default))
                End If
            Next
            If ordered Is Nothing Then Return
            Dim sorted = ordered.ToList()
            For i = 0 To sorted.Count - 1
                ' Writing Items directly skips SetItem, so no per-item ItemChanged events are
                ' raised; the single Reset from ResetBindings reports the new order.
                Items(i) = sorted(i)
            Next
            ResetBindings()
        End Sub

    End Class

End Namespace
