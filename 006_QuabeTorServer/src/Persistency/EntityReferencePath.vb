' Builds a readable caption for a chain of reference steps that starts from an entity, joining
' entity captions, property captions and child-list captions with arrows. GetCaption walks Steps
' in order, can skip ahead to a given entity, stops where an entity definition breaks or ends the
' visible path, and can append a trailing entity. Instances are created through FromSteps, which
' turns the given sequence into an array.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency
Friend Class EntityReferencePath
    Friend ReadOnly Property Entity As Entity = Nothing
    Friend ReadOnly Property Steps As EntityReferencePathStep()

    Private Sub New(pEntity As Entity, pSteps As EntityReferencePathStep())
        Entity = pEntity
        Steps = pSteps
    End Sub

    Friend Shared Function FromSteps(pEntity As Entity, pSteps As IEnumerable(Of EntityReferencePathStep)) As EntityReferencePath
        Return New EntityReferencePath(pEntity, pSteps.ToArray())
    End Function

    Friend Function GetCaption(pType As EntityReferencePathCaptionType, Optional pEntity As Entity = Nothing, Optional pAppendedEntity As Entity = Nothing) As Localization.LocalizableString
        Dim lCaption As Localization.LocalizableString = New Localization.LocalizableString()
        Dim lReached As Boolean = False
        Dim lDecrementStep As Boolean = False
        Select Case pType
            Case EntityReferencePathCaptionType.FullPath
                lReached = True
            Case EntityReferencePathCaptionType.StartingAfterEntity
                lReached = False
        End Select
        ' In FullPath mode the workspace name comes first when the first step starts at a
        ' workspace entity but the path's own Entity is not one. Steps must not be empty when this
        ' is evaluated.
        If (lReached AndAlso Not TypeOf Entity Is WorkspaceEntity AndAlso TypeOf Steps.First().ReferencingEntity Is WorkspaceEntity) Then
            lCaption.Phrase += CType(Steps.First().ReferencingEntity, WorkspaceEntity).Workspace.Name
        End If
        For Each lStep As EntityReferencePathStep In Steps
            If (Not lReached) Then
                Select Case pType
                    Case EntityReferencePathCaptionType.StartingAfterEntity
                        ' In StartingAfterEntity mode pEntity must be supplied. The step whose
                        ' referencing entity has the same Id starts the caption, but
                        ' lDecrementStep suppresses that entity's own caption so only what follows
                        ' it is shown.
                        If (lStep.ReferencingEntity.Id = pEntity.Id) Then
                            lReached = True
                            lDecrementStep = True
                        End If
                    Case Else
                        'Do nothing
                End Select
                If (Not lReached) Then Continue For
            End If
            ' A breaking entity is checked before anything is appended, so it adds nothing. An
            ' ending entity is checked at the bottom of the loop, so it and its property or list
            ' are still included.
            If (lStep.ReferencingEntity.Definition.BreaksUserVisibleReferencePath) Then Exit For
            If (Not lDecrementStep) Then
                If (lCaption.Phrase <> String.Empty) Then lCaption.Phrase += " → "
                lCaption.AppendParameter(lStep.ReferencingEntity.GetCaption())
            Else
                lDecrementStep = False
            End If
            Select Case lStep.Type
                Case EntityReferencePathStepType.EntityProperty
                    If (Not lStep.EntityProperty.HasFeature(EntityPropertyFeature.UserInvisibleInReferencePath)) Then
                        If (lCaption.Phrase <> String.Empty) Then lCaption.Phrase += " → "
                        lCaption.AppendParameter(Localization.LocalizationSupporter.GetEntityPropertyCaption(lStep.ReferencingEntity.GetType(), lStep.EntityProperty.Name))
                    End If
                    ' After a property step the next step's entity caption is skipped. For
                    ' example, steps A(property p), B(child list c), C produce "A → p → c → C".
                    lDecrementStep = True
                Case EntityReferencePathStepType.ChildEntityList
                    If (lCaption.Phrase <> String.Empty) Then lCaption.Phrase += " → "
                    lCaption.AppendParameter(Localization.LocalizationSupporter.GetEntityChildEntityListCaption(lStep.ReferencingEntity.GetType(), lStep.ChildEntityList.Name))
            End Select
            If (lStep.ReferencingEntity.Definition.EndsUserVisibleReferencePath) Then Exit For
        Next
        ' The trailing entity is added unless its definition breaks the visible path.
        If (pAppendedEntity IsNot Nothing AndAlso Not pAppendedEntity.Definition.BreaksUserVisibleReferencePath) Then
            If (lCaption.Phrase <> String.Empty) Then lCaption.Phrase += " → "
            lCaption.AppendParameter(pAppendedEntity.GetCaption())
        End If
        Return lCaption
    End Function

    ''' <summary>
    ''' Selects whether the caption covers the whole path or begins after a given entity.
    ''' </summary>
    Friend Enum EntityReferencePathCaptionType As Byte
        FullPath = 0
        StartingAfterEntity = 1
    End Enum

End Class
End Namespace
