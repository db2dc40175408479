' Expression portion that refers to a global variable. ToCode renders it as expression text.
' Validation reports a missing-variable message when no variable is set. The same Nothing case
' still renders, with a placeholder in place of the name, so an invalid portion can still be shown
' as code.
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class GlobalVariableExpressionPortion
    Inherits ExpressionPortion

#Region "Private"
    Private _GlobalVariable As GlobalVariable = Nothing
#End Region

#Region "Interface"
    <EntityProperty()>
    Friend Property GlobalVariable As GlobalVariable
      Get
        Return Me._GlobalVariable
      End Get
      Set(value As GlobalVariable)
        Me._GlobalVariable = value
      End Set
    End Property

    Friend Sub New()
    End Sub
    Friend Sub New(pGlobalVariable As GlobalVariable)
      Me.GlobalVariable = pGlobalVariable
    End Sub
#End Region

#Region "Overrides"
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      ' A Nothing reference is reported as a variable that does not exist, not as an empty
      ' property.
      If Me.GlobalVariable Is Nothing Then pResult.AddValidationMessage(Me.CreateReferencedGlobalVariableDoesNotExistValidationMessage)
    End Sub
    Friend Overrides Function ToCode() As String
      ' A variable named Rate gives "[GlobalVariable].[Rate]"; with no variable it gives
      ' "[GlobalVariable].[?]".
      Return $"[GlobalVariable].[{If(Me.GlobalVariable Is Nothing, "?", Me.GlobalVariable.Name)}]"
    End Function
#End Region

#Region "Methods"
    Protected Function CreateReferencedGlobalVariableDoesNotExistValidationMessage() As EntityValidationMessage
      ' The message key starts with the root namespace of this entity's type, so it resolves per
      ' entity type.
      Return New EntityValidationMessage(Me, New LocalizableString($"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.ValidationMessage.ReferencedGlobalVariableDoesNotExist@]"))
    End Function
#End Region

  End Class
End Namespace
