' Base for one named property of an EffectiveStyle: the constructor finds the property's
' definition in the style model by the style's runtime type, and applicability is stored on the
' owning style under the definition's index. CopyFrom copies the value when the source is
' applicable, else marks this property not applicable.
Namespace Styling
	Friend MustInherit Class EffectiveStylePropertyBase
		Friend Sub New(pStyle As EffectiveStyle, pName As String)
			Style = pStyle
			Name = pName
			' Throws KeyNotFoundException if the model lacks this style type or property name.
			Definition = Model.EffectiveStyleModel.GetEffectiveStyleDefinition(pStyle.GetType).GetPropertyDefinition(pName)
		End Sub

		Friend MustOverride Property ValueAsObject As Object
		Friend MustOverride Sub SetValueAsObject(pValue As Object)

		Protected ReadOnly Property Style As EffectiveStyle
		Friend ReadOnly Property Name As String
		Protected ReadOnly Property Definition As Model.EffectiveStylePropertyDefinition

		Protected Sub SetApplicable()
			Style.SetApplicable(Definition.Index)
		End Sub

		Friend Sub SetDoNotSet()
			Style.SetNotApplicable(Definition.Index)
		End Sub

		Friend Function IsApplicable() As Boolean
			Return Style.IsApplicable(Definition.Index)
		End Function

		Friend Sub CopyFrom(pProperty As EffectiveStylePropertyBase)
			If pProperty.IsApplicable Then
				SetValueAsObject(pProperty.ValueAsObject)
			Else
				SetDoNotSet()
			End If
		End Sub
	End Class
End Namespace
