' Shows a tree of actions, where container actions nest child actions, as a flat vertical list of
' rows, and lets the user create, edit, clone, delete and drag-move those actions. Assigning
' RootActionList rebuilds every row from the list. A container is drawn as a header row, then its
' children, then a footer row. Each row button passes its key and its action id to one handler.
' Every handler builds a fresh ActionHierarchy over the root list, changes the list and reloads
' the rows. Creating an action takes two windows, a type browser and then an entity window, and
' EventAction carries the target container from the first window to the second.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Services.Management
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Web

Namespace Services.Management.Ui

  ''' <summary>Used to manage (create, edit, remove) actions or trigger hierarchies.</summary>
  Friend Class ActionHierarchyEditor
    Inherits SizableControl

#Region "Events"

    ''' <summary>Occurs when a parent's button is clicked.</summary>
    Friend Event ActionButtonClicked(pSender As String, pParameter As String)

    ''' <summary>Occurs when an action has been dropped before other action.</summary>
    Friend Event ActionDroppedBefore(pSender As String, pParameter As String)

    ''' <summary>Occurs when an action has been dropped after other action.</summary>
    Friend Event ActionDroppedAfter(pSender As String, pParameter As String)

#End Region

#Region "Attributes"

    ''' <summary>List of event actions, structured in a hierarchy.</summary>
    Private m_RootActionList As EntityList(Of Entities.Action) = Nothing

    ''' <summary>
    ''' Holds one ActionItem row per action and per container footer; ReloadActionItems clears and
    ''' refills it, so it never keeps rows from an earlier list.
    ''' </summary>
    Private _ItemContainer As New Container(ComponentLength.FromPercentage(100),
                                            ComponentLength.FromPercentage(100),
                                            ControlStackDirection.Vertical,
                                            0,
                                            ControlHorizontalAlignment.Left,
                                            ControlVerticalAlignment.Top)

    ''' <summary>
    ''' Adds actions at root level: its click clears EventAction before the type browser opens, so
    ''' the new action goes into RootActionList itself.
    ''' </summary>
    Private _CreateButton As New Button(Symbol.Create,
                                        "[@ManagementService.Ui.ActionHierarchyEditor.CreateButton.Caption@]",
                                        "[@ManagementService.Ui.ActionHierarchyEditor.CreateButton.Tooltip@]")

    ''' <summary>The type of the actions hierarchy.</summary>
    Private _HierarchyType As ActionHierarchyType = ActionHierarchyType.FullActionHierarchy

    ''' <summary>
    '''  The action that triggered an event. 'Nothing' means that a new action shall be
    '''  created, otherwise an existent one will be updated.
    ''' </summary>
    Private _EventAction As Entities.Action = Nothing

#End Region

#Region "Subcontrols"

    Private ReadOnly Property ItemContainer As Container
      Get
        Return Me._ItemContainer
      End Get
    End Property

    Private ReadOnly Property CreateButton As Button
      Get
        Return Me._CreateButton
      End Get
    End Property

#End Region

