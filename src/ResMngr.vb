' Wraps one ResourceManager for this assembly's resources, whose base name is the module's
' namespace plus ".GlobalStrings". It reads strings and objects for the current UI culture.
Imports System.Resources
Imports System.Globalization

Module ResMngr
    Public ReadOnly Property Manager() As ResourceManager
        Get
            Return s_resMgr
        End Get
    End Property
    Private s_resMgr As ResourceManager = New ResourceManager(GetType(ResMngr).Namespace & ".GlobalStrings", GetType(ResMngr).Assembly)

    Public Function [Get](ByVal resourceName As String) As String
        Return s_resMgr.GetString(resourceName, CultureInfo.CurrentUICulture)
    End Function

    Public Function GetInt(ByVal resourceName As String) As Integer
        ' The stored object is turned into an Integer by implicit conversion; GetBool does the
        ' same for Boolean.
        Return s_resMgr.GetObject(resourceName, CultureInfo.CurrentUICulture)
    End Function
    Public Function GetBool(ByVal resourceName As String) As Boolean
        Return s_resMgr.GetObject(resourceName, CultureInfo.CurrentUICulture)
    End Function

    ''' <summary>
    ''' Dates outside the current calendar's supported range are clamped to its minimum or maximum,
    ''' written back into args, and then formatted with CurrentCulture. When args is Nothing, the
    ''' raw resource text is returned.
    ''' </summary>
    Public Function Format(ByVal resourceName As String, ByVal ParamArray args() As Object) As String
        Dim resource As String = [Get](resourceName)
        If args Is Nothing Then
            Return resource
        Else
            For i As Integer = 0 To args.Length - 1
                If TypeOf args(i) Is DateTime Then
                    Dim dateValue As DateTime = CDate(args(i))
                    Dim cal As Calendar = DateTimeFormatInfo.CurrentInfo.Calendar
                    If DateTime.Compare(dateValue, cal.MaxSupportedDateTime) > 0 Then
                        args(i) = cal.MaxSupportedDateTime
                    ElseIf DateTime.Compare(dateValue, cal.MinSupportedDateTime) < 0 Then
                        args(i) = cal.MinSupportedDateTime
                    End If
                End If
            Next
            Return String.Format(CultureInfo.CurrentCulture, resource, args)
        End If
    End Function

    Public Function GetAssemblyFullName() As String
        Return GetType(ResMngr).Assembly.FullName
    End Function

End Module
