''' <summary>
''' What happens to dependent data when the referenced data changes. Relation.DependencyDataAction
''' defaults to None.
''' </summary>
Public Enum DependencyUpdateAction
    None = 0
End Enum
