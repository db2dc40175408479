''' <summary>
''' Root-level data exchange settings made of an active flag and a language. A new instance is
''' inactive and has no language.
''' </summary>
Public Class DataExchangeConfigurationStructure
    Inherits RootEntityStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property IsActive As Boolean
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property Language As LanguageStructure

    Public Sub New()

        Me.IsActive = False
        Me.Language = Nothing

    End Sub

End Class
