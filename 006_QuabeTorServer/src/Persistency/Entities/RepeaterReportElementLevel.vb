' Describes one level of a repeater report element. The Source setting picks whether its values
' come from a datasource field, from an expression or from the rows of a datasource object.
' Validation demands the reference that matches Source, plus a value name.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class RepeaterReportElementLevel
    Inherits ComponentEntity

#Region "Public Constructors"

    Public Sub New()

    End Sub

#End Region

#Region "Public Types"

    ''' <summary>
    ''' Stored as a Byte with implicit values 0, 1 and 2; DatasourceField is the default source.
    ''' </summary>
    Friend Enum RepeaterReportElementLevelSource As Byte
      DatasourceField
      Expression
      TableRows
    End Enum

#End Region

#Region "Public Properties"

    <EntityProperty()>
    Friend Property Source As RepeaterReportElementLevelSource = RepeaterReportElementLevelSource.DatasourceField

    <EntityProperty()>
    Friend Property DatasourceField As DatasourceFieldReference = Nothing

    <EntityProperty()>
    Friend Property DatasourceObject As DatasourceObjectReference = Nothing

    <EntityProperty()>
    Friend Property Values As Expression = Nothing

    <EntityProperty()>
    Friend Property SortOrder As Data.SortOrder = Data.SortOrder.None

    <EntityProperty()>
    Friend Property ValueName As String = String.Empty

    <EntityProperty()>
    Friend Property ValuesToFilter As Expression = Nothing

    <ChildEntityList()>
    Friend ReadOnly Property FieldsToFilter As New EntityList(Of DatasourceFieldReference)

#End Region

#Region "Public Methods"

    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)

      MyBase.CollectValidationMessages(pResult)

      ' Only the property that matches Source is required. For example, with Source set to
      ' Expression, Values must be set, while DatasourceField and DatasourceObject may stay
      ' Nothing.
      If Source = RepeaterReportElementLevelSource.DatasourceField AndAlso DatasourceField Is Nothing Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(DatasourceField)))
      End If

      If Source = RepeaterReportElementLevelSource.Expression AndAlso Values Is Nothing Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Values)))
      End If

      If Source = RepeaterReportElementLevelSource.TableRows AndAlso DatasourceObject Is Nothing Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(DatasourceObject)))
      End If

      ' ValueName is required for every source. VB string comparison treats Nothing as equal to an
      ' empty string, so a Nothing value is reported as well.
      If ValueName = String.Empty Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(ValueName)))
      End If

    End Sub

#End Region

  End Class
End Namespace
