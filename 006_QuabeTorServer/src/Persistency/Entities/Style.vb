' Base for style entities whose settings are their non-public instance properties of a
' StyleProperty type, found by reflection at each call. Each property is keyed by its property
' name. That key is passed to EffectiveStyle.GetProperty when applying, so a property name must
' match the effective style's property name.
Imports System.Reflection

Namespace Persistency.Entities
  Friend MustInherit Class Style
    Inherits ComponentEntity

#Region "Constructors"

    Protected Sub New()
      MyBase.New()

    End Sub

#End Region

#Region "Methods"

    Private Function GetAllStyleProperties() As IEnumerable(Of StyleProperty)
      Return Me.GetAllStylePropertiesWithName.Values
    End Function

    Private Function GetAllStylePropertiesWithName() As Dictionary(Of String, StyleProperty)
      Dim lAllProperties As New Dictionary(Of String, StyleProperty)

      ' Only non-public instance properties are scanned, so a public StyleProperty member would be
      ' ignored.
      For Each lFieldInfo In Me.GetType.GetProperties(BindingFlags.Instance Or BindingFlags.NonPublic)
        If GetType(StyleProperty).IsAssignableFrom(lFieldInfo.PropertyType) Then
          lAllProperties.Add(lFieldInfo.Name, CType(lFieldInfo.GetValue(Me), StyleProperty))
        End If
      Next

      Return lAllProperties
    End Function

    Friend Sub SetAllPropertiesToDoNotSet()
      For Each lProperty In Me.GetAllStyleProperties
        lProperty.SetDoNotSet()
      Next
    End Sub

    ''' <summary>
    ''' Each property applies itself to the same-named effective style property, with the given
    ''' expression parameters passed through.
    ''' </summary>
    Friend Sub ApplyToEffectiveStyle(pEffectiveStyle As Styling.EffectiveStyle, ParamArray pExpressionParameterValues() As Expression.ExpressionParameterValue)
      For Each lStylePropertyEntry In Me.GetAllStylePropertiesWithName
        lStylePropertyEntry.Value.ApplyToEffectiveStyleProperty(pEffectiveStyle.GetProperty(lStylePropertyEntry.Key), pExpressionParameterValues)
      Next
    End Sub

#End Region

  End Class

End Namespace
