' Holds one editable component entity and syncs it with the user interface: setting it loads its
' data into the UI, and GetEntity writes UI data back before returning it. The constructor and the
' setter fall back to CreateEntity, which builds an instance of the type from GetEntityType. The
' overload taking an entity redirects the UI write into another instance for one call.
Namespace Ui
   Friend MustInherit Class EntityEditor(Of T As Persistency.ComponentEntity)
      Inherits EntityEditorBase

#Region "Events"

#End Region

#Region "Fields"

      Private m_Entity As T = Nothing

#End Region

#Region "Properties"

      Protected Friend Property Entity As T
         Protected Get
            Return m_Entity
         End Get
         Set

            m_Entity = Value

            If m_Entity Is Nothing

               'Set a default entity
               Me.CreateEntity()

            End If

            'Write entity data into user interface
            Me.LoadEntityIntoUserInterface()

         End Set
      End Property

#End Region

#Region "Methods"

      Friend Sub New()

         MyBase.New()

         'Initialize
         CreateEntity()

      End Sub

      ''' <summary>
      ''' Overrides may return a type derived from T; returning Nothing leaves the entity null.
      ''' </summary>
      Protected Overridable Function GetEntityType() As System.Type

         Return GetType(T)

      End Function

      Protected Sub CreateEntity()

         Dim EntityType As System.Type = Nothing


         EntityType = GetEntityType()

         If EntityType Is Nothing

            'Assign a NULL entity
            m_Entity = Nothing
            Exit Sub

         Else

            'Make sure that the entity type about to be created is compatible with
            'the entity type specified in the control
            If GetType(T).IsAssignableFrom(EntityType) = False

               Throw New System.Exception($"The entity type '{EntityType.Name}' cannot be created because it is not compatible with type '{GetType(T).Name}'.")

            End If

         End If

         m_Entity = CType(Persistency.Model.EntityModel.CreateEntity(EntityType), T)

      End Sub

      Friend Sub SetEntity(pEntity As T)

         Me.Entity = pEntity

      End Sub

      Friend Function GetEntity() As T

         'Write user interface data into entity
         WriteEntityFromUserInterface()

         Return Me.Entity

      End Function

      Protected Overloads Sub WriteEntityFromUserInterface(pEntity As T)

         Dim CurrentEntity As Persistency.Entity = Me.Entity


         ' Assigns the field directly so the setter's default creation and UI reload are skipped.
         m_Entity = pEntity

         Try

            WriteEntityFromUserInterface()

         Finally

            ' Restores the previous entity even if writing throws.
            m_Entity = DirectCast(CurrentEntity, T)

         End Try

      End Sub

#End Region

#Region "Event handling"
#End Region

   End Class
End Namespace
