' Builds, by reflection, a registry of property definitions for every non-abstract EffectiveStyle
' subclass in the executing assembly. Initialize must run before any lookup, because
' GetEffectiveStyleDefinition and GetPropertyDefinition index dictionaries directly and throw
' KeyNotFoundException for an unknown type or name. Each property marked with
' EffectiveStylePropertyAttribute gets a sequential index and is paired with its backing field,
' named "m_" plus the property name.
Imports System.Reflection

Namespace Styling.Model
	Friend Class EffectiveStyleDefinition
		Friend Sub New(pType As Type)
			Type = pType

			' Only non-public instance properties are scanned; the index is the count of
			' definitions added so far, so the first marked property gets 0, the next 1, and so
			' on.
			For Each vPropertyInfo In pType.GetProperties(BindingFlags.NonPublic Or BindingFlags.Instance)
				If vPropertyInfo.GetCustomAttribute(Of EffectiveStylePropertyAttribute) IsNot Nothing Then
					' GetField returns Nothing when no matching m_ field exists, so FieldInfo can
					' be Nothing.
					PropertyDefinitionsByName.Add(vPropertyInfo.Name, New EffectiveStylePropertyDefinition(vPropertyInfo.Name, PropertyDefinitionsByName.Count, pType.GetField("m_" & vPropertyInfo.Name, BindingFlags.NonPublic Or BindingFlags.Instance), vPropertyInfo))
				End If
			Next
		End Sub

		Private Property Type As Type
		Private Property PropertyDefinitionsByName As New Dictionary(Of String, EffectiveStylePropertyDefinition)

		Friend Function GetPropertyDefinition(pName As String) As EffectiveStylePropertyDefinition
			Return PropertyDefinitionsByName(pName)
		End Function

		Friend Function GetPropertyDefinitions() As IEnumerable(Of EffectiveStylePropertyDefinition)
			Return PropertyDefinitionsByName.Values
		End Function

		Friend Function GetPropertyCount() As Integer
			Return PropertyDefinitionsByName.Count
		End Function
	End Class


	Friend Class EffectiveStyleModel
		Friend Shared Sub Initialize()
			Dim vTypes() = Assembly.GetExecutingAssembly.GetTypes

			For Each vType In vTypes
				If Not vType.IsAbstract AndAlso vType.IsSubclassOf(GetType(EffectiveStyle)) Then
					' Dictionary.Add throws if Initialize runs a second time, since every type is
					' already a key.
					EffectiveStyleDefinitionsByType.Add(vType, New EffectiveStyleDefinition(vType))
				End If
			Next
		End Sub

		Private Shared Property EffectiveStyleDefinitionsByType As New Dictionary(Of Type, EffectiveStyleDefinition)

		Friend Shared Function GetEffectiveStyleDefinition(pType As Type) As EffectiveStyleDefinition
			Return EffectiveStyleDefinitionsByType(pType)
		End Function
	End Class


	Friend Class EffectiveStylePropertyAttribute
		Inherits Attribute
	End Class


	Friend Class EffectiveStylePropertyDefinition
		Friend Sub New(pName As String, pIndex As Integer, pFieldInfo As FieldInfo, pPropertyInfo As PropertyInfo)
			Name = pName
			Index = pIndex
			FieldInfo = pFieldInfo
			PropertyInfo = pPropertyInfo
		End Sub

		Friend ReadOnly Property Name As String
		Friend ReadOnly Property Index As Integer
		Friend ReadOnly Property FieldInfo As FieldInfo
		Friend ReadOnly Property PropertyInfo As PropertyInfo
	End Class
End Namespace