#Region "Properties"

    ''' <summary>Gets or sets the list of event actions, structured in a hierarchy.</summary>
    Friend Property RootActionList As EntityList(Of Entities.Action)
      Get
        Return Me.m_RootActionList
      End Get
      Set(value As EntityList(Of Entities.Action))
        ' The field must be assigned before the reload, because ReloadActionItems reads
        ' RootActionList; assigning Nothing leaves the editor empty.
        Me.m_RootActionList = value
        Me.ReloadActionItems()
      End Set
    End Property

    ''' <summary>Gets the type of the actions hierarchy.</summary>
    Private ReadOnly Property HierarchyType As ActionHierarchyType
      Get
        Return Me._HierarchyType
      End Get
    End Property

    ''' <summary>
    '''  Gets or sets the action that triggered an event. 'Nothing' means that a new action shall be
    '''  created, otherwise an existent one will be updated.
    ''' </summary>
    Private Property EventAction As Entities.Action
      Get
        Return Me._EventAction
      End Get
      Set(value As Entities.Action)
        Me._EventAction = value
      End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>Creates a new control using the specified type.</summary>
    ''' <param name="pHierarchyType">The type of the actions hierarchy(full, special...).</param>
    Friend Sub New(ByVal pHierarchyType As ActionHierarchyType)
      ' The item container is listed first, so with the vertical stacking from
      ' GetBoxStackDirection the create button sits below the action rows.
      Me.ChildComponents.AddItems(Me.ItemContainer,
                                  Me.CreateButton)

      ' The vertical scrollbar always shows; a horizontal one appears only when rows grow too
      ' wide, for example from the 23 pixels of indentation added per nesting level.
      Me.ItemContainer.VerticalScrollingType = ControlScrollingType.Always
      Me.ItemContainer.HorizontalScrollingType = ControlScrollingType.Automatic

      Me._HierarchyType = pHierarchyType

      ' These are the editor's own events, each wired to its own handler here; row buttons call
      ' the click handler directly instead of raising the event.
      AddHandler Me.ActionButtonClicked, AddressOf Me.ActionHierarchyEditor_ActionButtonClicked
      AddHandler Me.ActionDroppedBefore, AddressOf Me.ActionHierarchyEditor_ActionDraggedBefore
      AddHandler Me.ActionDroppedAfter, AddressOf Me.ActionHierarchyEditor_ActionDraggedAfter

      AddHandler Me.CreateButton.Clicked, AddressOf Me.CreateButton_Clicked

    End Sub

#End Region

#Region "Methods"

#Region "Overridden"

    ''' <summary>
    ''' The editor stacks its item container and create button vertically, 10 apart, aligned to the
    ''' top left.
    ''' </summary>
    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      Return ControlStackDirection.Vertical
    End Function

    Protected Overrides Function GetBoxStackSpacing() As Double
      Return 10
    End Function

    Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
      Return ControlHorizontalAlignment.Left
    End Function

    Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
      Return ControlVerticalAlignment.Top
    End Function

#End Region

#Region "GUI"

    ''' <summary>Reloads GUI with current items.</summary>
    Private Sub ReloadActionItems()
      ' Rows are never patched: after each change to the list the whole row set is rebuilt, which
      ' keeps rows and list in step.
      Me.ItemContainer.Components.Clear()
      If Me.RootActionList IsNot Nothing Then
        Me.AppendActionItems(Me.RootActionList)
      End If
    End Sub

    ''' <summary>
    '''  Appends GUI items of a list of provided actions.
    ''' </summary>
    ''' <param name="pActions">List of actions to append their GUI.</param>
    Private Sub AppendActionItems(pActions As IEnumerable(Of Entities.Action))
      ' Walks depth-first. For example, [A, C(B1, B2), D] gives the rows A, C header, B1, B2, C
      ' footer, D; containers inside containers recurse the same way.
      For Each action In pActions
        If TypeOf action Is ContainerAction Then
          Me.ItemContainer.Components.AddItem(New ActionItem(ActionItem.ActionItemType.ContainerHeader, action))
          Me.AppendActionItems(action.CastAs(Of ContainerAction).Actions)
          Me.ItemContainer.Components.AddItem(New ActionItem(ActionItem.ActionItemType.ContainerFooter, action))
        Else
          Me.ItemContainer.Components.AddItem(New ActionItem(ActionItem.ActionItemType.Normal, action))
        End If
      Next
    End Sub

#End Region

