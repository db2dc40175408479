' Named root entity whose value is an Expression. The name is indexed and also exposed through a
' privately implemented IHaveAName.Name. Validation rejects an empty name or a missing value.
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  Friend Class GlobalVariable : Inherits RootEntity : Implements IHaveAName
#Region "Properties"
    <EntityProperty(EntityPropertyFeature.Indexed)> Friend Property Name As String = String.Empty
    <EntityProperty()> Friend Property Value As Expression = Nothing

    ''' <summary>
    ''' Explicit implementation that returns the same Name, so the interface sees it without a
    ''' second public member.
    ''' </summary>
    Private ReadOnly Property IHaveAName_Name As String Implements IHaveAName.Name
      Get
        Return Name
      End Get
    End Property
#End Region

#Region "Validation"
    Protected Overrides Sub CollectValidationMessages(ByVal pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      ' Only the empty string is checked here, so a name made of spaces passes.
      If (Me.Name = String.Empty) Then
        pResult.AddValidationMessage(MyBase.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Name)))
      End If

      If (Me.Value Is Nothing) Then
        pResult.AddValidationMessage(MyBase.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Value)))
      End If
    End Sub
#End Region
  End Class
End Namespace
