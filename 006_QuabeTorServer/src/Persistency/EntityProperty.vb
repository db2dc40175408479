' Wraps one property definition together with its owning entity, so values are read and written
' through the definition's Getter and Setter delegates rather than stored here. Writes pass
' through a conversion step when the definition requests it, turning a Date into the neutral
' date-time types. Equality depends on the kind of value: root entities compare by Id, components
' compare structurally through Entity.IsEqualTo, a Guid matches an entity with that Id, and other
' values go to DataSupporter.AreEqual.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency

  ''' <exclude />
  Friend Class EntityProperty

    Friend ReadOnly Property Definition As EntityPropertyDefinition = Nothing
    Private ReadOnly Property Owner As Entity = Nothing

#Region "Metadata"

    Friend ReadOnly Property Name As String
      Get
        Return Me.Definition.Name
      End Get
    End Property

#End Region

#Region "Value"

    Friend Property Value As Object
      Get
        ' Read live from the owner on every access.
        Return Me.Definition.Getter(Me.Owner)
      End Get
      Set(value As Object)
        If Me.Definition.RequiresValueConversion Then
          Me.Definition.Setter.Invoke(Me.Owner, ConvertToPropertyValue(value))
        Else
          Me.Definition.Setter.Invoke(Me.Owner, value)
        End If
      End Set
    End Property

    Friend Sub New(pDefinition As EntityPropertyDefinition, pOwner As Entity)
      Me.Definition = pDefinition
      Me.Owner = pOwner
    End Sub

#End Region

#Region "Features"

    Friend Function HasFeature(pFeature As EntityPropertyFeature) As Boolean
      Return Me.Definition.Features.Contains(pFeature)
    End Function

#End Region

#Region "Helpers"

    Private Function ConvertToPropertyValue(pValue As Object) As Object
      Dim lPropertyType As Type = Nothing

      If pValue Is Nothing Then Return Nothing
      If Not Me.Definition.RequiresValueConversion Then Return pValue

      lPropertyType = Me.Definition.ValueType
      ' Only a Date aimed at one of the three neutral types is converted; any other value, such as
      ' a string for a NeutralDateTime property, goes to the setter unchanged.
      If lPropertyType Is GetType(NeutralDateTime) AndAlso TypeOf pValue Is Date Then Return New NeutralDateTime(DirectCast(pValue, Date))
      If lPropertyType Is GetType(NeutralDayDateTime) AndAlso TypeOf pValue Is Date Then Return New NeutralDayDateTime(DirectCast(pValue, Date))
      If lPropertyType Is GetType(NeutralMinuteDateTime) AndAlso TypeOf pValue Is Date Then Return New NeutralMinuteDateTime(DirectCast(pValue, Date))

      Return pValue

    End Function

#End Region

    Public Function IsEqualTo(pProperty As EntityProperty) As Boolean

      ' Properties with different names never compare equal, whatever their values.
      If pProperty.Name <> Me.Name Then Return False
      Return Me.IsValueEqualTo(pProperty.Value)

    End Function

    Public Function IsValueEqualTo(pValue As Object) As Boolean
      Dim lCurrentValue As Object

      lCurrentValue = Me.Value
      If lCurrentValue Is Nothing AndAlso pValue Is Nothing Then Return True
      If lCurrentValue Is Nothing AndAlso pValue IsNot Nothing Then Return False
      If lCurrentValue IsNot Nothing AndAlso pValue Is Nothing Then Return False
      ' The branch is chosen by the type of the compared value; the name check in IsEqualTo keeps
      ' both sides on the same property.
      If TypeOf pValue Is Entity Then
        If DirectCast(pValue, Entity).TypeName <> DirectCast(lCurrentValue, Entity).TypeName Then Return False
        If TypeOf pValue Is RootEntity Then
          Return DirectCast(pValue, RootEntity).Id = DirectCast(lCurrentValue, RootEntity).Id
        Else
          Return DirectCast(lCurrentValue, Entity).IsEqualTo(DirectCast(pValue, Entity))
        End If
      Else
        ' A bare Guid is accepted as matching the Id of the entity currently held.
        If TypeOf pValue Is Guid AndAlso TypeOf lCurrentValue Is Entity Then
          Return CType(pValue, Guid) = DirectCast(lCurrentValue, Entity).Id
        Else
          Return Data.DataSupporter.AreEqual(pValue, lCurrentValue)
        End If
      End If

    End Function

  End Class

End Namespace
