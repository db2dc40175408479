Namespace Publishing

  ''' <summary>
  ''' A class that represents the result of publishing an entry.
  ''' </summary>
  Class PublisherResult

    ''' <summary>
    ''' Flag that indicates whether the publishing was done entirely without problems.
    ''' </summary>
    Friend ReadOnly Property Success As Boolean
      Get
        ' Removed references do not count against success. Only duplicated entities and missing
        ' references do, so empty lists for both mean success.
        If ExistingEntities.Count <> 0 Then Return False
        If MissingReferences.Count <> 0 Then Return False
        Return True
      End Get
    End Property

    ''' <summary>
    ''' The entities that have been processed.
    ''' </summary>
    Friend ReadOnly Property PublishedEntities As IEnumerable(Of Persistency.RootEntity)
    ''' <summary>
    ''' The entities that have more than one instance in the providers participating in the publishing.
    ''' </summary>
    Friend ReadOnly Property ExistingEntities As IEnumerable(Of Persistency.RootEntity)
    ''' <summary>
    ''' The entities that are referenced by the processed entities, but do not exist in any participating provider.
    ''' </summary>
    Friend ReadOnly Property MissingReferences As IEnumerable(Of Persistency.RootEntity)
    ''' <summary>
    ''' The entities that are removed as references from the processed entities.
    ''' </summary>
    Friend ReadOnly Property RemovedReferences As IEnumerable(Of Persistency.RootEntity)

    ''' <summary>
    ''' Creates a new instance of this class.
    ''' </summary>
    Friend Sub New(pPublishedEntities As IEnumerable(Of Persistency.RootEntity),
                   pExistingEntities As IEnumerable(Of Persistency.RootEntity),
                   pMissingReferences As IEnumerable(Of Persistency.RootEntity),
                   pRemovedReferences As IEnumerable(Of Persistency.RootEntity))

      ' ToArray evaluates each sequence once and keeps a snapshot, so later changes to the
      ' caller's collections or queries do not alter this result. A Nothing argument throws here.
      Me.PublishedEntities = pPublishedEntities.ToArray
      Me.ExistingEntities = pExistingEntities.ToArray
      Me.MissingReferences = pMissingReferences.ToArray
      Me.RemovedReferences = pRemovedReferences.ToArray

    End Sub

  End Class

End Namespace
