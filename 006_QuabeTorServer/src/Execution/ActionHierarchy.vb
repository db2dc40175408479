' Treats a list of root actions as a tree in which container actions hold child actions, and
' answers every query by walking a pre-order flattening that is rebuilt on each call. Parent
' lookups scan all containers for the child's Id, and parent chains, sibling lists and removal are
' built on that scan. Cycle value names, local variable names and created report documents are
' gathered from the flattening, and InitializeExpressionFieldContext loads them into the shared
' expression field context. Renames are pushed out to actions and to the entities they reference.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Io

Namespace Execution

  Friend Class ActionHierarchy

    ''' <summary>
    ''' Root actions are removed from and handed out as this list itself, so changes made through
    ''' this class show up in the list the caller passed in.
    ''' </summary>
    Private _RootActionList As EntityList(Of Action) = Nothing

    Private ReadOnly Property RootActionList() As EntityList(Of Action)
      Get
        Return _RootActionList
      End Get
    End Property

    Friend Sub New(pRootActionList As EntityList(Of Action))
      _RootActionList = pRootActionList
    End Sub

    ''' <summary>
    ''' Pre-order: each action comes before its descendants, and siblings keep list order. For roots
    ''' [A(B, C), D] the result is A, B, C, D. A new list is built on every call.
    ''' </summary>
    Friend Function GetFlattenedHierarchy() As EntityList(Of Action)
      Dim qResult As New EntityList(Of Action)
      For Each qAction As Action In RootActionList
        CollectFlattenedHierarchy(qAction, qResult)
      Next
      Return qResult
    End Function

    Private Sub CollectFlattenedHierarchy(pAction As Action,
                                          pResults As EntityList(Of Action))
      pResults.Add(pAction)
      If TypeOf pAction Is ContainerAction Then
        For Each qChildAction In DirectCast(pAction, ContainerAction).Actions
          Me.CollectFlattenedHierarchy(qChildAction, pResults)
        Next
      End If
    End Sub

    ''' <summary>
    ''' Linear search over the flattening; returns Nothing when no action has the Id.
    ''' </summary>
    Friend Function GetAction(pId As Guid) As Action
      For Each qAction As Action In GetFlattenedHierarchy()
        If qAction.Id = pId Then
          Return qAction
        End If
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' pAction must not be Nothing, since its Id is read. The first container in pre-order whose
    ''' children include the Id wins. Nothing means the action is a root or is not in the tree.
    ''' </summary>
    Friend Function GetParent(pAction As Action) As ContainerAction
      For Each qContainerAction As ContainerAction In GetFlattenedHierarchy().OfType(Of ContainerAction)()
        If qContainerAction.Actions.Contains(pAction.Id) Then
          Return qContainerAction
        End If
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' Nearest parent first, outermost last, and pAction itself excluded: for B inside A inside R
    ''' the result is [A, R]. Each step rescans the whole tree.
    ''' </summary>
    Friend Function GetParents(pAction As Action) As EntityList(Of ContainerAction)
      Dim qAction As Action = pAction
      Dim qResults As New EntityList(Of ContainerAction)
      Do
        qAction = GetParent(qAction)
        If qAction Is Nothing Then Exit Do
        ' qAction is typed Action so it can be fed back into GetParent, so it is cast back here.
        qResults.Add(DirectCast(qAction, ContainerAction))
      Loop
      Return qResults
    End Function

    ''' <summary>
    ''' An action with no parent, including one not in the tree, is treated as belonging to the root
    ''' list.
    ''' </summary>
    Friend Function GetParentList(pAction As Action) As EntityList(Of Action)
      Dim qParentAction As ContainerAction = GetParent(pAction)
      If qParentAction Is Nothing Then
        Return RootActionList
      Else
        Return qParentAction.Actions
      End If
    End Function

    ''' <summary>
    ''' Returns the pre-order actions before a stop action, excluding it. The stop is pAction when
    ''' the tree holds its Id. Failing that, it is the action just after pParentAction's subtree, so
    ''' the whole parent subtree is included. Without a parent there is no stop and every action is
    ''' returned. For A, B, C, D and pAction C the result is A, B.
    ''' </summary>
    Friend Function GetActionsBefore(pParentAction As ContainerAction, pAction As Action) As IEnumerable(Of Action)
      Dim qNextAction As Action = Nothing
      Dim qFlattenList As EntityList(Of Action) = Nothing
      Dim qNextActionIndex As Integer = Integer.MinValue
      Dim qResults As New List(Of Action)
      qFlattenList = GetFlattenedHierarchy()
      If pAction IsNot Nothing AndAlso qFlattenList.Contains(pAction.Id) Then
        qNextAction = pAction
      ElseIf pParentAction Is Nothing Then
        qNextAction = Nothing
      Else
        ' Index just past the parent's whole subtree: a parent at index 2 whose subtree holds 4
        ' actions, itself included, gives 2 + 4 = 6; past the end means no stop action.
        Dim qSubtree As New EntityList(Of Action)
        CollectFlattenedHierarchy(pParentAction, qSubtree)
        qNextActionIndex = qFlattenList.IndexOf(pParentAction) + qSubtree.Count
        If qNextActionIndex > qFlattenList.Count - 1 Then
          qNextAction = Nothing
        Else
          qNextAction = qFlattenList(qNextActionIndex)
        End If
      End If
      For Each qAction In qFlattenList
        If qAction Is qNextAction Then Exit For
        qResults.Add(qAction)
      Next
      Return qResults
    End Function

    ''' <summary>
    ''' Distinct names of file collection actions anywhere in the tree, sorted with the default
    ''' string comparer.
    ''' </summary>
    Friend Function GetFileCollectionNames() As IEnumerable(Of String)
      Dim qQueryNames As New List(Of String)
      For Each qAction As Action In GetFlattenedHierarchy()
        If TypeOf qAction Is CreateFileCollectionAction Then
          Dim qQueryAction As CreateFileCollectionAction = qAction.CastAs(Of CreateFileCollectionAction)()
          If Not qQueryNames.Contains(qQueryAction.Name) Then qQueryNames.Add(qQueryAction.Name)
          qQueryAction = Nothing
        End If
      Next
      Return qQueryNames.Select(Function(qName) qName).OrderBy(Function(qName) qName)
    End Function

    ''' <summary>
    ''' Looks the name up among the merged entries, so a name made by several actions gives the
    ''' single merged entry. Returns Nothing when the name is absent.
    ''' </summary>
    Friend Function GetCreatedReportDocumentInformation(pName As String) As ReportDocumentCreatingAction.CreatedReportDocumentInformation
      For Each qInformation As ReportDocumentCreatingAction.CreatedReportDocumentInformation In GetCreatedReportDocumentInformations()
        If qInformation.Name = pName Then
          Return qInformation
        End If
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' Each report-creating action is passed Me so it can consult the hierarchy. Actions that
    ''' return Nothing are skipped. The rest are grouped by Name, and each name yields one entry.
    ''' </summary>
    Friend Function GetCreatedReportDocumentInformations() As IEnumerable(Of ReportDocumentCreatingAction.CreatedReportDocumentInformation)
      Dim qInfo As ReportDocumentCreatingAction.CreatedReportDocumentInformation = Nothing
      Dim qResults As New List(Of ReportDocumentCreatingAction.CreatedReportDocumentInformation)
      Dim qNames As New Dictionary(Of String, List(Of ReportDocumentCreatingAction.CreatedReportDocumentInformation))
      Dim qCollectedTypes As List(Of FileType) = Nothing
      For Each qAction In GetFlattenedHierarchy()
        If TypeOf qAction Is ReportDocumentCreatingAction Then
          qInfo = qAction.CastAs(Of ReportDocumentCreatingAction).GetCreatedReportDocumentInformation(Me)
          If qInfo IsNot Nothing Then
            If Not qNames.ContainsKey(qInfo.Name) Then qNames.Add(qInfo.Name, New List(Of ReportDocumentCreatingAction.CreatedReportDocumentInformation))
            qNames(qInfo.Name).Add(qInfo)
          End If
        End If
      Next
      ' Within a group, the first entry is kept if all the file types agree. If they differ, a
      ' fresh entry with FileType.Unknown is made: two "Summary" entries of different types give
      ' one "Summary" of Unknown.
      For Each qPair In qNames
        If qPair.Value.Count = 1 Then
          qResults.Add(qPair.Value.First)
        Else
          qCollectedTypes = New List(Of FileType)
          For Each qValueInfo As ReportDocumentCreatingAction.CreatedReportDocumentInformation In qPair.Value
            qCollectedTypes.Add(qValueInfo.FileType)
          Next
          If qCollectedTypes.Distinct.Count = 1 Then
            qResults.Add(qPair.Value.First)
          Else
            qResults.Add(New ReportDocumentCreatingAction.CreatedReportDocumentInformation(qPair.Value.First.Name, FileType.Unknown))
          End If
        End If
      Next
      Return qResults.Select(Function(qInformation) qInformation).OrderBy(Function(qInformation) qInformation.Name)
    End Function

    ''' <summary>
    ''' Returns an empty list when pParentAction is Nothing, even if pAction is given. With pAction
    ''' given, names come from the cycle actions among pAction's ancestors. Without it, they come
    ''' from pParentAction's ancestors plus pParentAction, which is appended last.
    ''' </summary>
    Friend Function GetCycleValueNames(pParentAction As ContainerAction, pAction As Action) As IEnumerable(Of String)
      Dim qResults As New List(Of String)
      Dim qContainerActions As EntityList(Of ContainerAction) = Nothing
      If pParentAction Is Nothing Then Return qResults
      If pAction Is Nothing Then
        qContainerActions = GetParents(pParentAction)
        qContainerActions.Add(pParentAction)
      Else
        qContainerActions = GetParents(pAction)
      End If
      For Each qCycleAction As CycleAction In qContainerActions.OfType(Of CycleAction)
        qResults.Add(qCycleAction.ValueName)
      Next
      Return qResults
    End Function

    ''' <summary>
    ''' Every local variable set anywhere in the tree counts, whatever its position. Names keep
    ''' first-seen order and, unlike the other name lists, are not sorted.
    ''' </summary>
    Friend Function GetLocalVariableNames() As IEnumerable(Of String)
      Dim qQueryNames As New List(Of String)
      For Each qAction As Action In GetFlattenedHierarchy()
        If TypeOf qAction Is SetLocalVariableAction Then
          Dim qSetAction As SetLocalVariableAction = qAction.CastAs(Of SetLocalVariableAction)()
          If Not qQueryNames.Contains(qSetAction.Name) Then
            qQueryNames.Add(qSetAction.Name)
            qSetAction = Nothing
          End If
        End If
      Next
      Return qQueryNames
    End Function

    ''' <summary>
    ''' Entities are collected first and notified afterwards, so the walk finishes before any
    ''' handler runs. An entity referenced more than once, or both walked and referenced, is
    ''' notified each time it appears.
    ''' </summary>
    Friend Sub UpdateReportDocumentNames(pOldReportDocumentName As String, pNewReportDocumentName As String)
      Dim qEntities As New List(Of Entity)
      For Each qAction As Action In GetFlattenedHierarchy()
        qEntities.Add(qAction)
        For Each qReference As EntityReference In qAction.GetReferences()
          If qReference.ReferencedEntity IsNot Nothing Then
            qEntities.Add(qReference.ReferencedEntity)
          End If
        Next
      Next
      For Each qEntity In qEntities
        If TypeOf qEntity Is IReportDocumentConsumer Then
          DirectCast(qEntity, IReportDocumentConsumer).NotifyReportDocumentNameChanged(pOldReportDocumentName,
                                                                                       pNewReportDocumentName)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Only cycle value portions inside expressions referenced directly by actions are rewritten,
    ''' and only on an exact match of the old name. The name held by the cycle action itself is not
    ''' changed here.
    ''' </summary>
    Friend Sub UpdateCycleValueNames(pOldCycleValueName As String, pNewCycleValueName As String)
      For Each qAction As Action In GetFlattenedHierarchy()
        For Each qReference As EntityReference In qAction.GetReferences()
          If qReference.ReferencedEntity IsNot Nothing AndAlso TypeOf qReference.ReferencedEntity Is Expression Then
            For Each qPortion In qReference.ReferencedEntity.CastAs(Of Expression).Portions
              If TypeOf qPortion Is CycleValueExpressionPortion Then
                Dim qCyclePortion As CycleValueExpressionPortion = qPortion.CastAs(Of CycleValueExpressionPortion)()
                If qCyclePortion.ValueName = pOldCycleValueName Then
                  qCyclePortion.ValueName = pNewCycleValueName
                  qCyclePortion = Nothing
                End If
              End If
            Next
          End If
        Next
      Next
    End Sub

    ''' <summary>
    ''' An action that no container holds is removed from the root list.
    ''' </summary>
    Friend Sub RemoveAction(pAction As Action)
      Dim qParentAction As ContainerAction = Nothing
      qParentAction = GetParent(pAction)
      If qParentAction Is Nothing Then
        RootActionList.Remove(pAction)
      Else
        qParentAction.Actions.Remove(pAction)
      End If
    End Sub

    ''' <summary>
    ''' Each list in the shared context is cleared before it is refilled, so names left over from a
    ''' previous action cannot remain. Cycle value names depend on the position given, while the
    ''' other lists cover the whole tree.
    ''' </summary>
    Friend Sub InitializeExpressionFieldContext(pParentAction As ContainerAction,
                                                pAction As Action)
      Dim qContext As ExpressionField.ExpressionFieldContext = ExpressionField.GetContext
      qContext.CycleValueNames.Clear()
      qContext.CycleValueNames.AddRange(GetCycleValueNames(pParentAction, pAction))
      qContext.LocalVariableNames.Clear()
      qContext.LocalVariableNames.AddRange(GetLocalVariableNames())
      qContext.ReportDocumentInformations.Clear()
      qContext.ReportDocumentInformations.AddRange(GetCreatedReportDocumentInformations)
    End Sub

  End Class

End Namespace
