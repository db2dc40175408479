' Describes a query that selects user directory groups by name, either by exact match or by
' regular expression. It also holds the defaults applied to the members of matching groups: user
' type, language, time zone and culture. Validation requires a name, a default language, a culture
' and a time zone.
Imports System.Globalization

Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Security

Namespace Persistency.Entities
  Friend Class UserDirectoryUserGroupQuery
    Inherits ComponentEntity


#Region "Construction"

    Public Sub New()

      MyBase.New()

    End Sub

#End Region

#Region "Properties"

    <EntityProperty>
    Friend Property Name As String = String.Empty

    <EntityProperty>
    Friend Property NameMatchingMethod As UserDirectoryUserGroupQueryNameMatchingMethod = UserDirectoryUserGroupQueryNameMatchingMethod.ExactMatch

    <EntityProperty>
    Friend Property MembersType As UserType = UserType.StandardUser

    <EntityProperty>
    Friend Property DefaultLanguage As Language = Nothing

    ''' <summary>
    ''' Defaults to the server's local time zone and the current culture when the entity is created.
    ''' Both can still be set to Nothing, which is why validation checks them.
    ''' </summary>
    <EntityProperty>
    Friend Property TimeZone As TimeZoneInfo = TimeZoneInfo.Local

    <EntityProperty>
    Friend Property Culture As CultureInfo = CultureInfo.CurrentCulture

#End Region

#Region "Methods"

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)

      MyBase.CollectValidationMessages(pResult)

      ' Only emptiness is checked. When NameMatchingMethod is RegularExpression, the pattern's
      ' syntax is not validated here.
      If (Me.Name = String.Empty) Then

        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Name"))

      End If

      If (Me.DefaultLanguage Is Nothing) Then

        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("DefaultLanguage"))

      End If

      If (Me.Culture Is Nothing) Then

        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Culture"))

      End If

      If (Me.TimeZone Is Nothing) Then

        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("TimeZone"))

      End If

    End Sub

#End Region

#Region "Classes"

    ''' <summary>
    ''' The values are backed by a Byte. ExactMatch (0) is the default for a new query.
    ''' </summary>
    Friend Enum UserDirectoryUserGroupQueryNameMatchingMethod As Byte
      ExactMatch = 0
      RegularExpression = 1
    End Enum

#End Region

  End Class
End Namespace
