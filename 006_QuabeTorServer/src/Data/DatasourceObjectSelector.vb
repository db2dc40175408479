' Decides whether a datasource object type meets optional requirements: at least one listed
' feature, and at least one listed visualization report element type. The object and reference
' overloads resolve to the type overload, so all the checks run there.
Imports System.Collections.Generic
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Entities.DatasourceObjectTypeFeature

Namespace Data
	Friend Class DatasourceObjectSelector

#Region "Properties"

		Friend ReadOnly Property RequiredFeatures As New List(Of DatasourceObjectTypeFeatureType)
		Friend ReadOnly Property RequiredVisualizationReportElementTypes As New List(Of Type)

#End Region

#Region "initialization"

		''' <summary>
		''' An empty list disables its check, so each of these two constructors sets up only one
		''' kind of criterion.
		''' </summary>
		Friend Sub New(ByVal ParamArray pRequiredVisualizationReportElementTypes() As Type)
			Me.New(New DatasourceObjectTypeFeatureType() {}, pRequiredVisualizationReportElementTypes)
		End Sub
		Friend Sub New(ByVal ParamArray pRequiredFeatures() As DatasourceObjectTypeFeatureType)
			Me.New(pRequiredFeatures, New Type() {})
		End Sub
		Friend Sub New(ByVal pRequiredFeatures() As DatasourceObjectTypeFeatureType, ByVal pRequiredVisualizationReportElementTypes() As Type)
			Me.RequiredFeatures.AddRange(pRequiredFeatures)
			Me.RequiredVisualizationReportElementTypes.AddRange(pRequiredVisualizationReportElementTypes)
		End Sub

#End Region

#Region "Methods"

#Region "FulfillsCriteria"

		Friend Function FulfillsCriteria(pDatasourceObject As DatasourceObject) As Boolean
			' A missing object fails the check rather than throwing.
			If (pDatasourceObject Is Nothing = True) Then
				Return False
			Else
				Return FulfillsCriteria(pDatasourceObject.Type)
			End If
		End Function
		Friend Function FulfillsCriteria(pDatasourceObject As DatasourceObjectReference) As Boolean
			Return FulfillsCriteria(pDatasourceObject.GetDatasourceObject(False))
		End Function
		Friend Function FulfillsCriteria(pDatasourceObjectType As DatasourceObjectType) As Boolean
			Dim lHasFeatures As Boolean = False
			' Features are OR-ed: with {A, B} required, a type supporting only B passes; an empty
			' list skips the check.
			If (Me.RequiredFeatures.Count > 0) Then
				'Feature
				For Each lRequiredFeature In Me.RequiredFeatures
					If (pDatasourceObjectType.SupportsFeature(lRequiredFeature) = True) Then
						lHasFeatures = True
						Exit For
					End If
				Next
				If (lHasFeatures = False) Then
					Return False 'None of the required features is supported. Return false
				End If
			End If
			If (Me.RequiredVisualizationReportElementTypes.Count > 0) Then
				'VisualizationReportElement
				For Each lRequiredVisualizationReportElementType In Me.RequiredVisualizationReportElementTypes
					' Matches on the simple type Name only, so types that share a name across
					' namespaces count as the same.
					If (pDatasourceObjectType.VisualizationReportElementTypeNames.Contains(lRequiredVisualizationReportElementType.Name) = True) Then
						Return True
					End If
				Next
				Return False
			Else
				' With no required element types, only the feature check decides the result.
				Return True
			End If
		End Function

#End Region

#End Region

	End Class
End Namespace
