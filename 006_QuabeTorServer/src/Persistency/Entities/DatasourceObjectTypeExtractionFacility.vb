' Holds a persisted record of an extracted type name, an extractor type name and the extractor's
' settings as an array of strings. The record can be built with settings passed inline. On
' request, the settings are turned into a NamedValueCollection, each string split into a name and
' a value.
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
#Region "DatasourceObjectTypeExtractionFacility"

Friend Class DatasourceObjectTypeExtractionFacility

  Inherits ComponentEntity

#Region "Properties"

  <EntityProperty()>
  Friend Property ExtractedTypeName As String = String.Empty
  <EntityProperty()>
  Friend Property ExtractorTypeName As String = String.Empty
  <EntityProperty()>
  Friend Property ExtractorSettings As String() = {}

#End Region

#Region "Constructors"

  Friend Sub New()

  End Sub

  ''' <summary>
  ''' With no settings passed, the ParamArray gives an empty array rather than Nothing.
  ''' </summary>
  Friend Sub New(pExtractedTypeName As String, pExtractorTypeName As String, ParamArray pExtractorSettings As String())

    Me.ExtractedTypeName = pExtractedTypeName
    Me.ExtractorTypeName = pExtractorTypeName
    Me.ExtractorSettings = pExtractorSettings

  End Sub

#End Region

#Region "Methods"

  Friend Function GetExtractorSettingsAsNamedValueCollection() As NamedValueCollection

    Dim lResult As New NamedValueCollection

    For Each lExtractorSetting In ExtractorSettings
      ' Splits at the first "=", so "a=b=c" gives name "a" and value "b=c". A setting
      ' without "=" uses the whole string as both name and value.
      lResult.Add(New NamedValue(lExtractorSetting.Split({"="c}, 2).First, New ObjectList(lExtractorSetting.Split({"="c}, 2).Last)))
    Next

    Return lResult

  End Function

#End Region

End Class

#End Region
End Namespace