#Region "Event raising"

    ''' <summary>Method called when action button is clicked.</summary>
    ''' <param name="pSender">Key value to identify the button behavior.</param>
    ''' <param name="pParameter">Parameter of action parameter. In this case, ID of the current action.</param>
    Private Sub ActionHierarchyEditor_ActionButtonClicked(pSender As String, pParameter As String)

      ' A new hierarchy is built on each click, because the root list may have been changed or
      ' replaced since the last one.
      Dim hierarchy As ActionHierarchy = Nothing

      ' pSender is the button key that ActionItem assigns ("Edit", "Clone", "Delete",
      ' "CreateChildAction") and pParameter is the row's action id; any other key does nothing,
      ' and New Guid throws if the id is not in GUID format.
      Select Case pSender

        Case "CreateChildAction"
          ' Storing the clicked container makes CreateActionWindow_Closed add the new action to
          ' its Actions. The button shows only on ContainerAction rows, which the later DirectCast
          ' to ContainerAction needs.
          Me.EventAction = New ActionHierarchy(Me.RootActionList).GetAction(New Guid(pParameter))
          Me.Page.DisplayWindow(BrowserSheet.CreateActionTypeBrowserWindow(Me.HierarchyType, AddressOf Me.ActionTypeBrowserWindow_Closed))


        Case "Edit"

          hierarchy = New ActionHierarchy(Me.RootActionList)
          ' The found action is edited in place by the entity window, so EditActionWindow_Closed
          ' only has to reload.
          Me.EventAction = hierarchy.GetAction(New Guid(pParameter))

          ' Only the full hierarchy type sets up the expression field context, using the edited
          ' action and its parent.
          If Me.HierarchyType = ActionHierarchyType.FullActionHierarchy Then
            hierarchy.InitializeExpressionFieldContext(hierarchy.GetParent(Me.EventAction),
                                                       Me.EventAction)
          End If

          ' Set information in case it is required by actions window, i.e. expression field, advanced text box browse
          ' params fund dialog, etc...
          ManagementServiceContext.SetActionHierarchyProperties(hierarchy, hierarchy.GetParent(Me.EventAction))

          ' The window gets the live action object, so its changes land directly in
          ' RootActionList.
          Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(Me.EventAction, AddressOf Me.EditActionWindow_Closed))


        Case "Clone"

          hierarchy = New ActionHierarchy(Me.RootActionList)

          ' The copy from GetCopy goes in at the original's index, so it appears just before the
          ' original: cloning B in [A, B, C] gives [A, copy of B, B, C].
          Me.EventAction = hierarchy.GetAction(New Guid(pParameter))
          With hierarchy.GetParentList(Me.EventAction)
            .Insert(.IndexOf(Me.EventAction), Me.EventAction.GetCopy())
          End With
          Me.ReloadActionItems()


        Case "Delete"

          ' The action to delete goes into the dialog as its entity and is read back in the
          ' callback. The hierarchy is rebuilt there because the list may change while the dialog
          ' is open.
          Me.Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateReallyDeleteThisItemUiNotification(),
                                            New ActionHierarchy(Me.RootActionList).GetAction(New Guid(pParameter)),
                                            Nothing,
                                            Sub(pResult)
                                              If Not pResult.HasBeenCancelled Then
                                                Dim theActionHierarchy As New ActionHierarchy(Me.RootActionList)
                                                theActionHierarchy.RemoveAction(pResult.Dialog.Entity.CastAs(Of Entities.Action))
                                                Me.ReloadActionItems()
                                              End If
                                            End Sub))

      End Select

    End Sub

    ''' <summary>
    ''' Moves the dragged action (id in pParameter) in front of the drop target. pSender has the
    ''' form "targetId;position": "normal" puts it before the target in the target's list, while
    ''' "end" (a container footer) appends it as the container's last child.
    ''' </summary>
    Private Sub ActionHierarchyEditor_ActionDraggedBefore(pSender As String, pParameter As String)
      Dim theActionHierarchy As ActionHierarchy = Nothing
      Dim theOriginAction As Entities.Action = Nothing
      Dim theTargetAction As Entities.Action = Nothing
      Dim theTargetActionId As String = String.Empty
      Dim theDropPosition As String = String.Empty

      theActionHierarchy = New ActionHierarchy(Me.RootActionList)
      theTargetActionId = pSender.Split(";"c).First
      theDropPosition = pSender.Split(";"c).Last
      theOriginAction = theActionHierarchy.GetAction(New Guid(pParameter))
      theActionHierarchy.GetParentList(theOriginAction) ' This list contains the origin action
      theTargetAction = theActionHierarchy.GetAction(New Guid(theTargetActionId))
      theActionHierarchy.GetParentList(theTargetAction) ' This list contains the target action
      ' Dropping an action on itself or on one of its own descendants is ignored, since moving a
      ' container inside itself would detach its subtree. For example, with C containing B,
      ' dropping C on B returns here.
      If theTargetAction Is theOriginAction OrElse theActionHierarchy.GetParents(theTargetAction).Contains(theOriginAction.Id) Then
        Return
      End If
      ' The origin is removed before the target's index is looked up. With [A, B, C] and A dropped
      ' before C, the list becomes [B, C], IndexOf(C) is 1 and the result is [B, A, C].
      theActionHierarchy.GetParentList(theOriginAction).Remove(theOriginAction)

      Select Case theDropPosition

        ' The insert index is that of the target, so the origin takes the target's place and the
        ' target shifts one step down.
        Case "normal"
          theActionHierarchy.GetParentList(theTargetAction).Insert(theActionHierarchy.GetParentList(theTargetAction).IndexOf(theTargetAction), theOriginAction)

        Case "end"
          ' Move the origin action to the new position
          DirectCast(theTargetAction, ContainerAction).Actions.Add(theOriginAction)

      End Select

      Me.ReloadActionItems()
    End Sub

    ''' <summary>
    ''' Moves the dragged action below the drop target. "normal" on a container header makes it the
    ''' container's first child, "normal" on any other row puts it right after that row, and "end"
    ''' (a footer) puts it right after the whole container in the container's own list.
    ''' </summary>
    Private Sub ActionHierarchyEditor_ActionDraggedAfter(pSender As String, pParameter As String)
      Dim theActionHierarchy As ActionHierarchy = Nothing
      Dim theOriginAction As Entities.Action = Nothing
      Dim theOriginParentList As EntityList(Of Entities.Action) = Nothing
      Dim theTargetAction As Entities.Action = Nothing
      Dim theTargetParentList As EntityList(Of Entities.Action) = Nothing
      Dim theTargetActionId As String = String.Empty
      Dim theDropPosition As String = String.Empty

      theActionHierarchy = New ActionHierarchy(Me.RootActionList)
      theTargetActionId = pSender.Split(";"c).First
      theDropPosition = pSender.Split(";"c).Last
      theOriginAction = theActionHierarchy.GetAction(New Guid(pParameter))
      theOriginParentList = theActionHierarchy.GetParentList(theOriginAction) ' This list contains the origin action
      theTargetAction = theActionHierarchy.GetAction(New Guid(theTargetActionId))
      theTargetParentList = theActionHierarchy.GetParentList(theTargetAction) ' This list contains the target action
      ' Same guard as for drops before: self-drops and drops into the origin's own subtree are
      ' ignored.
      If theTargetAction Is theOriginAction OrElse theActionHierarchy.GetParents(theTargetAction).Contains(theOriginAction.Id) Then
        Return
      End If
      ' IndexOf on the target's list is evaluated after this removal. With [A, B, C] and A dropped
      ' after B, the list becomes [B, C], IndexOf(B) is 0 and the insert at 1 gives [B, A, C].
      theActionHierarchy.GetParentList(theOriginAction).Remove(theOriginAction)

      Select Case theDropPosition

        Case "normal"

          If TypeOf theTargetAction Is ContainerAction Then
            ' Index 0 places the action right under the container's header row.
            DirectCast(theTargetAction, ContainerAction).Actions.Insert(0, theOriginAction)
          Else
            theTargetParentList.Insert(theTargetParentList.IndexOf(theTargetAction) + 1, theOriginAction)
          End If

        Case "end"
          ' Move the origin action to the new position
          theTargetParentList.Insert(theTargetParentList.IndexOf(theTargetAction) + 1, theOriginAction)

      End Select

      Me.ReloadActionItems()
    End Sub

    ''' <summary>
    '''  Method called when create button is clicked.
    ''' </summary>
    ''' <param name="pSender">Key value to identify the button behavior.</param>
    Private Sub CreateButton_Clicked(pSender As String)
      ' Nothing marks root-level creation for CreateActionWindow_Closed.
      Me.EventAction = Nothing
      Me.Page.DisplayWindow(BrowserSheet.CreateActionTypeBrowserWindow(Me.HierarchyType, AddressOf Me.ActionTypeBrowserWindow_Closed))
    End Sub

    ''' <summary>
    '''  Method called when action type browser window is closed.
    ''' </summary>
    ''' <param name="pResult">The result of closing action type browser window.</param>
    Private Sub ActionTypeBrowserWindow_Closed(pResult As Window.WindowResult)

      Dim hierarchy As ActionHierarchy = Nothing

      ' On cancel nothing is prepared and no entity window opens; pResult.Tag holds the chosen
      ' action type as a Type.
      If Not pResult.HasBeenCancelled Then
        hierarchy = New ActionHierarchy(Me.RootActionList)
        ' EventAction is Nothing for root creation, so the context then gets no container;
        ' otherwise it is the container clicked in CreateChildAction.
        If Me.HierarchyType = ActionHierarchyType.FullActionHierarchy Then
          hierarchy.InitializeExpressionFieldContext(DirectCast(Me.EventAction, ContainerAction),
                                                     Nothing)
        End If
        ' Records the hierarchy and intended parent for the entity window that opens next;
        ' CreateActionWindow_Closed removes this after a non-cancelled result.
        ManagementServiceContext.SetActionHierarchyProperties(hierarchy, Me.EventAction)

        ' StopTaskExecutionAction gets no entity window: a new instance is wrapped in a result and
        ' handed straight to CreateActionWindow_Closed. Its rows likewise show no Edit button.
        If CType(pResult.Tag, Type) = GetType(StopTaskExecutionAction) Then
          Me.CreateActionWindow_Closed(New Window.WindowResult(Nothing, New StopTaskExecutionAction, Nothing, False, False))
        Else
          Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(CType(pResult.Tag, Type), AddressOf Me.CreateActionWindow_Closed))
        End If

      End If

    End Sub

    ''' <summary>
    '''  Method called when window is closed.
    ''' </summary>
    ''' <param name="pResult">The result of closing eventsbrowser window.</param>
    Private Sub CreateActionWindow_Closed(pResult As QuabeTor.Server.Ui.Window.WindowResult)
      If Not pResult.HasBeenCancelled Then
        ' Nothing means the create button started the flow, so the action goes to the root;
        ' otherwise EventAction is the container chosen by CreateChildAction.
        If Me.EventAction Is Nothing Then
          Me.RootActionList.Add(DirectCast(pResult.Entity, Entities.Action))
        Else
          DirectCast(Me.EventAction, ContainerAction).Actions.Add(DirectCast(pResult.Entity, Entities.Action))
        End If
        Me.ReloadActionItems()
        ' Called only after a non-cancelled result, once the new action is in the list and the
        ' rows are rebuilt.
        ManagementServiceContext.RemoveActionHierarchyProperties()
      End If
    End Sub

    ''' <summary>
    '''  Method called when window is closed.
    ''' </summary>
    ''' <param name="pResult">The result of closing action that has been edited.</param>
    Private Sub EditActionWindow_Closed(pResult As QuabeTor.Server.Ui.Window.WindowResult)
      If Not pResult.HasBeenCancelled Then
        ' The entity was changed in place, so a reload is enough to show its new caption, symbol
        ' or colour.
        Me.ReloadActionItems()
      End If
    End Sub

#End Region

#End Region

#Region "Class ActionItem"

    ''' <summary>
    ''' One row of the editor. Its child components sit at fixed positions: 0 the symbol and caption
    ''' box, 1 a spacer, 2 edit, 3 clone, 4 delete and 5 create child. The subcontrol properties
    ''' read these by index, so the order in the constructor must not change.
    ''' </summary>
    Friend Class ActionItem
      Inherits Control

      ''' <summary>Type of an action item.</summary>
      Friend Enum ActionItemType As Byte
        ''' <summary>Normal symbol and caption, for a container footer are swapped.</summary>
        Normal = 0
        ''' <summary>Represents outer symbol of a container.</summary>
        ContainerHeader = 1
        ''' <summary>Represents inner symbol of a container.</summary>
        ContainerFooter = 2
      End Enum

