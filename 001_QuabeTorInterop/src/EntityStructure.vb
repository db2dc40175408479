' Gives interop structures a Guid identity and two walks over their object graph: replacing every
' reference to one Id with another entity, and duplicating an entity into a fresh instance of the
' same runtime type. Both walks visit the single-valued properties from GetProperties and the
' collection properties from GetCollectionPropertyInfos. They recurse into nested entities but
' stop at RootEntityStructure instances, which are shared rather than entered or duplicated.
' GetClone and GetCopy build the target with Activator.CreateInstance, which needs a public
' parameterless constructor, and then DuplicateTo fills it.
Imports System.Reflection

Public MustInherit Class EntityStructure
    Inherits InteropStructure

    Protected Sub New()
        MyBase.New()
    End Sub

    <InteropStructureProperty(True)>
    Public Property Id As Guid = Guid.NewGuid()

#Region "Replace references"

    ''' <summary>
    ''' Matches entities by Id, not by object identity, so every instance that carries pCurrentId is
    ''' swapped, including clones of the same entity.
    ''' </summary>
    Public Sub ReplaceReferences(pCurrentId As Guid, pNewReference As EntityStructure)
        Dim lCurrentValue As Object = Nothing
        Dim lEntity As EntityStructure = Nothing
        Dim lCollection As IInteropStructureCollection = Nothing

        For Each lProperty As InteropStructureProperty In Me.GetProperties()
            If lProperty.IsReference AndAlso lProperty.Value IsNot Nothing Then
                ' Assumes reference properties hold EntityStructure values; pNewReference may be
                ' Nothing, and the next check then skips recursion.
                If CType(lProperty.Value, EntityStructure).Id = pCurrentId Then
                    lProperty.Value = pNewReference
                End If

                ' This tests the value after any replacement, so the walk descends into
                ' pNewReference unless it is a root.
                If lProperty.Value IsNot Nothing AndAlso Not TypeOf (lProperty.Value) Is RootEntityStructure Then
                    CType(lProperty.Value, EntityStructure).ReplaceReferences(pCurrentId, pNewReference)
                End If
            End If
        Next

        For Each lProperty As PropertyInfo In Me.GetCollectionPropertyInfos()
            lCollection = CType(lProperty.GetValue(Me), IInteropStructureCollection)
            ' Loops by index so lCollection(i) can be assigned in place during the pass.
            For i As Global.System.Int32 = 0 To lCollection.Count - 1
                lCurrentValue = lCollection(i)

                ' Nothing entries and non-entity items are left as they are.
                If lCurrentValue IsNot Nothing AndAlso TypeOf (lCurrentValue) Is EntityStructure Then
                    lEntity = CType(lCurrentValue, EntityStructure)

                    If lEntity.Id = pCurrentId Then
                        lCollection(i) = pNewReference
                    End If

                    ' lEntity still holds the original item, so its subtree is walked even after
                    ' its slot has been replaced.
                    If Not TypeOf (lEntity) Is RootEntityStructure Then
                        lEntity.ReplaceReferences(pCurrentId, pNewReference)
                    End If
                End If
            Next
        Next
    End Sub

#End Region

