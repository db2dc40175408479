' Defines a named calendar entity holding a list of date-time values, whose name is indexed and
' must not be empty.
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
#Region "Entity class"

Partial Friend Class Calendar
  Inherits RootEntity

#Region "Constructors"

  ''' <summary>
  ''' Starts with an empty array rather than Nothing, so DateTimes can be enumerated before any
  ''' dates are assigned.
  ''' </summary>
  Public Sub New()
    Me.Name = String.Empty
    Me.DateTimes = New DateTime() {}
  End Sub

#End Region

#Region "Persistent properties"

  <EntityProperty(EntityPropertyFeature.Indexed)>
  Friend Property Name As String

  <EntityProperty()>
  Friend Property DateTimes As DateTime()

#End Region

#Region "Validation"

  Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
    MyBase.CollectValidationMessages(pResult)

    If Me.Name = String.Empty Then
      pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Name"))
    End If
  End Sub

#End Region

End Class

#End Region

End Namespace
