Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents an object of specific type inside a datasource, and identifies its type by means
  ''' of a collection of extraction facilities and a set of features which the connector object
  ''' may provide.
  ''' </summary>
  Friend MustInherit Class DatasourceObjectType
    Inherits ComponentEntity

#Region "Public Properties"

    ''' <summary>
    ''' Unique identifier of the object type, which is different for each type in a datasource type instance.
    ''' </summary>
    <EntityProperty()>
    Friend Property Key As String = String.Empty

    ''' <summary>
    ''' Name of the object type, this may change to be different from the original name
    ''' in the source system (e.g. when translated or renamed), but can only be used as primary
    ''' grouping level name in Repeaters without a filter.
    ''' </summary>
    <EntityProperty()>
    Friend Property Name As String = String.Empty

    ''' <summary>
    ''' Identifies the Report Element Type to use for creating the visualization. If
    ''' this is empty, then the Datasource Object cannot be used in the Report.
    ''' </summary>
    <EntityProperty()>
    Friend Property VisualizationReportElementTypeNames As String() = New String() {}

    ''' <summary>
    ''' Contains all the types which can be extracted for this object type. Could be
    ''' zero in case this object type is merely used for grouping other object types.
    ''' </summary>
    <ChildEntityList()>
    Friend ReadOnly Property ExtractionFacilities As New EntityList(Of DatasourceObjectTypeExtractionFacility)

    ''' <summary>
    ''' Contains the features which the connector object instance implemented for this
    ''' object type provides.
    ''' </summary>
    <ChildEntityList()>
    Friend ReadOnly Property Features As New EntityList(Of DatasourceObjectTypeFeature)

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Compares only the short Type.Name, so extracted types with the same name in different
    ''' namespaces resolve to the same facility. The first match in list order wins, and Nothing is
    ''' returned when none matches.
    ''' </summary>
    Friend Function GetExtractionFacility(pExtractedType As Type) As DatasourceObjectTypeExtractionFacility
      For Each lExtractionFacility In ExtractionFacilities
        If lExtractionFacility.ExtractedTypeName = pExtractedType.Name Then
          Return lExtractionFacility
        End If
      Next

      Return Nothing
    End Function

    ''' <summary>
    ''' True as soon as any feature has the requested type, so duplicate features change nothing.
    ''' False when Features is empty.
    ''' </summary>
    Friend Function SupportsFeature(ByVal pFeatureType As DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType) As Boolean
      For Each lFeature In Features
        If lFeature.Type = pFeatureType Then
          Return True
        End If
      Next

      Return False
    End Function

#End Region

  End Class
End Namespace