#Region "Cloning and Copying"
    Public Function GetClone() As EntityStructure
        Dim lReturnValue As EntityStructure = Nothing

        lReturnValue = CType(Activator.CreateInstance(Me.GetType()), EntityStructure)
        Me.CloneTo(lReturnValue)

        Return lReturnValue
    End Function

    Public Function GetCopy() As EntityStructure
        Dim lReturnValue As EntityStructure = Nothing

        lReturnValue = CType(Activator.CreateInstance(Me.GetType()), EntityStructure)
        Me.CopyTo(lReturnValue)

        Return lReturnValue
    End Function

    ''' <summary>
    ''' Nested entities are duplicated through this dispatcher, so a whole subtree uses one mode.
    ''' </summary>
    Private Function GetDuplicate(pType As DuplicationType) As EntityStructure
        Dim lReturnValue As EntityStructure

        Select Case pType
            Case DuplicationType.Clone
                lReturnValue = Me.GetClone()
            Case DuplicationType.Copy
                lReturnValue = Me.GetCopy()
            Case Else
                Throw New Exception("The duplication type '" & pType.ToString() & "' is unknown.")
        End Select

        Return lReturnValue
    End Function

    Public Sub CloneTo(pTarget As EntityStructure)
        Me.DuplicateTo(pTarget, DuplicationType.Clone)
    End Sub

    Public Sub CopyTo(pTarget As EntityStructure)
        Me.DuplicateTo(pTarget, DuplicationType.Copy)
    End Sub

    ''' <summary>
    ''' Writes through PropertyInfo.SetValue, so both property setters and collection getters run on
    ''' the target.
    ''' </summary>
    Private Sub DuplicateTo(pTarget As InteropStructure, pType As DuplicationType)
        Dim lCurrentValue As Object = Nothing
        Dim lCurrentTargetValue As Object = Nothing

        'Validate type
        If pTarget.GetType() IsNot Me.GetType() Then
            Throw New Exception("Cloning can only be performed to entity structures of the same type.")
        End If

        'Properties
        For Each lProperty As InteropStructureProperty In Me.GetProperties()
            ' Id is skipped only for Copy, so a copied subtree gets fresh Ids throughout, because
            ' nested entities go through GetCopy too.
            If Not lProperty.Name = "Id" OrElse pType = DuplicationType.Clone Then
                lCurrentValue = lProperty.Value

                If lCurrentValue Is Nothing Then
                    lProperty.PropertyInfo.SetValue(pTarget, Nothing)
                ElseIf TypeOf (lCurrentValue) Is InteropStructure Then
                    If TypeOf (lCurrentValue) Is EntityStructure Then
                        If TypeOf (lCurrentValue) Is RootEntityStructure Then
                            ' Roots are shared, so the source and the target point to the same
                            ' root object.
                            lProperty.PropertyInfo.SetValue(pTarget, lCurrentValue)
                        Else
                            lProperty.PropertyInfo.SetValue(pTarget, CType(lCurrentValue, EntityStructure).GetDuplicate(pType))
                        End If
                    Else
                        ' Other interop structures have no Id and are duplicated with GetRawClone
                        ' in both modes.
                        lProperty.PropertyInfo.SetValue(pTarget, CType(lCurrentValue, InteropStructure).GetRawClone())
                    End If
                Else
                    ' Other values are assigned as they are, so reference-type values are shared.
                    lProperty.PropertyInfo.SetValue(pTarget, lCurrentValue)
                End If
            End If
        Next

        'Collection-Properties
        For Each lProperty As PropertyInfo In Me.GetCollectionPropertyInfos()
            lCurrentValue = lProperty.GetValue(Me)
            If lCurrentValue Is Nothing Then
                lProperty.SetValue(pTarget, Nothing)
            Else
                ' The target's collection must already exist; it is cleared and refilled in source
                ' order, keeping Nothing entries. Clear and Add are late-bound because the value
                ' is typed Object.
                lCurrentTargetValue = lProperty.GetValue(pTarget)
                lCurrentTargetValue.Clear()

                For Each lCurrentItem As Object In CType(lCurrentValue, IEnumerable)
                    If lCurrentItem Is Nothing Then
                        lCurrentTargetValue.Add(Nothing)
                    Else
                        If TypeOf (lCurrentItem) Is InteropStructure Then
                            If TypeOf (lCurrentItem) Is EntityStructure Then
                                If TypeOf (lCurrentItem) Is RootEntityStructure Then
                                    lCurrentTargetValue.Add(lCurrentItem)
                                Else
                                    lCurrentTargetValue.Add(CType(lCurrentItem, EntityStructure).GetDuplicate(pType))
                                End If
                            Else
                                lCurrentTargetValue.Add(CType(lCurrentItem, InteropStructure).GetRawClone())
                            End If
                        Else
                            lCurrentTargetValue.Add(lCurrentItem)
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stored as a Byte; any value other than 0 or 1 makes GetDuplicate throw.
    ''' </summary>
    Public Enum DuplicationType As Byte
        Clone = 0
        Copy = 1
    End Enum
#End Region

End Class
