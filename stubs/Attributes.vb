' Stand-in for the missing base library Ixtelix.Core (see the README): resource-backed attributes, combo box source, export markers.
Imports System.Reflection
Imports System.Resources
Imports System.Runtime.CompilerServices

Namespace Ixtelix.Core

    Public Interface IComboBoxSource
        ReadOnly Property CboDisplayMember As String
        ReadOnly Property CboValueMember As Object
    End Interface

    ''' <summary>
    ''' Finds the resources of a type: its shared Manager property, else the resources named after it.
    ''' </summary>
    Friend Module ResourceLookup
        Private ReadOnly s_managers As New Concurrent.ConcurrentDictionary(Of Type, ResourceManager)

        Friend Function GetManager(source As Type) As ResourceManager
            Return s_managers.GetOrAdd(source, Function(type)
                                                   Dim manager = type.GetProperty("Manager", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
                                                   If manager IsNot Nothing AndAlso GetType(ResourceManager).IsAssignableFrom(manager.PropertyType) Then
                                                       Return CType(manager.GetValue(Nothing), ResourceManager)
                                                   End If
                                                   Return New ResourceManager(type)
                                               End Function)
        End Function

        ''' <summary>
        ''' A missing text gives the resource name.
        ''' </summary>
        Friend Function GetText(source As Type, resourceName As String) As String
            Dim text As String = Nothing
            Try
                text = GetManager(source).GetString(resourceName)
            Catch ex As MissingManifestResourceException
            End Try
            Return If(text, resourceName)
        End Function
    End Module

    Public Class SRCategoryAttribute
        Inherits CategoryAttribute

        Private ReadOnly _resourceSource As Type

        Public Sub New(resourceSource As Type, resourceName As String)
            MyBase.New(resourceName)
            _resourceSource = resourceSource
        End Sub

        ''' <summary>
        ''' CategoryAttribute's own GetLocalizedString returns null except for its built-in category
        ''' names, so there Category shows the given name; here the name is first looked up in the
        ''' resources of the given type.
        ''' </summary>
        Protected Overrides Function GetLocalizedString(value As String) As String
            Return ResourceLookup.GetText(_resourceSource, value)
        End Function
    End Class

    Public Class SRDisplayNameAttribute
        Inherits DisplayNameAttribute

        Private ReadOnly _resourceSource As Type

        Public Sub New(resourceSource As Type, resourceName As String)
            MyBase.New(resourceName)
            _resourceSource = resourceSource
        End Sub

        ''' <summary>
        ''' DisplayNameAttribute returns the stored name unchanged, while this override looks it up
        ''' in the resources and falls back to the name only when no text is found.
        ''' </summary>
        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return ResourceLookup.GetText(_resourceSource, DisplayNameValue)
            End Get
        End Property
    End Class

    Public Class SRDescriptionAttribute
        Inherits DescriptionAttribute

        Private ReadOnly _resourceSource As Type

        Public Sub New(resourceSource As Type, resourceName As String)
            MyBase.New(resourceName)
            _resourceSource = resourceSource
        End Sub

        ''' <summary>
        ''' Like the display name, the stored description is only a resource name here, not the text
        ''' itself.
        ''' </summary>
        Public Overrides ReadOnly Property Description As String
            Get
                Return ResourceLookup.GetText(_resourceSource, DescriptionValue)
            End Get
        End Property
    End Class

End Namespace

Namespace Ixtelix.Core.Extensions

    Public Enum ExportTo
        None
        MultiPurpose
        XML
        Excel
        NoInfos
    End Enum

    Public Class ExportToAttribute
        Inherits Attribute

        Public Sub New()
        End Sub

        Public Sub New(exportTo As ExportTo)
            Me.ExportTo = exportTo
        End Sub

        Public ReadOnly Property ExportTo As ExportTo

        Public Property ColumnWidth As Integer
    End Class

    Public Class ExportableAttribute
        Inherits Attribute
    End Class

    Public Module TypeExtensions

        <Extension>
        Public Function IsDateType(type As Type) As Boolean
            Return type Is GetType(Date) OrElse type Is GetType(DateTimeOffset)
        End Function

        <Extension>
        Public Function IsNumericType(type As Type) As Boolean
            If type Is Nothing OrElse type.IsEnum Then Return False
            Select Case Type.GetTypeCode(type)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return True
            End Select
            Return False
        End Function

    End Module

End Namespace