#Region "Attributes"

      ''' <summary>Type of action item.</summary>
      Private _Type As ActionItemType = ActionItemType.Normal
      ''' <summary>The action represented by this action item.</summary>
      Private _Action As Entities.Action = Nothing

#End Region

#Region "Subcontrols"

      Private ReadOnly Property SymbolAndCaptionContainer As Container
        Get
          ' The symbol and caption box is child 0; inside it the symbol comes first and the
          ' caption last, as the next two properties expect.
          Return Me.ChildComponents.First.CastAs(Of Container)
        End Get
      End Property

      Private ReadOnly Property Symbol As Symbol
        Get
          Return Me.SymbolAndCaptionContainer.Components.First.CastAs(Of Symbol)
        End Get
      End Property

      Private ReadOnly Property CaptionLiteral As TextLiteral
        Get
          Return Me.SymbolAndCaptionContainer.Components.Last.CastAs(Of TextLiteral)
        End Get
      End Property

      Private ReadOnly Property EditButton As Button
        Get
          Return Me.ChildComponents(2).CastAs(Of Button)
        End Get
      End Property

      Private ReadOnly Property CloneButton As Button
        Get
          Return Me.ChildComponents(3).CastAs(Of Button)
        End Get
      End Property

      Private ReadOnly Property DeleteButton As Button
        Get
          Return Me.ChildComponents(4).CastAs(Of Button)
        End Get
      End Property

      Private ReadOnly Property CreateChildActionButton As Button
        Get
          Return Me.ChildComponents(5).CastAs(Of Button)
        End Get
      End Property

