' Base for settings that decide how a style is applied to a component: leave the target unset,
' keep its original style, use a custom style owned by the settings, or refer to a shared global
' style. Validation requires whichever style the chosen mode needs.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
 Partial Friend MustInherit Class StyleApplicationSettings(Of TStyle As Style, TGlobalStyle As GlobalStyle)
  Inherits ComponentEntity

#Region "Persistent properties"
  <EntityProperty()>
  Friend Property ApplicationMode As StyleApplicationMode

  <EntityProperty()>
  Friend Property CustomStyle As TStyle

  <EntityProperty()>
  Friend Property GlobalStyle As TGlobalStyle
#End Region

#Region "Not persistent properties"
#End Region

#Region "Construction and disposal"
  ''' <summary>
  ''' New settings keep the original style, a mode that needs neither style and therefore validates
  ''' with both left empty.
  ''' </summary>
  Protected Sub New()
    ApplicationMode = StyleApplicationMode.KeepOriginal
    CustomStyle = Nothing
    Me.GlobalStyle = Nothing
  End Sub
#End Region

#Region "Finalization"
  Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
    MyBase.CollectValidationMessages(pResult)
    ' Only the current mode's own style is checked; a style set for a mode that does not use it is
    ' neither required nor rejected.
    If ApplicationMode = StyleApplicationMode.Custom AndAlso CustomStyle Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("CustomStyle"))
    If ApplicationMode = StyleApplicationMode.GlobalStyle AndAlso Me.GlobalStyle Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("GlobalStyle"))
  End Sub
#End Region

#Region "Public interface"
#End Region

#Region "Nested types"
  Friend Enum StyleApplicationMode As Byte
    DoNotSet = 0
    KeepOriginal = 1
    Custom = 2
    GlobalStyle = 3
  End Enum
#End Region

End Class
End Namespace
