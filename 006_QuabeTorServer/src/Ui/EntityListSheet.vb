Imports QuabeTor.Server.Persistency

Namespace Ui
   ''' <summary>Base class for all entity list sheets.</summary>
   ''' 
   Friend MustInherit Class EntityListSheet(Of T As RootEntity)
      Inherits PageSheet

#Region "Constructors"

      ''' <summary>Initializes a new instance of the <see cref="EntityListSheet(Of T)"/> class.</summary>
      ''' 
      Friend Sub New(pSymbol As Symbol, pTitle As String, pWindowManager As EntityWindowManager)

         MyBase.New(pSymbol, pTitle)

         ' ListPage_EntitiesTable and ListPage_ButtonRow find controls by position. The table must
         ' stay the group's first component and the button row its last.
         With Me.Pages.AddItem(New Sheet.SheetPage("[@Core.Ui.EntityListSheet.ListPage.Title@]")) _
            .Components.AddItem(New Group()).CastAs(Of Group)

            .StackSpacing = 5

            With .Components

               ' The table is added before SetDefaultSorting and the handler hookup, because both
               ' reach it through ListPage_EntitiesTable.
               .Add(New Table(Me.CreateTableColumns().ToArray()))

               ' Allow inheriting classes to define column ordering
               Me.SetDefaultSorting()

               AddHandler Me.ListPage_EntitiesTable.CellButtonClicked,
                  AddressOf Me.ListPage_EntitiesTable_CellButtonClicked

               .Add(New ButtonRow())

               ' Get derived class to add any additional buttons
               Me.ListPage_ButtonRow.Buttons.AddItems(Me.CreateButtons().ToArray())

            End With

         End With

         Me.SelectedPage = Me.Pages.First()

         ' The window manager is assigned last. CreateTableColumns, SetDefaultSorting and
         ' CreateButtons run before this, and before any derived constructor body, so their
         ' overrides must not use WindowManager.
         Me.m_WindowManager = pWindowManager

      End Sub

#End Region

#Region "Properties"

      Private ReadOnly Property WindowManager As EntityWindowManager
         Get
            Return Me.m_WindowManager
         End Get
      End Property

      ''' <summary>Gets the <see cref="Table"/> that contains the page entities.</summary>
      ''' 
      Protected ReadOnly Property ListPage_EntitiesTable As Table
         Get
            Return Me.Pages.First().Components.First().CastAs(Of Group).Components.First().CastAs(Of Table)
         End Get
      End Property

      Private ReadOnly Property ListPage_ButtonRow As ButtonRow
         Get
            Return Me.Pages.First().Components.First().CastAs(Of Group).Components.Last().CastAs(Of ButtonRow)
         End Get
      End Property

#End Region

#Region "Fields"

      Private m_WindowManager As EntityWindowManager = Nothing

#End Region

#Region "Methods"

      Protected MustOverride Function CreateTableColumns() As IEnumerable(Of Table.TableColumn)
      Protected MustOverride Function CreateButtons() As IEnumerable(Of Button)

      ''' <summary>Called when an inheriting class is expected to reload table entities.</summary>
      ''' 
      Protected MustOverride Sub ReloadEntitiesTable()

      Protected Overridable Sub SetDefaultSorting()
      End Sub

      ''' <summary>Called after an entity has been deleted.</summary>
      ''' <param name="pEntity"></param>
      ''' 
      Protected Overridable Sub AfterEntityDeleted(pEntity As Persistency.Entity)

      End Sub

      ''' <summary>Called when an <see cref="EntitySheet(Of T)"/> window triggers its <see cref="Sheet.ClosedEvent"/> event.</summary>
      ''' <param name="pEntity"></param>
      ''' 
      Protected Overridable Sub AfterEntityPersisted(pEntity As Persistency.Entity)

      End Sub

      ''' <summary>Displays a sheet to create a new entity.</summary>
      ''' 
      Protected Sub DisplayCreateEntityWindow()

         Me.DisplayCreateEntityWindow(GetType(T))

      End Sub

      ''' <summary>
      ''' Creates an entity of pType, which may differ from T. With no entity,
      ''' pConstructorParameters are the only arguments passed to the sheet constructor.
      ''' </summary>
      Protected Sub DisplayCreateEntityWindow(pType As System.Type, ParamArray pConstructorParameters As Object())

         Me.Page.DisplayWindow(Me.WindowManager.CreateWindow(pType,
            Sub(pResult As Window.WindowResult)

               ' The table reloads only when the window reports a save. Closing without any save
               ' skips both calls.
               If pResult.HasDataBeenChanged = True

                  'Call method indicating that an entity has been persisted to reload data
                  Me.AfterEntityPersisted(pResult.Entity)

                  'Reload data
                  Me.ReloadEntitiesTable()

               End If

            End Sub,
            pConstructorParameters))

      End Sub

#End Region

#Region "Event handling"

      ''' <summary>
      ''' pSender is the cell button key and pData the entity's Guid as text. New Guid throws on
      ''' malformed text, and unknown keys are ignored.
      ''' </summary>
      Protected Overridable Sub ListPage_EntitiesTable_CellButtonClicked(pSender As String, pData As String)

         Select Case pSender

            Case "Edit"

               ' The entity is loaded again from the repository, and the window's sheet type
               ' follows that entity's runtime type.
               Me.Page.DisplayWindow(Me.WindowManager.CreateWindow(
                  CType(Runtime.RuntimeContext.Repository.QueryEntity(Of T)(New Guid(pData)), Persistency.Entity),
                     Sub(pResult As Window.WindowResult)

                        If pResult.HasDataBeenChanged = True

                           'Call method indicating that an entity has been persisted to reload data
                           Me.AfterEntityPersisted(pResult.Entity)

                           'Reload data
                           Me.ReloadEntitiesTable()

                        End If

                     End Sub))

            Case "Delete"

               Dim Entity As Persistency.Entity = CType(Runtime.RuntimeContext.Repository.QueryEntity(Of T)(New Guid(pData)), Persistency.Entity)

               ' The callback captures the entity loaded here, so AfterEntityDeleted receives that
               ' same object.
               UiSupporter.DeleteEntity(Entity,
                  Sub()

                     'Call method indicating that an entity has been deleted to reload data
                     Me.AfterEntityDeleted(Entity)

                     'Reload data
                     Me.ReloadEntitiesTable()

                  End Sub)

         End Select

      End Sub

#End Region

   End Class
End Namespace
