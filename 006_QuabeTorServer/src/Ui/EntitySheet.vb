Imports QuabeTor.Server.Persistency

Namespace Ui
   ''' <summary>
   ''' Window sheet editing one entity. OriginalEntity is a clone taken on load and after each
   ''' persisted save. It is used to detect unsaved changes and to restore values on close.
   ''' </summary>
   Friend MustInherit Class EntitySheet(Of T As Persistency.Entity)
      Inherits WindowSheet

#Region "Fields"

      Private m_Entity As T = Nothing
      Private m_IsEditMode As Boolean = False

#End Region

#Region "Properties"

      Protected Property Entity As T
         Get
            Return m_Entity
         End Get
         Private Set
            m_Entity = Value
         End Set
      End Property

      Private Property OriginalEntity As T

      ''' <summary>
      ''' Only root entity types are persisted by this sheet. Other entities are only validated, and
      ''' no Save button is shown for them.
      ''' </summary>
      Protected Overridable ReadOnly Property PersistEntity As Boolean
         Get

            If Persistency.Model.EntityModel.IsRootEntityType(GetType(T)) = True

               Return True

            Else

               Return False

            End If

         End Get
      End Property

      Protected Property IsEditMode As Boolean
         Get
            Return m_IsEditMode
         End Get
         Private Set
            m_IsEditMode = Value
         End Set
      End Property

      Private Property HasDataBeenChanged As Boolean

#End Region

