Imports System.Runtime.CompilerServices

Public Module StringExtensions

#Region "Public Extension Methodes"

    ''' <summary>
    ''' Keeps oldName unless newName differs from it only by case. If either name is blank, the
    ''' other is returned. For example, "Kunde" and "KUNDE" give "KUNDE", but "Kunde_" and
    ''' "Kunde" give "Kunde_".
    ''' </summary>
    <Extension>
    Public Function UpdateName(oldName As String, newName As String) As String

        If String.IsNullOrWhiteSpace(oldName) Then
            Return newName
        End If

        If String.IsNullOrWhiteSpace(newName) Then
            Return oldName
        End If

        'Gleich, dann brauchen wir nichts ändern
        If String.Equals(oldName, newName, StringComparison.Ordinal) Then
            Return newName
        End If

        'Gleich, aber Groß und Kleinschreibung geändert
        If String.Equals(oldName, newName, StringComparison.OrdinalIgnoreCase) Then
            Return newName
        End If

        'Wenn sie nicht gleich sind, die Ursprungswerte zurückliefern, weil es dann meine eigenen Sonderzeichen sind.
        Return oldName
    End Function

#End Region

End Module