#End Region

#Region "Properties"

      ''' <summary>Gets the type of action item.</summary>
      Friend ReadOnly Property Type As ActionItemType
        Get
          Return Me._Type
        End Get
      End Property

      ''' <summary>Gets the action represented by this action item.</summary>
      Private ReadOnly Property Action As Entities.Action
        Get
          Return Me._Action
        End Get
      End Property

#End Region

#Region "Constructors"

      ''' <summary>Creates a new control using the specified type and action object.</summary>
      ''' <param name="pType">Type of the action item (normal, container header or container footer).</param>
      ''' <param name="pAction">Corresponding action object.</param>
      Friend Sub New(ByVal pType As ActionItemType, ByVal pAction As Entities.Action)
        ' This order sets the indexes that EditButton, CloneButton, DeleteButton and
        ' CreateChildActionButton read, and the box lays them out left to right.
        Me.ChildComponents.AddItems(New Container(ComponentLength.FromAutomatic, ComponentLength.FromAutomatic, ControlStackDirection.Horizontal, 5, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Center),
                                    New Block(ComponentLength.FromAbsolute(2), ComponentLength.FromAbsolute(5)),
                                    New Button(Symbol.Edit,
                                               "[@ManagementService.Ui.ActionHierarchyEditor.ActionItem.EditButton.Tooltip@]"),
                                    New Button(Symbol.Clone,
                                               "[@ManagementService.Ui.ActionHierarchyEditor.ActionItem.CloneButton.Tooltip@]"),
                                    New Button(Symbol.Delete,
                                               "[@ManagementService.Ui.ActionHierarchyEditor.ActionItem.DeleteButton.Tooltip@]"),
                                    New Button(Symbol.Create,
                                               "[@ManagementService.Ui.ActionHierarchyEditor.ActionItem.CreateChildActionButton.Tooltip@]"))
        With Me.SymbolAndCaptionContainer
          .CustomCssClassName = "ManagementService_ActionHierarchyEditor_ActionItem_DraggableContainer"
          ' Footers show the container's closing symbol, while other rows show the normal one; the
          ' symbol goes in before the TextLiteral so that First and Last find them.
          .Components.AddItems(If(pType = ActionItemType.ContainerFooter, ActionModel.GetClosingSymbol(pAction), ActionModel.GetSymbol(pAction)),
                               New TextLiteral(False))
          ' Only non-footer rows get the draggable attributes, so footers cannot be dragged; the
          ' row-level handlers below still make every row, footers included, a drop target.
          If Not (pType = ActionItemType.ContainerFooter) Then
            .CustomHtmlAttributes.AddItems(New HtmlAttribute("draggable", "true"),
                                           New HtmlAttribute("ondragstart", "ManagementService_ActionHierarchyEditor_Function_DragDrop_Drag(event)"),
                                           New HtmlAttribute("ondragend", "ManagementService_ActionHierarchyEditor_Function_DragDrop_DragEnd(event)"))
          End If
          Me.CustomHtmlAttributes.AddItems(New HtmlAttribute("ondragover", "ManagementService_ActionHierarchyEditor_Function_DragDrop_DragOver(event)"),
                                           New HtmlAttribute("ondragenter", "ManagementService_ActionHierarchyEditor_Function_DragDrop_DragOver(event)"),
                                           New HtmlAttribute("ondragleave", "ManagementService_ActionHierarchyEditor_Function_DragDrop_DragLeave(event)"),
                                           New HtmlAttribute("ondrop", "ManagementService_ActionHierarchyEditor_Function_DragDrop_Drop(event)"))
        End With

        ' A fixed 18-pixel symbol width keeps captions of the same depth lined up, whatever the
        ' symbol.
        Me.Symbol.Width = CssStyleWidthProperty.FromPixels(18)

        Select Case pType
          Case ActionItemType.Normal, ActionItemType.ContainerHeader
            If pAction.HasCustomCaption Then
              ' Custom captions are bolded unless they already contain "<b>" in any case: "Send
              ' mail" becomes "<b>Send mail</b>", while "<B>Send</B> mail" is kept as it is.
              Me.CaptionLiteral.Value = If(pAction.CustomCaption.ToLower.Contains("<b>"), pAction.CustomCaption, "<b>" & pAction.CustomCaption & "</b>")
            Else
              Me.CaptionLiteral.Value = pAction.GetFormattedActionCaption.GetLocalizedText
            End If
          Case ActionItemType.ContainerFooter
            ' The footer caption comes from the container's closing caption and ignores any custom
            ' caption.
            Me.CaptionLiteral.Value = pAction.CastAs(Of ContainerAction).GetFormattedActionClosingCaption.GetLocalizedText
        End Select

        Me.CreateChildActionButton.CustomCssStyleProperties.Add(CssStyleMarginLeftProperty.FromPixels(2))

        ' Footer rows hide all four buttons and get no keys, so they can only serve as drop
        ' targets.
        If pType = ActionItemType.ContainerFooter Then
          Me.EditButton.Visible = False
          Me.CloneButton.Visible = False
          Me.DeleteButton.Visible = False
          Me.CreateChildActionButton.Visible = False
        Else
          ' These keys reach ActionHierarchyEditor_ActionButtonClicked as pSender and must match
          ' its Select Case labels.
          Me.EditButton.Key = "Edit"
          Me.CloneButton.Key = "Clone"
          Me.DeleteButton.Key = "Delete"
          Me.CreateChildActionButton.Key = "CreateChildAction"
        End If

        ' Only containers can have children, and this also keeps CreateChildAction's later cast to
        ' ContainerAction from failing.
        If Not TypeOf pAction Is ContainerAction Then
          Me.CreateChildActionButton.Visible = False
        End If

        ' StopTaskExecutionAction is created without an entity window, and likewise offers no
        ' edit.
        If TypeOf pAction Is StopTaskExecutionAction Then
          Me.EditButton.Visible = False
        End If

        Me._Type = pType
        Me._Action = pAction

        AddHandler Me.EditButton.Clicked, AddressOf Me.Button_Clicked
        AddHandler Me.CloneButton.Clicked, AddressOf Me.Button_Clicked
        AddHandler Me.DeleteButton.Clicked, AddressOf Me.Button_Clicked
        AddHandler Me.CreateChildActionButton.Clicked, AddressOf Me.Button_Clicked
      End Sub

#End Region

#Region "Methods"

#Region "Overridden"

      Protected Overrides Function GetBoxCssClassName() As String
        Return "ManagementService_ActionHierarchyEditor_ActionItem"
      End Function

      Protected Overrides Function GetBoxCustomHtmlAttributes() As IEnumerable(Of HtmlAttribute)
        Dim attributes As New List(Of HtmlAttribute)
        attributes.AddRange(MyBase.GetBoxCustomHtmlAttributes)
        ' The action id and item type ("end" for footers, "normal" otherwise) match the
        ' "targetId;position" form that the drop handlers split pSender into.
        attributes.Add(New HtmlAttribute("data-actionhierarchyeditor_actionid", Me.Action.Id.ToString))
        attributes.Add(New HtmlAttribute("data-actionhierarchyeditor_itemtype", If(Me.Type = ActionItemType.ContainerFooter, "end", "normal")))

        Return attributes
      End Function

      Friend Overrides Function GetBoxWidth() As ComponentLength
        Return ComponentLength.FromAutomatic
      End Function

      Friend Overrides Function GetBoxHeight() As ComponentLength
        Return ComponentLength.FromAutomatic
      End Function

      Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
        Return ControlStackDirection.Horizontal
      End Function

      Protected Overrides Function GetBoxStackSpacing() As Double
        Return 5
      End Function

      Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
        Return ControlHorizontalAlignment.Left
      End Function

      Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
        Return ControlVerticalAlignment.Center
      End Function

      Protected Overrides Function GetBoxCustomCssStyleProperties() As CssStylePropertyCollection
        Dim cssProperties As New CssStylePropertyCollection(MyBase.GetBoxCustomCssStyleProperties)
        Dim parentsCount As Integer = Integer.MinValue
        Dim hierarchy As ActionHierarchy = Nothing

        ' Indentation is worked out at render time by counting the action's ancestors in the
        ' parent editor's list, so the row must sit inside an ActionHierarchyEditor. An action
        ' inside two nested containers has 2 parents and gets a 46-pixel left margin; a
        ' container's header and footer share its depth, and its children sit one level deeper.
        hierarchy = New ActionHierarchy(Me.GetParent(Of ActionHierarchyEditor).RootActionList)
        parentsCount = hierarchy.GetParents(Me.Action).Count

        If parentsCount > 0 Then
          cssProperties.Add(CssStyleMarginLeftProperty.FromPixels(CInt(parentsCount * 23.0)))
        End If

        ' Applied to the whole row, so the caption shows in the action's custom colour.
        If Me.Action.HasCustomColor Then
          cssProperties.Add(CssStyleColorProperty.FromColor(Me.Action.CustomColor))
        End If

        Return cssProperties
      End Function

      Private Sub Button_Clicked(pSender As String)
        ' Calls the editor's private handler directly, which the nested class may do, passing the
        ' button key and this row's action id in the same form that the editor's click event
        ' carries.
        Me.GetParent(Of ActionHierarchyEditor).ActionHierarchyEditor_ActionButtonClicked(pSender, Me.Action.Id.ToString)
      End Sub

#End Region

#End Region

    End Class

#End Region

  End Class

End Namespace