#Region "Methods"

      ''' <summary>
      ''' IsEditMode is fixed here by whether an entity was passed. When none is passed, Initialize
      ''' creates a new one.
      ''' </summary>
      Friend Sub New(pSymbol As Symbol, pEntity As T)

         MyBase.New(pSymbol, String.Empty)

         'Determine whether we are adding a new entity or editing an existing one
         Me.IsEditMode = pEntity IsNot Nothing

         'Save reference of entity being added/edited
         Me.Entity = pEntity

      End Sub

      Friend Sub New(pSymbol As Symbol)

         Me.New(pSymbol, Nothing)

      End Sub

      ''' <summary>
      ''' The constructor does not call this. The order matters: controls must exist before
      ''' supporting data fills dropdowns, and dropdowns must be filled before the entity is loaded
      ''' into them.
      ''' </summary>
      Protected Sub Initialize()

         'Initialize the user interface
         Me.InitializeUi()

         'Always select the first page
         Me.SelectedPage = Me.Pages.First()

         ' Load any supporting data to initialize dropdown lists
         Me.LoadSupportingData()

         ' Entity has not been set, set default value
         If Me.Entity Is Nothing

            Me.Entity = CType(Persistency.Model.EntityModel.CreateEntity(GetType(T)), T)

            ' New workspace entities are assigned the current session workspace.
            If TypeOf Me.Entity Is Persistency.Entities.WorkspaceEntity

               DirectCast(CType(Me.Entity, Object), Persistency.Entities.WorkspaceEntity).Workspace =
                  Services.UiServiceRequestContext.Session.CurrentWorkspace

            End If

         End If

         ' Set the entity and load the user interface
         Me.SetEntity(Me.Entity)

      End Sub

      Protected Overridable Sub InitializeUi()

         If Me.PersistEntity = True

            Me.HeaderButtons.Add(New Button(Symbol.Save, "[@Core.Ui.EntitySheet.HeaderButton.Save.Tooltip@]"))
            Me.HeaderButtons.Last().Key = "Save"

         End If

         Me.HeaderButtons.Add(New Button(Symbol.SaveAndClose, "[@Core.Ui.EntitySheet.HeaderButton.SaveAndClose.Tooltip@]"))
         Me.HeaderButtons.Last().Key = "SaveAndClose"

         Me.HeaderButtons.Add(New Button(Symbol.Cancel, "[@Core.Ui.EntitySheet.HeaderButton.Close.Tooltip@]"))
         Me.HeaderButtons.Last().Key = "Close"

      End Sub

      Protected MustOverride Sub LoadEntityIntoUserInterface()
      Protected MustOverride Sub WriteEntityFromUserInterface()

      Protected Overridable Sub LoadSupportingData()

      End Sub

      Private Sub RefreshTitle()

         If TypeOf Me.Entity Is Persistency.SingletonEntity

            Me.Title = Localization.LocalizationSupporter.GetEntityTypeSingularName(Me.Entity.GetType()).GetLocalizedText()

         Else

            If Me.IsEditMode = False

               Me.Title = Services.ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.EntitySheet.Title.Create@]",
                  Localization.LocalizationSupporter.GetEntityTypeSingularName(Me.Entity.GetType()).GetLocalizedText())

            Else

               Me.Title = Services.ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.EntitySheet.Title.Edit@]",
                  Localization.LocalizationSupporter.GetEntityTypeSingularName(Me.Entity.GetType()).GetLocalizedText())

            End If

         End If

      End Sub

      ''' <summary>
      ''' OriginalEntity must be a clone, not the same reference. Otherwise edits to Entity would
      ''' also change the baseline and HasUnsavedChanges would always be False.
      ''' </summary>
      Private Sub SetEntity(pEntity As T)

         Me.Entity = pEntity

         'Save original entity
         Me.OriginalEntity = CType(Me.Entity.GetClone(), T)

         'Refreshes the title text
         Me.RefreshTitle()

         'Write entity data into user interface
         Me.LoadEntityIntoUserInterface()

         'Allow to override this function to enable or disable certain buttons
         'and UI elements
         Me.UpdateUserInterface()

      End Sub

      ''' <summary>
      ''' Writes the current user interface into pEntity instead of the bound entity. The Entity
      ''' setter here has no side effects, so the swap does not reload the user interface.
      ''' </summary>
      Protected Sub WriteEntityFromUserInterface(pEntity As T)

         Dim CurrentEntity As Persistency.Entity = Me.Entity

         Me.Entity = pEntity

         Try

            WriteEntityFromUserInterface()

         Finally

            Me.Entity = DirectCast(CurrentEntity, T)

         End Try

      End Sub

      ''' <summary>Called before general UI security checks are executed when saving an entity. This callback can be used for ad-hoc 
      ''' data validation to override the validation performed by UI security checks.</summary>
      ''' <returns>Returns True if security, data checks, and saving should proceed, or False to cancel the save.</returns>
      ''' <remarks><see cref="EntitySheet(Of T)"/> classes can add additional validation checks by overriding this method. This method should 
      ''' not be called by any other class.</remarks>
      '''
      Protected Overridable Function BeforeSave() As Boolean

         Return True

      End Function

      ''' <summary>Called after entity changes are persisted.</summary>
      ''' <param name="pOriginalEntity"></param>
      ''' <param name="pCurrentEntity"></param>
      '''
      Protected Overridable Sub AfterEntityPersistence(pOriginalEntity As T, pCurrentEntity As T)

      End Sub

      ''' <summary>Called after entity changes are saved.</summary>
      ''' <param name="pOriginalEntity"></param>
      ''' <param name="pCurrentEntity"></param>
      '''
      Protected Overridable Sub AfterEntitySaved(pOriginalEntity As T, pCurrentEntity As T)

      End Sub

      ''' <summary>
      ''' This always writes the user interface into Entity, even when it returns False.
      ''' OriginalEntity must already be set by SetEntity.
      ''' </summary>
      Private Function HasUnsavedChanges() As Boolean

         'Write user interface data into entity
         Me.WriteEntityFromUserInterface()

         Return Not Me.OriginalEntity.IsEqualTo(Me.Entity)

      End Function

      Protected Overridable Sub UpdateUserInterface()

      End Sub

#End Region

#Region "Event handling"

      Protected Overrides Sub Sheet_HeaderButtonClicked(pSender As String)

         Select Case pSender

            Case "Save", "SaveAndClose"

               ' Conversion errors from the user interface are shown and end the save before
               ' BeforeSave runs.
               Try

                  'Write user interface data into entity
                  Me.WriteEntityFromUserInterface()

               Catch ex As Exception

                  'Display error notification
                  Me.Page.DisplayNotificationDialog(New NotificationDialog(Data.Notification.CreateGeneralExceptionNotification(ex)))
                  Exit Sub

               End Try

               'Allow inheriting classes to run before save validation
               If Me.BeforeSave() = True

                  ' Hook order is AfterEntitySaved, then AfterEntityPersistence, then the baseline
                  ' refresh. Both hooks therefore still see the pre-save original. A failed
                  ' persist changes no state and keeps the window open.
                  If Me.PersistEntity = True

                     'Persist the entity to the database
                     If UiSupporter.PersistEntity(Me.Entity) = True

                        'Allow inheriting classes to run code after entity is persisted
                        Me.AfterEntitySaved(Me.OriginalEntity, Me.Entity)

                        'Allow inheriting classes to run code after entity is persisted
                        Me.AfterEntityPersistence(Me.OriginalEntity, Me.Entity)

                        'Sets new original entity values
                        Me.OriginalEntity.CloneFrom(Me.Entity)

                     Else

                        'Exit sub
                        Exit Sub

                     End If

                  Else

                     ' Validate entity before performing save
                     If UiSupporter.ValidateEntity(Me.Entity) = False

                        ' Exit sub
                        Exit Sub

                     End If

                     'Allow inheriting classes to run code after entity is persisted
                     Me.AfterEntitySaved(Me.OriginalEntity, Me.Entity)

                  End If

                  ' This stays True for the rest of the window's life, so a later Close still
                  ' reports a change. The list sheet uses that flag to decide whether to reload.
                  Me.HasDataBeenChanged = True

                  'Indicate that the window now represents an entity
                  'that can be edited
                  Me.IsEditMode = True

                  'Refresh the title text
                  If pSender = "Save" Then

                     ' After the first save, the title switches from the create text to the edit
                     ' text.
                     Me.RefreshTitle()

                     'Refresh the UI
                     Me.UpdateUserInterface()

                  End If

                  ' Only SaveAndClose passes the entity in the window result. Save keeps the
                  ' window open.
                  If pSender = "SaveAndClose" Then

                     'Close the window
                     Me.Window.Close(New Ui.Window.WindowResult(Me.Window, Me.Entity, Nothing, Me.HasDataBeenChanged, False))

                  End If

               End If

            ' The entity is reset in place with CloneFrom, so any other holder of the same object
            ' also gets the original values back. The close result carries no entity.
            Case "Close"

               'Check if entity has been modified
               Dim HasChanges As Boolean

               Try

                  HasChanges = Me.HasUnsavedChanges()

               Catch ex As Exception

                  HasChanges = True

               End Try

               If HasChanges = True

                  'Confirm if user wants to discard changes
                  Me.Page.DisplayNotificationDialog(New NotificationDialog(Data.Notification.CreateItemHasUnsavedChangesUiNotification(),
                     Sub(pResult As NotificationDialog.NotificationDialogResult)

                        ' Cancelling the dialog leaves the window open with its edits intact.
                        If pResult.HasBeenCancelled = False

                           'Restore original values
                           Me.Entity.CloneFrom(Me.OriginalEntity)

                           'Close the window without saving any changes
                           Me.Window.Close(New Ui.Window.WindowResult(Me.Window, Nothing, Nothing, Me.HasDataBeenChanged, True))

                        End If

                     End Sub))

               Else

                  'Restore original values
                  Me.Entity.CloneFrom(Me.OriginalEntity)

                  'Close the window without saving any changes
                  Me.Window.Close(New Ui.Window.WindowResult(Me.Window, Nothing, Nothing, Me.HasDataBeenChanged, True))

               End If

         End Select

      End Sub

#End Region

   End Class
End Namespace
