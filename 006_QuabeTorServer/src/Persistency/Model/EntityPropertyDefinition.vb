' Describes one reflected property of an entity type. It records the property's name, value type,
' whether it points to another entity and of which kind, and its declared features. For concrete
' owners it also holds compiled accessors that read or write the property on any Entity instance.
' Everything is fixed in the constructor and read-only afterwards. Compiled expression trees let
' code holding only an Entity reference reach the typed property without reflection on each call.
Namespace Persistency.Model

  ''' <summary>
  ''' Provides a description of a specific property of a specific entity.
  ''' </summary>
  Friend Class EntityPropertyDefinition

    Friend ReadOnly Property Name As String = String.Empty
    Friend ReadOnly Property OwnerDefinition As EntityDefinition = Nothing
    Friend ReadOnly Property PropertyInfo As System.Reflection.PropertyInfo = Nothing
    Friend ReadOnly Property ValueType As Type = Nothing
    ''' <summary>
    ''' Initializing with Nothing gives False. ReferenceType likewise keeps the enum's zero value
    ''' for non-reference properties.
    ''' </summary>
    Friend ReadOnly Property IsReference As Boolean = Nothing
    Friend ReadOnly Property ReferenceType As EntityReferenceType = Nothing
    Friend ReadOnly Property Features As EntityPropertyFeature() = Nothing

    Friend ReadOnly Property Getter As Func(Of Entity, Object) = Nothing
    Friend ReadOnly Property Setter As Action(Of Entity, Object) = Nothing
    Friend ReadOnly Property RequiresValueConversion As Boolean = Nothing

    Friend Sub New(pOwnerDefinition As EntityDefinition, pPropertyInfo As System.Reflection.PropertyInfo)

      Dim xGetMethod As System.Reflection.MethodInfo = Nothing
      Dim xEntityParameter As System.Linq.Expressions.ParameterExpression = Nothing
      Dim xValueParameter As System.Linq.Expressions.ParameterExpression = Nothing
      Dim xGetterExpression As System.Linq.Expressions.Expression(Of Func(Of Entity, Object)) = Nothing
      Dim xSetterExpression As System.Linq.Expressions.Expression(Of Action(Of Entity, Object)) = Nothing

      ' Set basic parameters.
      Me.OwnerDefinition = pOwnerDefinition
      Me.PropertyInfo = pPropertyInfo
      Me.Name = Me.PropertyInfo.Name
      Me.ValueType = Me.PropertyInfo.PropertyType
      ' Uses the strict subclass test from EntityModel, so a property declared as the Entity base
      ' class itself does not count as a reference.
      Me.IsReference = EntityModel.IsEntityType(pPropertyInfo.PropertyType)
      If Me.IsReference Then
        ' Any entity-typed property that is not a RootEntity subclass is classified as Component.
        If EntityModel.IsRootEntityType(pPropertyInfo.PropertyType) Then
          Me.ReferenceType = EntityReferenceType.Root
        Else
          Me.ReferenceType = EntityReferenceType.Component
        End If
      End If
      ' The property must carry EntityPropertyAttribute. GetCustomAttribute returns Nothing when
      ' it is absent, and reading Features then fails.
      With System.Reflection.CustomAttributeExtensions.GetCustomAttribute(Of EntityPropertyAttribute)(Me.PropertyInfo)
        Me.Features = .Features
      End With

      ' Determine value conversion need.
      If Me.ValueType Is GetType(Data.NeutralDateTime) OrElse Me.ValueType Is GetType(Data.NeutralDayDateTime) OrElse Me.ValueType Is GetType(Data.NeutralMinuteDateTime) Then
        Me.RequiresValueConversion = True
      Else
        Me.RequiresValueConversion = False
      End If

      ' Abstract owners never get accessors, so Getter and Setter stay Nothing on their
      ' definitions and must not be called.
      If Not Me.OwnerDefinition.EntityType.IsAbstract Then

        ' Create Getter.
        xGetMethod = pPropertyInfo.GetMethod
        ' The accessor casts the Entity argument to the declaring type, calls the get accessor and
        ' boxes the result to Object. For example, an Integer property returns a boxed Integer.
        xEntityParameter = System.Linq.Expressions.Expression.Parameter(GetType(Entity))
        xGetterExpression = System.Linq.Expressions.Expression.Lambda(Of Func(Of Entity, Object))(
        System.Linq.Expressions.Expression.Convert(
          System.Linq.Expressions.Expression.Call(
          System.Linq.Expressions.Expression.Convert(xEntityParameter, xGetMethod.DeclaringType),
          xGetMethod),
        GetType(Object)),
      {xEntityParameter}
    )
        Me.Getter = xGetterExpression.Compile

        ' Create Setter.
        xGetMethod = pPropertyInfo.SetMethod
        xEntityParameter = System.Linq.Expressions.Expression.Parameter(GetType(Entity))
        ' The value is converted from Object to the setter's parameter type. A value of the wrong
        ' type makes the compiled setter throw InvalidCastException when invoked.
        xValueParameter = System.Linq.Expressions.Expression.Parameter(GetType(Object))
        xSetterExpression = System.Linq.Expressions.Expression.Lambda(Of Action(Of Entity, Object))(
        System.Linq.Expressions.Expression.Call(
          System.Linq.Expressions.Expression.Convert(xEntityParameter, xGetMethod.DeclaringType),
          xGetMethod,
    System.Linq.Expressions.Expression.Convert(xValueParameter, xGetMethod.GetParameters(0).ParameterType)
  ),
{xEntityParameter, xValueParameter}
)
        Me.Setter = xSetterExpression.Compile

      End If

    End Sub

  End Class

End Namespace
