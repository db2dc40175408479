' A named global style entry that stores a reusable data table cell style.
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
Friend Class GlobalDataTableCellStyle
    Inherits GlobalStyle

    <EntityProperty()>
    Friend Property Style As DataTableCellStyle = Nothing

    Friend Overrides Function GetCaption() As LocalizableString
        ' Combines the type's caption phrase with the style name, converted to a localizable
        ' string.
        Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType()), CType(Me.Name, LocalizableString))
    End Function

End Class
End Namespace
