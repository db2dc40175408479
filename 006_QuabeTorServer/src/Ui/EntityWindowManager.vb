' Builds a Window around an entity sheet. A derived class maps each entity type to a sheet type
' through GetSheetType. The private CreateWindow creates that sheet through
' UiSupporter.CreateSheet and wraps it with the caller's closed handler. The public overloads
' differ only in whether an existing entity is handed to the sheet.
Namespace Ui
   Friend MustInherit Class EntityWindowManager

#Region "Constructors"

      ''' <summary>Initializes a new instance of the <see cref="EntityWindowManager"/> class.</summary>
      '''
      Protected Sub New()

      End Sub

#End Region

#Region "Methods"

      Protected MustOverride Function GetSheetType(pEntityType As System.Type) As System.Type

      Friend Function CreateWindow(pType As System.Type, pClosedEventHandler As Window.ClosedEventHandler,
                                   ParamArray pConstructorParameters As Object()) As Window

         ' No entity is passed, so the sheet receives no entity argument.
         Return Me.CreateWindow(pType, CType(Nothing, Persistency.Entity), pClosedEventHandler, pConstructorParameters)

      End Function

      Friend Function CreateWindow(pEntity As Persistency.Entity, pClosedEventHandler As Window.ClosedEventHandler,
                                   ParamArray pConstructorParameters As Object()) As Window

         Return Me.CreateWindow(pEntity.GetType(), pEntity, pClosedEventHandler, pConstructorParameters)

      End Function

      Private Function CreateWindow(pType As System.Type, pEntity As Persistency.Entity, pClosedEventHandler As Window.ClosedEventHandler,
                                   pConstructorParameters As Object()) As Window

         Dim Entity As Persistency.Entity = Nothing
         Dim Sheet As Sheet = Nothing
         Dim SheetType As System.Type = Nothing
         Dim EntityType As System.Type = Nothing

         Dim AdditionalParameters As New List(Of Object)


         Entity = pEntity

         EntityType = pType

         If EntityType Is Nothing

            EntityType = Entity.GetType()

         End If

         SheetType = Me.GetSheetType(EntityType)

         ' An entity becomes the first constructor argument. For entity e and parameters (a, b)
         ' the sheet gets (e, a, b), and without an entity it gets just (a, b).
         If pEntity Is Nothing

            'Create the entity type sheet
            AdditionalParameters.AddRange(pConstructorParameters)
            Sheet = UiSupporter.CreateSheet(SheetType, AdditionalParameters.ToArray())

         Else

            'Create the entity type sheet
            AdditionalParameters.Add(Entity)
            AdditionalParameters.AddRange(pConstructorParameters)
            Sheet = UiSupporter.CreateSheet(SheetType, AdditionalParameters.ToArray())

         End If

         ' DirectCast raises InvalidCastException if the created sheet is not a WindowSheet.
         Return New Window(DirectCast(Sheet, WindowSheet), pClosedEventHandler)

      End Function

#End Region

   End Class
End Namespace
