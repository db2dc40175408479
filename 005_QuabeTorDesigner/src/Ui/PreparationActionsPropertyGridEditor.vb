' Edits an ordered, nestable list of preparation actions inside a property grid, showing it as a
' flat indented list with a column of buttons on the right. Setting Value rebuilds the list
' through ReloadData. ReloadData walks the action tree depth first and emits one row per action,
' plus a closing row after the children of each container. The create, edit, delete and move
' handlers change the Value collections in place, then rebuild the list and raise
' RaiseValueCommitted so the grid learns of the change. Tree lookups such as GetActionCollection
' and GetActionContainer search the whole tree on each call, so no parent links are stored.
Imports Alsing.Windows.Forms
Imports Alsing.Windows.Forms.SyntaxBox
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui

    Friend Class PreparationActionsPropertyGridEditor
        Inherits PropertyGridEditor


#Region "Interop properties"

        ''' <summary>
        ''' Root of the action tree being edited. Top-level actions live here, and nested ones live
        ''' inside the Actions collections of container actions. It stays Nothing until a caller
        ''' assigns Value, and every helper that walks the tree reads it.
        ''' </summary>
        Private m_Value As InteropStructureCollection(Of ActionStructure) = Nothing
        Friend Property Value() As InteropStructureCollection(Of ActionStructure)
            Get
                Return Me.m_Value
            End Get
            Set(ByVal value As InteropStructureCollection(Of ActionStructure))
                Me.m_Value = value
                ' Rebuilding right away keeps the list in step with the new collection. If value
                ' is Nothing, ReloadData exits and the list keeps its old rows.
                Me.ReloadData()
            End Set
        End Property

#End Region

#Region "Constructors"

        Public Sub New()

            ' Creates the designer-defined list, buttons and context menu that the rest of the
            ' class works with.
            Me.InitializeComponent()

        End Sub

#End Region

#Region "Overridden methods"

        Friend Overrides Sub Initialize(ByVal pGrid As PropertyGrid)

            ' Base initialization runs first, with the grid passed on, before this editor sets up
            ' its own menu.
            MyBase.Initialize(pGrid)

            ' The context menu holds one entry per creatable action type. Each entry gets a
            ' 9-point regular UI font and a caption looked up from its localization key.
            Me.ContextMnu.Font = FontManager.GetNormalUiFont(9, FontStyle.Regular)
            Me.ContextMnu_ActivateDatasourceBookmarkItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.ActivateDatasourceBookmark@]...")
            Me.ContextMnu_FilterDatasourceFieldItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.FilterDatasourceField@]...")
            Me.ContextMnu_FilterDynamicDatasourceFieldsItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.FilterDynamicDatasourceFields@]...")
            Me.ContextMnu_RemoveDatasourceFieldFilterItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.RemoveDatasourceFieldFilter@]...")
            Me.ContextMnu_RemoveAllDatasourceFieldFiltersItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.RemoveAllDatasourceFieldFilters@]...")
            Me.ContextMnu_SetDatasourceVariableItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.SetDatasourceVariable@]...")
            Me.ContextMnu_ReloadDatasourceItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.ReloadDatasource@]...")
            Me.ContextMnu_ClickDatasourceButtonItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.ClickDatasourceButton@]...")
            Me.ContextMnu_SortDatasourceObjectItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.SortDatasourceObject@]...")
            Me.ContextMnu_InitializeDatasourceObjectItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.InitializeDatasourceObject@]...")
            Me.ContextMnu_RemoveDatasourceFieldFilterRestrictionsItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.RemoveDatasourceFieldFilterRestrictions@]...")
            Me.ContextMnu_ActivateDatasourceThemeItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.ActivateDatasourceTheme@]...")
            Me.ContextMnu_ExecuteCodeItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.ExecuteCode@]...")
            Me.ContextMnu_SetLocalVariableItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.SetLocalVariable@]...")
            Me.ContextMnu_ActivateCultureItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.ActivateCulture@]...")
            Me.ContextMnu_GroupItm.Text = RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ContextCmn.Group@]...")

        End Sub

        Friend Overrides Function CalculateLayout(ByVal pCurrentY As Integer, ByVal pWidth As Integer) As Integer

            ' Reserves a fixed height of 169 units, scaled for the current DPI, at the full width
            ' passed in, starting at pCurrentY.
            Me.CalculatedVisibility = Me.Visible
            Me.CalculatedWidth = pWidth
            Me.CalculatedHeight = Me.DpiContext.Scale(169)
            Me.CalculatedX = 0
            Me.CalculatedY = pCurrentY

            ' Returns the Y where the next editor starts. It is unchanged when this editor is
            ' effectively hidden, so hidden editors take no space. For example, pCurrentY 40 at
            ' 100% scaling gives 209 when visible.
            If (Me.CalculatedEffectiveVisibility = False) Then
                Return pCurrentY
            Else
                Return pCurrentY + Me.CalculatedHeight
            End If

        End Function

        Friend Overrides Sub ApplyLayout()

            MyBase.ApplyLayout()

            With Me.LeftBorderPnl
                .Left = Me.DpiContext.Scale(7)
                .Top = 0
                .Width = 1
                .Height = Me.ClientRectangle.Height - 1
            End With

            ' A one-pixel line along the bottom edge. At 100% scaling in a 169-pixel-high control
            ' it sits at Y 168.
            With Me.BottomBorderPnl
                .Left = 0
                .Top = Me.ClientRectangle.Height - Me.DpiContext.Scale(1)
                .Height = 1
                .Width = Me.ClientRectangle.Width
            End With

            ' The list fills the space between the left line and the 24-unit button column, and
            ' stops above the bottom line. For a 300-pixel-wide control at 100% scaling it is 300
            ' - 24 - 7 = 269 wide, spanning X 7 to 276.
            With Me.ActionsLst
                .Left = Me.LeftBorderPnl.Left
                .Top = 0
                .Width = Me.ClientRectangle.Width - Me.DpiContext.Scale(24) - .Left
                .Height = Me.ClientRectangle.Height - Me.BottomBorderPnl.Height
            End With

            ' CreateActionBtn anchors the column as a 24-unit square at the top right. Every other
            ' button copies its size and Left, so changing it moves the whole column.
            With Me.CreateActionBtn
                .Width = Me.DpiContext.Scale(24)
                .Height = Me.DpiContext.Scale(24)
                .Top = 0
                .Left = Me.ClientRectangle.Width - .Width
                .Image = Me.DpiContext.Scale(My.Resources.Image_NewDropDown_016)
            End With
            ' Each following button is placed at the Bottom of the one before it, so the order of
            ' these blocks is the vertical order. Seven 24-pixel buttons at 100% scaling end at Y
            ' 168, inside the 169-pixel height.
            With Me.EditActionBtn
                .Width = Me.CreateActionBtn.Width
                .Height = Me.CreateActionBtn.Height
                .Top = Me.CreateActionBtn.Bottom
                .Left = Me.CreateActionBtn.Left
                .Image = Me.DpiContext.Scale(My.Resources.Image_Edit_016)
            End With
            With Me.DeleteActionBtn
                .Width = Me.CreateActionBtn.Width
                .Height = Me.CreateActionBtn.Height
                .Left = Me.CreateActionBtn.Left
                .Top = Me.EditActionBtn.Bottom
                .Image = Me.DpiContext.Scale(My.Resources.Image_Delete_016)
            End With
            With Me.MoveActionCompletelyUpBtn
                .Width = Me.CreateActionBtn.Width
                .Height = Me.CreateActionBtn.Height
                .Left = Me.CreateActionBtn.Left
                .Top = Me.DeleteActionBtn.Bottom
                .Image = Me.DpiContext.Scale(My.Resources.Image_CompletelyUp_016)
            End With
            With Me.MoveActionUpBtn
                .Width = Me.CreateActionBtn.Width
                .Height = Me.CreateActionBtn.Height
                .Left = Me.CreateActionBtn.Left
                .Top = Me.MoveActionCompletelyUpBtn.Bottom
                .Image = Me.DpiContext.Scale(My.Resources.Image_Up_016)
            End With
            With Me.MoveActionDownBtn
                .Width = Me.CreateActionBtn.Width
                .Height = Me.CreateActionBtn.Height
                .Left = Me.CreateActionBtn.Left
                .Top = Me.MoveActionUpBtn.Bottom
                .Image = Me.DpiContext.Scale(My.Resources.Image_Down_016)
            End With
            With Me.MoveActionCompletelyDownBtn
                .Width = Me.CreateActionBtn.Width
                .Height = Me.CreateActionBtn.Height
                .Left = Me.CreateActionBtn.Left
                .Top = Me.MoveActionDownBtn.Bottom
                .Image = Me.DpiContext.Scale(My.Resources.Image_CompletelyDown_016)
            End With

        End Sub

#End Region

#Region "Private methods"

        Friend Sub ReloadData()

            ' The selection is remembered by action Id rather than by row, because all rows are
            ' discarded and rebuilt. An action whose Id is Guid.Empty is therefore not reselected.
            Dim SelectedId As Guid = Guid.Empty
            Dim Item As ListItem

            ' With no collection assigned there is nothing to show, and the current rows are left
            ' untouched.
            If Me.Value Is Nothing Then Exit Sub

            ' For a closing row the Tag is the container action, so the container's Id is
            ' remembered.
            If (Me.ActionsLst.SelectedItem Is Nothing = False) Then
                SelectedId = CType(Me.ActionsLst.SelectedItem.Tag, ActionStructure).Id
            End If

            ' The clear and refill run inside the list's update context, which is disposed at End
            ' Using.
            Using (Me.ActionsLst.CreateUpdateContext())
                With Me.ActionsLst.Items
                    .Clear()
                    For Each Item In Me.GetActionItems()
                        .Add(Item)
                    Next
                End With
            End Using

            'Reselect the element that has been selected before reloading data.
            If (SelectedId <> Guid.Empty) Then
                ' The first row whose action has the remembered Id wins. For a container this is
                ' its opening row, which comes before the closing row with the same Tag. If the
                ' action is gone, no row matches and nothing is selected.
                For Each Item In Me.ActionsLst.Items
                    If (CType(Item.Tag, ActionStructure).Id = SelectedId) Then
                        Me.ActionsLst.SelectedItem = Item
                        Exit For
                    End If
                Next
            End If

        End Sub

        Private Function GetActionItems() As IEnumerable(Of ListItem)

            ' Builds rows for each top-level action in order, and CollectActionItems recurses into
            ' containers, giving a depth-first flattening of the tree. For [A, G{B}] with G a
            ' container, the rows are A (indent 0), G (0), B (1), G closing (0).
            Dim Result As New List(Of ListItem)

            For Each item In Me.Value
                Me.CollectActionItems(item, 0, Result)
            Next

            Return Result

        End Function

        Private Sub CollectActionItems(ByVal pAction As ActionStructure, ByVal pIndent As Integer, ByVal pResults As List(Of ListItem))

            Dim LstItem As ListItem = Nothing

            'Main item
            LstItem = New ListItem

            ' The image and caption lookups throw for action types they do not handle. A new
            ' action type therefore needs a case in GetActionImage and GetActionCaption before it
            ' can be listed.
            LstItem.Image = Me.GetActionImage(pAction)
            LstItem.Text = Me.GetActionCaption(pAction)
            LstItem.Indent = pIndent
            ' The Tag carries the action itself, and every handler reads the selected action from
            ' here.
            LstItem.Tag = pAction

            pResults.Add(LstItem)

            'Child actions if action is a container action
            If (TypeOf pAction Is ContainerActionStructure) Then
                ' Children are one indent level deeper than their container and appear between its
                ' opening and closing rows.
                For Each child In pAction.CastAs(Of ContainerActionStructure).Actions
                    Me.CollectActionItems(child, pIndent + 1, pResults)
                Next
            End If

            'Closing item (for container actions)
            If (TypeOf pAction Is ContainerActionStructure) Then
                ' The closing row shares the container's Tag and indent, so selecting it acts on
                ' the container. Only GroupActionStructure has a closing image and caption, so any
                ' other container type throws here.
                LstItem = New ListItem
                LstItem.Image = Me.GetActionClosingImage(pAction)
                LstItem.Text = Me.GetActionClosingCaption(pAction)
                LstItem.Tag = pAction
                LstItem.Indent = pIndent


                pResults.Add(LstItem)
            End If

        End Sub

        Private Function GetActionImage(ByVal pAction As ActionStructure) As Image

            ' Select Case compares the exact runtime type with each listed type, so a subclass of
            ' a listed type falls through to Case Else and throws. Related types share one icon;
            ' for example, all filter-related actions get the filter image.
            Select Case pAction.GetType
                Case GetType(ActivateDatasourceBookmarkActionStructure), GetType(FilterDatasourceFieldActionStructure), GetType(FilterDynamicDatasourceFieldsActionStructure), GetType(RemoveDatasourceFieldFilterActionStructure), GetType(RemoveAllDatasourceFieldFiltersActionStructure)

                    Return My.Resources.Image_Filter_016

                Case GetType(ReloadDatasourceActionStructure), GetType(ClickDatasourceButtonActionStructure), GetType(InitializeDatasourceObjectActionStructure), GetType(RemoveDatasourceFieldFilterRestrictionsActionStructure)

                    Return My.Resources.Image_Datasource_016

                Case GetType(SetDatasourceVariableActionStructure)

                    Return My.Resources.Image_Variable_016

                Case GetType(SetLocalVariableActionStructure)

                    Return My.Resources.Image_Variable_016

                Case GetType(SortDatasourceObjectActionStructure)

                    Return My.Resources.Image_Sort_016

                Case GetType(ActivateDatasourceThemeActionStructure)

                    Return My.Resources.Image_Style_016

                Case GetType(GroupActionStructure)

                    Return My.Resources.Image_GroupStart_016

                Case GetType(ExecuteCodeActionStructure)

                    Return My.Resources.Image_Code_016

                Case GetType(ActivateCultureActionStructure)

                    Return My.Resources.Image_Culture_016

                Case Else
                    Throw New Exception("Action type '" + pAction.GetType.Name + "' does not have an associated image.")
            End Select

        End Function

        Private Function GetActionClosingImage(ByVal pAction As ActionStructure) As Image

            ' Only groups have a closing image, and it pairs with the group-start image from
            ' GetActionImage.
            If (pAction.GetType Is GetType(GroupActionStructure)) Then
                Return My.Resources.Image_GroupEnd_016
            Else
                Throw New Exception("Action type '" + pAction.GetType.Name + "' does not have an associated closing image.")
            End If

        End Function

        Private Function GetActionCaption(ByVal pAction As ActionStructure) As String

            Dim Datasource As DatasourceStructure = Nothing

            ' The DataContext lock is held while datasource ids are resolved to names. Returning
            ' from inside the Using still disposes it, so the lock never outlives the call.
            Using (DataContext.CreateLock)

                Select Case pAction.GetType()
                    Case GetType(ActivateDatasourceBookmarkActionStructure)
                        ' Most captions show a datasource name. When GetDatasource finds no
                        ' datasource for the id, an empty name is passed instead and the caption
                        ' is still built.
                        Datasource = DataContext.GetDatasource(pAction.CastAs(Of ActivateDatasourceBookmarkActionStructure).Datasource.Id)
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.ActivateDatasourceBookmarkAction@]", If(Datasource Is Nothing, String.Empty, Datasource.Name))
                    Case GetType(ClickDatasourceButtonActionStructure)
                        Dim tAction As ClickDatasourceButtonActionStructure = pAction.CastAs(Of ClickDatasourceButtonActionStructure)
                        Datasource = DataContext.GetDatasource(tAction.Button.DatasourceId)
                        ' Button captions pass the object id first and the datasource name second,
                        ' the argument order their localization key receives.
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.ClickDatasourceButtonAction@]", tAction.Button.ObjectId, If(Datasource Is Nothing, String.Empty, Datasource.Name))
                    Case GetType(ExecuteCodeActionStructure)
                        pAction.CastAs(Of ExecuteCodeActionStructure)()
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.ExecuteCodeAction@]")
                    Case GetType(FilterDatasourceFieldActionStructure)
                        Dim tAction As FilterDatasourceFieldActionStructure = pAction.CastAs(Of FilterDatasourceFieldActionStructure)
                        Datasource = DataContext.GetDatasource(tAction.DatasourceField.DatasourceId)
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.FilterDatasourceFieldAction@]", tAction.DatasourceField.FieldName, If(Datasource Is Nothing, String.Empty, Datasource.Name))
                    Case GetType(FilterDynamicDatasourceFieldsActionStructure)
                        Dim tAction As FilterDynamicDatasourceFieldsActionStructure = pAction.CastAs(Of FilterDynamicDatasourceFieldsActionStructure)
                        ' This type carries its target datasource directly, so no lookup through
                        ' DataContext is made. A Nothing target gives an empty name.
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.FilterDynamicDatasourceFieldsAction@]", If(tAction.TargetDatasource Is Nothing, String.Empty, tAction.TargetDatasource.Name))
                    Case GetType(InitializeDatasourceObjectActionStructure)
                        Dim tAction As InitializeDatasourceObjectActionStructure = pAction.CastAs(Of InitializeDatasourceObjectActionStructure)
                        Datasource = DataContext.GetDatasource(tAction.DatasourceObject.DatasourceId)
                        ' Initialize and sort captions follow the same pattern as button captions:
                        ' object id first, then the looked-up datasource name.
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.InitializeDatasourceObjectAction@]", tAction.DatasourceObject.ObjectId, If(Datasource Is Nothing, String.Empty, Datasource.Name))
                    Case GetType(RemoveAllDatasourceFieldFiltersActionStructure)
                        Datasource = DataContext.GetDatasource(pAction.CastAs(Of RemoveAllDatasourceFieldFiltersActionStructure).Datasource.Id)
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.RemoveAllDatasourceFieldFiltersAction@]", If(Datasource Is Nothing, String.Empty, Datasource.Name))
                    Case GetType(RemoveDatasourceFieldFilterActionStructure)
                        Dim tAction As RemoveDatasourceFieldFilterActionStructure = pAction.CastAs(Of RemoveDatasourceFieldFilterActionStructure)
                        Datasource = DataContext.GetDatasource(tAction.DatasourceField.DatasourceId)
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.RemoveDatasourceFieldFilterAction@]", tAction.DatasourceField.FieldName, If(Datasource Is Nothing, String.Empty, Datasource.Name))
                    Case GetType(RemoveDatasourceFieldFilterRestrictionsActionStructure)
                        Dim tAction As RemoveDatasourceFieldFilterRestrictionsActionStructure = pAction.CastAs(Of RemoveDatasourceFieldFilterRestrictionsActionStructure)
                        Datasource = DataContext.GetDatasource(tAction.DatasourceField.DatasourceId)
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.RemoveDatasourceFieldFilterRestrictionsAction@]", tAction.DatasourceField.FieldName, If(Datasource Is Nothing, String.Empty, Datasource.Name))
                    Case GetType(SetDatasourceVariableActionStructure)
                        Dim tAction As SetDatasourceVariableActionStructure = pAction.CastAs(Of SetDatasourceVariableActionStructure)
                        Datasource = DataContext.GetDatasource(tAction.DatasourceVariable.DatasourceId)
                        ' Field and variable captions pass the field or variable name, then the
                        ' datasource name found from the reference's DatasourceId.
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.SetDatasourceVariableAction@]", tAction.DatasourceVariable.VariableName, If(Datasource Is Nothing, String.Empty, Datasource.Name))
                    Case GetType(SetLocalVariableActionStructure)
                        Dim tAction As SetLocalVariableActionStructure = pAction.CastAs(Of SetLocalVariableActionStructure)
                        ' Local variables and groups are captioned by their own Name, with no
                        ' datasource involved.
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.SetLocalVariableAction@]", tAction.Name)
                    Case GetType(SortDatasourceObjectActionStructure)
                        Dim tAction As SortDatasourceObjectActionStructure = pAction.CastAs(Of SortDatasourceObjectActionStructure)
                        Datasource = DataContext.GetDatasource(tAction.DatasourceObject.DatasourceId)
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.SortDatasourceObjectAction@]", tAction.DatasourceObject.ObjectId, If(Datasource Is Nothing, String.Empty, Datasource.Name))
                    Case GetType(ReloadDatasourceActionStructure)
                        Datasource = DataContext.GetDatasource(pAction.CastAs(Of ReloadDatasourceActionStructure).Datasource.Id)
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.ReloadDatasourceAction@]", If(Datasource Is Nothing, String.Empty, Datasource.Name))
                    Case GetType(ActivateDatasourceThemeActionStructure)
                        Datasource = DataContext.GetDatasource(pAction.CastAs(Of ActivateDatasourceThemeActionStructure).Datasource.Id)
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.ActivateDatasourceThemeAction@]", If(Datasource Is Nothing, String.Empty, Datasource.Name))
                    Case GetType(ActivateCultureActionStructure)
                        pAction.CastAs(Of ActivateCultureActionStructure)()
                        ' Execute-code and culture actions use a fixed caption with no arguments.
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.ActivateCultureAction@]")
                    Case GetType(GroupActionStructure)
                        Dim tAction As GroupActionStructure = pAction.CastAs(Of GroupActionStructure)
                        Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.GroupAction@]", tAction.Name)
                    Case Else
                        ' Unhandled action types raise an exception naming the type, so every type
                        ' that can appear in the tree needs a case here.
                        Throw New Exception("Action type '" + pAction.GetType.Name + " ' does not have an associated caption.")
                End Select

            End Using

        End Function

        Private Function GetActionClosingCaption(ByVal pAction As ActionStructure) As String

            Using (DataContext.CreateLock)

                ' Only groups produce a closing caption, built from the group's Name under the
                ' same DataContext lock as the opening caption.
                If (pAction.GetType Is GetType(GroupActionStructure)) Then
                    Dim datasource = pAction.CastAs(Of GroupActionStructure)
                    Return RuntimeContext.Localize("[@Designer.Ui.PreparationActionsPropertyGridEditor.ActionCaption.GroupAction.Closing@]", datasource.Name)
                Else
                    Throw New Exception("Action type '" + pAction.GetType.Name + " ' does not have an associated closing caption.")
                End If

            End Using

        End Function

        Private Function GetAllActions() As IEnumerable(Of ActionStructure)

            ' Flattens the tree depth first, with each container before its children. This matches
            ' the row order of the list without the closing rows, which lets the selection handler
            ' find the first and last actions.
            Dim Result As New List(Of ActionStructure)

            For Each item In Me.Value
                Me.CollectActions(item, Result)
            Next

            Return Result

        End Function

        Private Sub CollectActions(ByVal pAction As ActionStructure, ByVal pActions As List(Of ActionStructure))

            ' Adding before recursing gives pre-order, so a container precedes everything it
            ' holds.
            pActions.Add(pAction)

            If (TypeOf pAction Is ContainerActionStructure) Then
                For Each child In pAction.CastAs(Of ContainerActionStructure).Actions
                    Me.CollectActions(child, pActions)
                Next
            End If

        End Sub

        Private Function GetActionContainer(ByVal pAction As ActionStructure) As ContainerActionStructure

            ' Top-level actions have no container, so Nothing is returned for them at once.
            If (Me.Value.Contains(pAction)) Then Return Nothing

            ' Otherwise the first container in the tree whose Actions collection contains pAction
            ' is returned. Nothing means no container holds it.
            For Each act In Me.GetAllActions()
                If (TypeOf act Is ContainerActionStructure) Then
                    If (act.CastAs(Of ContainerActionStructure).Actions.Contains(pAction)) Then
                        Return act
                    End If
                End If
            Next

            Return Nothing

        End Function

        Private Function GetActionCollection(ByVal pAction As ActionStructure) As InteropStructureCollection(Of ActionStructure)

            Dim Container As ContainerActionStructure

            ' Returns the collection that holds pAction: Value for a top-level action, otherwise
            ' the Actions of the first container whose collection contains it. It returns Nothing
            ' when no collection in the tree holds it.
            If (Me.Value.Contains(pAction)) Then Return Me.Value

            For Each act In Me.GetAllActions()
                If (TypeOf act Is ContainerActionStructure) Then
                    Container = act.CastAs(Of ContainerActionStructure)
                    If (Container.Actions.Contains(pAction)) Then
                        Return Container.Actions
                    End If
                    Container = Nothing
                End If
            Next

            Return Nothing

        End Function

        Private Sub MoveActionUp(ByVal pAction As ActionStructure)

            Dim Container As ContainerActionStructure = Nothing
            Dim ParentActionCollection As InteropStructureCollection(Of ActionStructure) = Nothing
            Dim ActionCollection As InteropStructureCollection(Of ActionStructure) = Nothing
            Dim ActionIndex As Integer = Integer.MinValue
            Dim PreviousAction As ActionStructure = Nothing

            ' Moving up normally stays within the action's own collection. An action at the start
            ' of a container steps out of it, and one just below a container steps into it.
            ActionCollection = Me.GetActionCollection(pAction)

            ' At the top of the root list there is nowhere to go. The selection handler also
            ' disables the button for the first action of the whole tree.
            If (pAction Is ActionCollection.First) Then
                If (ActionCollection Is Me.Value) Then
                    Return  'Cannot be moved further
                Else
                    'Action is first within a container; un-nest it.
                    Container = Me.GetActionContainer(pAction)
                    ' The action leaves its container and is placed just before it in the parent
                    ' collection. For example, [A, G{B, C}] with B moved up becomes [A, B, G{C}].
                    ParentActionCollection = Me.GetActionCollection(Container)

                    ActionIndex = ParentActionCollection.IndexOf(Container)

                    ' The container's index is read before the removal. Removing pAction from the
                    ' container's own collection does not shift the parent collection, so the
                    ' index stays valid.
                    ActionCollection.Remove(pAction)
                    ParentActionCollection.Insert(ActionIndex, pAction)
                End If
            Else
                'Determine index of action to swap with
                ActionIndex = ActionCollection.IndexOf(pAction)
                ' ActionIndex is at least 1 here, because pAction is not the first item of its
                ' collection.
                PreviousAction = ActionCollection(ActionIndex - 1)

                'Move current action up by one
                ActionCollection.Remove(pAction)
                ' If the previous item is a container, the action enters it at the end instead of
                ' swapping: [A, G{B}, D] with D moved up becomes [A, G{B, D}]. Otherwise,
                ' inserting at ActionIndex - 1 after the removal swaps the two: [A, B, C] with C
                ' moved up becomes [A, C, B].
                If (TypeOf PreviousAction Is ContainerActionStructure) Then
                    PreviousAction.CastAs(Of ContainerActionStructure).Actions.Add(pAction)
                Else
                    ActionCollection.Insert(ActionIndex - 1, pAction)
                End If

            End If

            ' The button handler rebuilds the list after this notification.
            Me.RaiseValueCommitted()

        End Sub

        Private Sub MoveActionCompletelyUp(ByVal pAction As ActionStructure)

            Dim ActionCollection As InteropStructureCollection(Of ActionStructure)

            ' Takes the action out of whichever collection holds it, however deeply nested, and
            ' makes it the first top-level action. This is done even if it is already first.
            ActionCollection = Me.GetActionCollection(pAction)
            ActionCollection.Remove(pAction)
            Me.Value.Insert(0, pAction)

            Me.RaiseValueCommitted()

        End Sub

        Private Sub MoveActionDown(ByVal pAction As ActionStructure)

            Dim Container As ContainerActionStructure = Nothing
            Dim ParentActionCollection As InteropStructureCollection(Of ActionStructure) = Nothing
            Dim ActionCollection As InteropStructureCollection(Of ActionStructure) = Nothing
            Dim ActionIndex As Integer = Integer.MinValue
            Dim NextAction As ActionStructure = Nothing

            ' Mirrors MoveActionUp. An action at the end of a container steps out of it, one just
            ' above a container enters it at the start, and anything else swaps with the next
            ' item.
            ActionCollection = Me.GetActionCollection(pAction)

            ' The Down button stays enabled for the last action inside a container, and this
            ' branch is how such an action leaves the container.
            If (pAction Is ActionCollection.Last) Then
                If (ActionCollection Is Me.Value) Then
                    Return  'Cannot be moved further
                Else
                    'Action is last within a container; un-nest it.
                    Container = Me.GetActionContainer(pAction)
                    ' The action is placed right after its container in the parent collection. For
                    ' example, [G{A, B}, D] with B moved down becomes [G{A}, B, D].
                    ParentActionCollection = Me.GetActionCollection(Container)

                    ActionIndex = ParentActionCollection.IndexOf(Container)

                    ActionCollection.Remove(pAction)
                    ParentActionCollection.Insert(ActionIndex + 1, pAction)
                End If
            Else
                'Determine index of action to swap with
                ActionIndex = ActionCollection.IndexOf(pAction)
                ' ActionIndex + 1 is in range because pAction is not the last item of its
                ' collection.
                NextAction = ActionCollection(ActionIndex + 1)

                'Move current action down by one
                ActionCollection.Remove(pAction)
                ' A following container receives the action as its first child: [A, G{B}] with A
                ' moved down becomes [G{A, B}]. Otherwise, after the removal the old next item
                ' sits at ActionIndex, so inserting at ActionIndex + 1 places the action after it:
                ' [A, B, C] with A moved down becomes [B, A, C].
                If (TypeOf NextAction Is ContainerActionStructure) Then
                    NextAction.CastAs(Of ContainerActionStructure).Actions.Insert(0, pAction)
                Else
                    ActionCollection.Insert(ActionIndex + 1, pAction)
                End If

            End If

            Me.RaiseValueCommitted()

        End Sub

        Private Sub MoveActionCompletelyDown(ByVal pAction As ActionStructure)

            Dim ActionCollection As InteropStructureCollection(Of ActionStructure)

            ' Takes the action out of its collection at any depth and appends it to the end of the
            ' top-level list.
            ActionCollection = Me.GetActionCollection(pAction)
            ActionCollection.Remove(pAction)
            Me.Value.Add(pAction)

            Me.RaiseValueCommitted()

        End Sub

#End Region

#Region "Event handlers"

        Private Sub ActionsLst_SelectedItemChanged() Handles ActionsLst.SelectedItemChanged

            Dim SelAction As ActionStructure = Nothing
            Dim AllActions As IEnumerable(Of ActionStructure)

            ' With no selection, every button that needs an action is disabled. CreateActionBtn is
            ' not touched here and stays usable.
            If (Me.ActionsLst.SelectedItem Is Nothing) Then

                Me.EditActionBtn.Enabled = False
                Me.DeleteActionBtn.Enabled = False
                Me.MoveActionCompletelyUpBtn.Enabled = False
                Me.MoveActionUpBtn.Enabled = False
                Me.MoveActionDownBtn.Enabled = False
                Me.MoveActionCompletelyDownBtn.Enabled = False

            Else
                ' For a closing row this is the container action, so the buttons act on the whole
                ' container.
                SelAction = Me.ActionsLst.SelectedItem.Tag

                Me.EditActionBtn.Enabled = True
                Me.DeleteActionBtn.Enabled = True

                ' The flattened tree is built once per selection change. A selection implies at
                ' least one row, so First and Last have an item to return.
                AllActions = Me.GetAllActions()

                ' Up is disabled only for the first action of the whole tree. Any other action can
                ' move up, including by leaving a container.
                If (SelAction IsNot AllActions.First) Then
                    Me.MoveActionCompletelyUpBtn.Enabled = True
                    Me.MoveActionUpBtn.Enabled = True
                Else
                    Me.MoveActionCompletelyUpBtn.Enabled = False
                    Me.MoveActionUpBtn.Enabled = False
                End If

                ' Down stays enabled for a nested action even when it is last in the tree, because
                ' it can still step out of its container. Only the last action at top level is
                ' blocked. For [A, G{B}] with B selected, B is last, but its collection is G's
                ' Actions, so Down is enabled.
                If (SelAction IsNot AllActions.Last) OrElse (Me.GetActionCollection(SelAction) IsNot Me.Value) Then
                    Me.MoveActionDownBtn.Enabled = True
                    Me.MoveActionCompletelyDownBtn.Enabled = True
                Else
                    Me.MoveActionDownBtn.Enabled = False
                    Me.MoveActionCompletelyDownBtn.Enabled = False
                End If

                AllActions = Nothing

            End If

        End Sub

        Private Sub ActionsLst_ItemDoubleClicked() Handles ActionsLst.ItemDoubleClicked

            ' Double-clicking a row behaves like the edit button. The handler does not read its
            ' sender or arguments, so passing Nothing is enough.
            Me.EditActionBtn_Click(Nothing, Nothing)

        End Sub

        Private Sub CreateActionBtn_Click(sender As Object, e As EventArgs) Handles CreateActionBtn.Click

            ' Opens the action-type menu just below the create button, and the chosen menu item
            ' creates the action.
            Me.ContextMnu.Show(Me.CreateActionBtn, 0, Me.CreateActionBtn.Height)

        End Sub

        Private Sub EditActionBtn_Click(sender As Object, e As EventArgs) Handles EditActionBtn.Click

            Dim ActionEntity As ActionStructure = Nothing
            Dim Form As EntityForm = Nothing

            If (Me.ActionsLst.SelectedItem Is Nothing) Then Exit Sub

            ' A closing row yields its container here, so editing that row edits the container.
            ActionEntity = CType(Me.ActionsLst.SelectedItem.Tag, ActionStructure)

            ' The dialog type is chosen by the exact runtime type of the action, one form per
            ' type. An unlisted type throws before any dialog opens.
            Select Case ActionEntity.GetType
                Case GetType(ActivateDatasourceBookmarkActionStructure) : Form = New ActivateDatasourceBookmarkActionForm()
                Case GetType(ClickDatasourceButtonActionStructure) : Form = New ClickDatasourceButtonActionForm()
                Case GetType(ExecuteCodeActionStructure) : Form = New ExecuteCodeActionForm()
                Case GetType(FilterDatasourceFieldActionStructure) : Form = New FilterDatasourceFieldActionForm()
                Case GetType(FilterDynamicDatasourceFieldsActionStructure) : Form = New FilterDynamicDatasourceFieldsActionForm()
                Case GetType(InitializeDatasourceObjectActionStructure) : Form = New InitializeDatasourceObjectActionForm()
                Case GetType(RemoveAllDatasourceFieldFiltersActionStructure) : Form = New RemoveAllDatasourceFieldFiltersActionForm()
                Case GetType(RemoveDatasourceFieldFilterActionStructure) : Form = New RemoveDatasourceFieldFilterActionForm()
                Case GetType(SetDatasourceVariableActionStructure) : Form = New SetDatasourceVariableActionForm()
                Case GetType(SetLocalVariableActionStructure) : Form = New SetLocalVariableActionForm()
                Case GetType(SortDatasourceObjectActionStructure) : Form = New SortDatasourceObjectActionForm()
                Case GetType(ReloadDatasourceActionStructure) : Form = New ReloadDatasourceActionForm()
                Case GetType(RemoveDatasourceFieldFilterRestrictionsActionStructure) : Form = New RemoveDatasourceFieldFilterRestrictionsActionForm()
                Case GetType(ActivateDatasourceThemeActionStructure) : Form = New ActivateDatasourceThemeActionForm()
                Case GetType(ActivateCultureActionStructure) : Form = New ActivateCultureActionForm()
                Case GetType(GroupActionStructure) : Form = New GroupActionForm()
                Case Else : Throw New Exception("Action type '" + ActionEntity.GetType.Name + "' does not have a form.")
            End Select

            ' The action is passed to the dialog, and nothing is put back into the collections
            ' afterwards. On OK only the rows and the commit notification are refreshed; on any
            ' other result nothing happens.
            If (Form.ShowDialog(ActionEntity) = System.Windows.Forms.DialogResult.OK) Then
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub DeleteActionBtn_Click(sender As Object, e As EventArgs) Handles DeleteActionBtn.Click

            If (Me.ActionsLst.SelectedItem Is Nothing) Then Exit Sub

            ' Deletion goes ahead only when the user answers Yes in the localized confirmation
            ' box.
            If (MessageBox.Show(RuntimeContext.Localize("[@Designer.Phrase.Message.ReallyDeleteItem.Text@]"), RuntimeContext.Localize("[@Designer.Phrase.Message.ReallyDeleteItem.Title@]"), System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes) Then
                ' The selected action is removed from the collection that holds it. For a
                ' container this removes its whole subtree from the tree, because the children
                ' live in its own Actions collection.
                Me.GetActionCollection(Me.ActionsLst.SelectedItem.Tag).Remove(Me.ActionsLst.SelectedItem.Tag)
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub MoveActionCompletelyUpBtn_Click(sender As Object, e As EventArgs) Handles MoveActionCompletelyUpBtn.Click

            If (Me.ActionsLst.SelectedItem Is Nothing) Then Exit Sub

            ' The move method raises the commit notification itself. The list is rebuilt
            ' afterwards, and ReloadData reselects the moved action by Id so it can be moved again
            ' at once.
            Me.MoveActionCompletelyUp(Me.ActionsLst.SelectedItem.Tag)

            Me.ReloadData()

        End Sub

        Private Sub MoveActionUpBtn_Click(sender As Object, e As EventArgs) Handles MoveActionUpBtn.Click

            If (Me.ActionsLst.SelectedItem Is Nothing) Then Exit Sub

            ' Moving up may nest the action into the container above it. The rebuilt rows then
            ' show it at a deeper indent, still selected.
            Me.MoveActionUp(Me.ActionsLst.SelectedItem.Tag)

            Me.ReloadData()

        End Sub

        Private Sub MoveActionDownBtn_Click(sender As Object, e As EventArgs) Handles MoveActionDownBtn.Click

            If (Me.ActionsLst.SelectedItem Is Nothing) Then Exit Sub

            ' Moving down may nest the action as the first child of the container below it, or
            ' take it out of its container.
            Me.MoveActionDown(Me.ActionsLst.SelectedItem.Tag)

            Me.ReloadData()

        End Sub

        Private Sub MoveActionCompletelyDownBtn_Click(sender As Object, e As EventArgs) Handles MoveActionCompletelyDownBtn.Click

            If (Me.ActionsLst.SelectedItem Is Nothing) Then Exit Sub

            ' After this the action is the last top-level row, which disables the Down buttons for
            ' it.
            Me.MoveActionCompletelyDown(Me.ActionsLst.SelectedItem.Tag)

            Me.ReloadData()

        End Sub

        Private Sub ContextMnu_ActivateDatasourceBookmarkItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_ActivateDatasourceBookmarkItm.Click

            Dim Form As New ActivateDatasourceBookmarkActionForm()
            ' A new action built by the dialog is added only on OK, and always at the end of the
            ' top-level list. Moving it into a group takes the move buttons afterwards.
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub ContextMnu_FilterDatasourceFieldItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_FilterDatasourceFieldItm.Click

            Dim Form As New FilterDatasourceFieldActionForm()
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                ' Same pattern as the other create handlers: the dialog builds the entity,
                ' Entity() is read only after OK, and then the list is rebuilt and the change
                ' committed.
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub ContextMnu_FilterDynamicDatasourceFieldsItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_FilterDynamicDatasourceFieldsItm.Click

            Dim Form As New FilterDynamicDatasourceFieldsActionForm()
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub ContextMnu_RemoveDatasourceFieldFilterItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_RemoveDatasourceFieldFilterItm.Click

            Dim Form As New RemoveDatasourceFieldFilterActionForm()
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub ContextMnu_RemoveAllDatasourceFieldFiltersItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_RemoveAllDatasourceFieldFiltersItm.Click

            Dim Form As New RemoveAllDatasourceFieldFiltersActionForm()
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub ContextMnu_SetDatasourceVariableItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_SetDatasourceVariableItm.Click

            Dim Form As New SetDatasourceVariableActionForm()
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                ' The rebuild keeps the previous selection, because the new action gets a row at
                ' the bottom and the old selected Id is restored.
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub ContextMnu_ReloadDatasourceItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_ReloadDatasourceItm.Click

            Dim Form As New ReloadDatasourceActionForm()
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub ContextMnu_ClickDatasourceButtonItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_ClickDatasourceButtonItm.Click

            Dim Form As New ClickDatasourceButtonActionForm()
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub ContextMnu_SortDatasourceObjectItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_SortDatasourceObjectItm.Click

            Dim Form As New SortDatasourceObjectActionForm()
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub ContextMnu_InitializeDatasourceObjectItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_InitializeDatasourceObjectItm.Click

            Dim Form As New InitializeDatasourceObjectActionForm()
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub ContextMnu_RemoveDatasourceFieldFilterRestrictionsItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_RemoveDatasourceFieldFilterRestrictionsItm.Click

            Dim Form As New RemoveDatasourceFieldFilterRestrictionsActionForm()
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub ContextMnu_GroupItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_GroupItm.Click

            Dim Form As New GroupActionForm()
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                ' A new group starts empty at the end of the top-level list. Actions get into it
                ' through the move buttons, since MoveActionUp and MoveActionDown enter an
                ' adjacent container.
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub ContextMnu_ActivateDatasourceThemeItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_ActivateDatasourceThemeItm.Click

            Dim Form As New ActivateDatasourceThemeActionForm()
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub ContextMnu_ExecuteCodeItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_ExecuteCodeItm.Click

            Dim Form As New ExecuteCodeActionForm()
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub ContextMnu_SetLocalVariableItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_SetLocalVariableItm.Click

            Dim Form As New SetLocalVariableActionForm()
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

        Private Sub ContextMnu_ActivateCultureItm_Click(sender As Object, e As EventArgs) Handles ContextMnu_ActivateCultureItm.Click

            Dim Form As New ActivateCultureActionForm()
            If (Form.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                ' Like every create handler, this adds nothing when the dialog is cancelled, so no
                ' empty action ever reaches the collection.
                Me.Value.Add(Form.Entity())
                Me.ReloadData()
                Me.RaiseValueCommitted()
            End If

        End Sub

#End Region

    End Class

End Namespace
