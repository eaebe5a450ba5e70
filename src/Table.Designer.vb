''' <summary>
''' Texts from Table's resources (Table.resx), as a resource designer file gives them.
''' </summary>
Partial Public Class Table

    Private Shared ReadOnly s_resourceManager As New Resources.ResourceManager(GetType(Table))

    Friend Shared ReadOnly Property DisplayName As String
        Get
            Return s_resourceManager.GetString(NameOf(DisplayName))
        End Get
    End Property

    Friend Shared ReadOnly Property ActiveColumnsDisplayName As String
        Get
            Return s_resourceManager.GetString(NameOf(ActiveColumnsDisplayName))
        End Get
    End Property

    Friend Shared ReadOnly Property ActiveColumnsDescription As String
        Get
            Return s_resourceManager.GetString(NameOf(ActiveColumnsDescription))
        End Get
    End Property

End Class
