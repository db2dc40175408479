' Stores root entities of any type name in the SQLite tables Entity, Content and Reference, with
' each entity's properties and child lists packed into a binary blob in Content. Reads start at
' ReadEntityFromDatabase, which decodes the blob. Root entities referenced inside the blob are
' resolved through a private read cache, or through further database reads, while component
' entities are rebuilt inline. PersistEntity and DeleteEntity each run inside a write context and
' a transaction that is rolled back and rethrown on any exception. ChangeTypeName renames a type
' across all three tables and re-saves the entities that reference it. The read cache is emptied
' on open, on close and at the start of each deletion.
Imports System.Data.SQLite
Imports System.IO

Namespace Persistency.Abstraction

  Friend NotInheritable Class AbstractRepository
    Inherits RepositoryBase

    ''' <summary>
    ''' Keeps at most one instance per id among the entries it adds, so repeated references to the
    ''' same root entity during decoding resolve to one shared object.
    ''' </summary>
    Private Class AbstractRootEntityCache
      Private ReadOnly _Entities As New AbstractRootEntityList

      Private ReadOnly Property Entities As AbstractRootEntityList
        Get
          Return _Entities
        End Get
      End Property

      Friend Sub Clear()
        Me.Entities.Clear()
      End Sub

      ''' <summary>
      ''' Any instance already cached under the same id is removed first. For example, caching a
      ''' second instance with id X leaves only that second instance, and ReadEntity(X) then returns
      ''' it.
      ''' </summary>
      Friend Sub CacheEntity(pEntity As AbstractRootEntity)
        Dim lCachedEntity As AbstractRootEntity = ReadEntity(pEntity.Id)
        If lCachedEntity IsNot Nothing Then
          Me.Entities.Remove(lCachedEntity)
        End If
        Me.Entities.Add(pEntity)
      End Sub

      ''' <summary>
      ''' The lookup is a linear scan over a list that is not keyed. Repeated loads replace the
      ''' instance cached for that id, so the latest instance with that id is returned.
      ''' </summary>
      Friend Function ReadEntity(pId As Guid) As AbstractRootEntity
        For Each currentEntity In Me.Entities
          If currentEntity.Id = pId Then
            Return currentEntity
          End If
        Next
        Return Nothing
      End Function
    End Class

    ''' <summary>
    ''' Receives the warnings written before a transaction is rolled back in DeleteEntity and
    ''' PersistEntity.
    ''' </summary>
    Private ReadOnly _LogWriter As New Logging.RawLogWriter("AbstractRepository")
    Private ReadOnly _ReadCache As New AbstractRootEntityCache

    Private ReadOnly Property LogWriter As Logging.RawLogWriter
      Get
        Return _LogWriter
      End Get
    End Property

    Private ReadOnly Property ReadCache As AbstractRootEntityCache
      Get
        Return _ReadCache
      End Get
    End Property

    Friend Sub New(pFilePath As String)
      MyBase.New(pFilePath)
    End Sub

    ''' <summary>
    ''' A root entity used as an index value is indexed by its Id. The recursive call receives a
    ''' Guid, which is not a root entity, so it falls through to the base conversion.
    ''' </summary>
    Protected Overrides Function ConvertToIndexValue(pValue As Object) As String
      If pValue IsNot Nothing AndAlso TypeOf pValue Is AbstractRootEntity Then
        Return ConvertToIndexValue(DirectCast(pValue, AbstractRootEntity).Id)
      Else
        Return MyBase.ConvertToIndexValue(pValue)
      End If
    End Function

    ''' <summary>
    ''' These overloads only widen the base members to Friend. The reference variants below also
    ''' open a write context around the base call.
    ''' </summary>
    Friend Overloads Sub InsertIndex(pEntityId As Guid, pContainer As String, pValue As Object)
      MyBase.InsertIndex(pEntityId, pContainer, pValue)
    End Sub

    Friend Overloads Sub DeleteIndex(pEntityId As Guid, pContainer As String)
      MyBase.DeleteIndex(pEntityId, pContainer)
    End Sub

    Friend Overloads Sub DeleteIndices(pEntityId As Guid)
      MyBase.DeleteIndices(pEntityId)
    End Sub

    Friend Overloads Sub InsertReference(pReferencingRootEntityId As Guid, pReferencingRootEntityTypeName As String, pReferencingEntityId As Guid, pReferencingEntityTypeName As String, pReferenceContainer As String, pReferencedEntityId As Guid, pReferencedEntityTypeName As String, pCascadedDeletion As Boolean, pCascadedRemoval As Boolean)
      Using CreateWriteContext()
        MyBase.InsertReference(pReferencingRootEntityId, pReferencingRootEntityTypeName, pReferencingEntityId, pReferencingEntityTypeName, pReferenceContainer, pReferencedEntityId, pReferencedEntityTypeName, pCascadedDeletion, pCascadedRemoval)
      End Using
    End Sub

    Friend Overloads Sub DeleteReferences(pReferencingEntityId As Guid)
      Using CreateWriteContext()
        MyBase.DeleteReferences(pReferencingEntityId)
      End Using
    End Sub

    ''' <summary>
    ''' Returns every entity stored under the given type name, in reader order. Each row is cached
    ''' before its blob is decoded, and ReadEntity fills that same instance, which is what gets
    ''' added to the result.
    ''' </summary>
    Private Function ReadEntitiesFromDatabase(pTypeName As String) As AbstractRootEntityList
      Dim lEntity As AbstractRootEntity = Nothing
      Dim lEntities As New AbstractRootEntityList
      Dim lContent As Byte() = Nothing

      Using lCommand As SQLiteCommand = GetCommand("SELECT [Entity].[Id], [Entity].[Type], [Content].[Content] FROM [Entity] LEFT JOIN [Content] ON [Content].[EntityId]=[Entity].[Id] WHERE [Entity].[Type]=@Type")
        With lCommand
          .Parameters.AddWithValue("Type", pTypeName)
          Using lReader As SQLiteDataReader = .ExecuteReader()
            With lReader
              While .Read
                lEntity = New AbstractRootEntity(.Item("Type").ToString())
                lEntity.Id = New Guid(.Item("Id").ToString())
                ' Caching before decoding lets a reference back to this entity, direct or through
                ' a cycle, find this instance in ReadEntityFromCacheOrDatabase instead of reading
                ' it again without end.
                Me.ReadCache.CacheEntity(lEntity)
                lContent = CType(.Item("Content"), Byte())
                lEntities.Add(ReadEntity(lContent, lEntity))
                ' Byte metrics are counted per row, while the select metric is counted once per
                ' query after the reader closes.
                Server.Services.Metrics.Monitoring.Instance.IncrementDbBytesRead(lContent.Length)
              End While
            End With
          End Using
          Server.Services.Metrics.Monitoring.Instance.IncrementDbSelectOperation("Entity,Content")
        End With
      End Using

      Return lEntities
    End Function

    ''' <summary>
    ''' Matches on both id and type, so an id stored under another type name yields Nothing. Only
    ''' the first row is read.
    ''' </summary>
    Private Function ReadEntityFromDatabase(pTypeName As String, pId As Guid) As AbstractRootEntity
      Dim lEntity As AbstractRootEntity = Nothing
      Dim lContent As Byte() = Nothing

      Using lCommand As SQLiteCommand = GetCommand("SELECT [Entity].[Id], [Entity].[Type], [Content].[Content] FROM [Entity] LEFT JOIN [Content] ON [Content].[EntityId]=[Entity].[Id] WHERE [Entity].[Id]=@Id AND [Entity].[Type]=@Type")
        With lCommand
          .Parameters.AddWithValue("Id", pId.ToString)
          .Parameters.AddWithValue("Type", pTypeName)
          Using lReader As SQLiteDataReader = .ExecuteReader()
            With lReader
              If Not .Read() Then
                Return Nothing
              End If
              lEntity = New AbstractRootEntity(.Item("Type").ToString())
              lEntity.Id = New Guid(.Item("Id").ToString())
              ' The entity is cached before decoding for the same reason as in
              ' ReadEntitiesFromDatabase, so self references inside the blob resolve to this
              ' object.
              Me.ReadCache.CacheEntity(lEntity)
              lContent = CType(.Item("Content"), Byte())
              ReadEntity(lContent, lEntity)
              Server.Services.Metrics.Monitoring.Instance.IncrementDbBytesRead(lContent.Length)
              Return lEntity
            End With
          End Using
        End With
      End Using
    End Function

    ''' <summary>
    ''' The cache is checked first. A hit returns the instance cached by an earlier read in this
    ''' repository, without touching the database.
    ''' </summary>
    Private Function ReadEntityFromCacheOrDatabase(pTypeName As String, pId As Guid) As AbstractRootEntity
      Dim lEntity As AbstractRootEntity = Nothing

      lEntity = Me.ReadCache.ReadEntity(pId)

      If lEntity IsNot Nothing Then
        Return lEntity
      End If

      Return ReadEntityFromDatabase(pTypeName, pId)
    End Function

    ''' <summary>
    ''' The requested entity itself is always read from the database. Root entities it references
    ''' may still come from the cache filled by earlier reads.
    ''' </summary>
    Friend Function QueryEntity(pTypeName As String, pId As Guid) As AbstractRootEntity
      Using CreateReadContext()
        Return ReadEntityFromDatabase(pTypeName, pId)
      End Using
    End Function

    Friend Function QueryEntities(pTypeName As String) As AbstractRootEntityList
      Using CreateReadContext()
        Return ReadEntitiesFromDatabase(pTypeName)
      End Using
    End Function

    ''' <summary>
    ''' Deletes the entity together with every entity that reaches it through cascaded-deletion
    ''' references, all in one transaction. It refuses when another entity outside that set still
    ''' refers to one of them.
    ''' </summary>
    Friend Sub DeleteEntity(pEntity As AbstractRootEntity)
      Dim lEntity As AbstractRootEntity = Nothing
      Dim lEntitiesToDelete As New AbstractRootEntityList

      Using CreateWriteContext()
        BeginTransaction()

        Try
          ' Emptying the cache makes every entity loaded during this deletion come from the
          ' database inside the open transaction.
          Me.ReadCache.Clear()

          lEntity = ReadEntityFromCacheOrDatabase(pEntity.EntityTypeName, pEntity.Id)

          ' A missing entity is treated as already deleted, and the empty transaction is
          ' committed.
          If lEntity Is Nothing Then
            CommitTransaction()
            Return
          End If

          lEntitiesToDelete.Add(lEntity)

          For Each currentEntity In GetCascadedDeletedEntities(lEntity)
            lEntitiesToDelete.Add(currentEntity)
          Next

          ' First check: a reference with neither cascade flag set, held by a root entity that is
          ' not itself being deleted, blocks the whole deletion. Membership is tested by id.
          For Each entity In lEntitiesToDelete
            Using lCommand As SQLiteCommand = GetCommand("SELECT [ReferencingRootEntityId] FROM [Reference] WHERE [ReferencedEntityId]=@Id AND [CascadedDeletion]=@False AND [CascadedRemoval]=@False")
              With lCommand
                .Parameters.AddWithValue("Id", entity.Id.ToString)
                .Parameters.AddWithValue("False", False)
                Using lReader As SQLiteDataReader = .ExecuteReader()
                  With lReader
                    While .Read
                      If Not lEntitiesToDelete.Contains(New Guid(.Item("ReferencingRootEntityId").ToString)) Then
                        Throw New Exception("The entity cannot be deleted, because it is still being referenced.")
                      End If
                    End While
                  End With
                End Using
                Server.Services.Metrics.Monitoring.Instance.IncrementDbSelectOperation("Reference")
              End With
            End Using
          Next

          ' Second check, repeated per entity before its rows go: a cascaded-removal reference
          ' held by a root entity outside the delete set also aborts. Rows already removed for
          ' earlier entities are undone by the rollback.
          For Each entity In lEntitiesToDelete
            Using lCommand As SQLiteCommand = GetCommand("SELECT [ReferencingRootEntityId], [ReferencingRootEntityType] FROM [Reference] WHERE [ReferencedEntityId]=@ReferencedEntityId AND [CascadedRemoval]=@True")
              With lCommand
                .Parameters.AddWithValue("ReferencedEntityId", entity.Id.ToString)
                .Parameters.AddWithValue("True", True)
                Server.Services.Metrics.Monitoring.Instance.IncrementDbSelectOperation("Reference")
                Using lReader As SQLiteDataReader = .ExecuteReader()
                  With lReader
                    While .Read
                      If Not lEntitiesToDelete.Contains(New Guid(.Item("ReferencingRootEntityId").ToString)) Then
                        Throw New Exception("The entity to delete still references other entities. This is not supported in abstract repositories.")
                      End If
                    End While
                  End With
                End Using
              End With
            End Using

            ' References and indices are removed before the Content and Entity rows of the same
            ' id.
            DeleteReferences(entity.Id)
            DeleteIndices(entity.Id)

            Using lCommand As SQLiteCommand = GetCommand("DELETE FROM [Content] WHERE [EntityId]=@Id")
              lCommand.Parameters.AddWithValue("Id", entity.Id.ToString)
              lCommand.ExecuteNonQuery()
            End Using

            Server.Services.Metrics.Monitoring.Instance.IncrementDbDeleteOperation("Content")

            Using lCommand As SQLiteCommand = GetCommand("DELETE FROM [Entity] WHERE [Id]=@Id")
              lCommand.Parameters.AddWithValue("Id", entity.Id.ToString)
              lCommand.ExecuteNonQuery()
            End Using

            Server.Services.Metrics.Monitoring.Instance.IncrementDbDeleteOperation("Entity")
          Next

          CommitTransaction()
        Catch ex As Exception
          LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
          RollbackTransaction()
          Throw
        End Try
      End Using
    End Sub

    ''' <summary>
    ''' Inserts the Entity and Content rows when no Entity row matches this id and type. Otherwise
    ''' it only rewrites the blob. For example, a first save gives count 0 and two inserts, and a
    ''' later save gives count 1 and one update.
    ''' </summary>
    Friend Sub PersistEntity(pEntity As AbstractRootEntity)
      ' The sentinel is always overwritten by the COUNT result before it is tested.
      Dim lCount As Integer = Integer.MinValue
      Dim lContent As Byte() = Nothing

      Using CreateWriteContext()
        BeginTransaction()

        Try
          Using lCommand As SQLiteCommand = GetCommand("SELECT COUNT(*) FROM [Entity] WHERE [Id]=@Id and [Type]=@Type")
            With lCommand
              .Parameters.AddWithValue("Id", pEntity.Id.ToString)
              .Parameters.AddWithValue("Type", pEntity.EntityTypeName)
              lCount = CInt(.ExecuteScalar)
              Server.Services.Metrics.Monitoring.Instance.IncrementDbSelectOperation("Entity")
            End With
          End Using

          If lCount = 0 Then
            Using lCommand As SQLiteCommand = GetCommand("INSERT INTO [Entity] VALUES (@Id, @Type)")
              With lCommand
                .Parameters.AddWithValue("Id", pEntity.Id.ToString)
                .Parameters.AddWithValue("Type", pEntity.EntityTypeName)
                .ExecuteNonQuery()
                Server.Services.Metrics.Monitoring.Instance.IncrementDbInsertOperation("Entity")
              End With
            End Using

            Using lCommand As SQLiteCommand = GetCommand("INSERT INTO [Content] VALUES (@EntityId, @Content)")
              lContent = WriteEntity(pEntity)
              With lCommand
                .Parameters.AddWithValue("EntityId", pEntity.Id.ToString)
                .Parameters.AddWithValue("Content", lContent)
                .ExecuteNonQuery()
                Server.Services.Metrics.Monitoring.Instance.IncrementDbBytesInserted(lContent.Length)
                Server.Services.Metrics.Monitoring.Instance.IncrementDbInsertOperation("Content")
              End With
            End Using
          End If

          ' On update the Entity row is left as it is, because its id and type already matched the
          ' count query.
          If lCount <> 0 Then
            Using lCommand As SQLiteCommand = GetCommand("UPDATE [Content] SET [Content]=@Content WHERE [EntityId]=@Id")
              With lCommand
                .Parameters.AddWithValue("Content", WriteEntity(pEntity))
                .Parameters.AddWithValue("Id", pEntity.Id.ToString)
                .ExecuteNonQuery()
              End With
            End Using
            Server.Services.Metrics.Monitoring.Instance.IncrementDbUpdateOperation("Content")
          End If

          CommitTransaction()
        Catch ex As Exception
          LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
          RollbackTransaction()
          Throw
        End Try
      End Using
    End Sub

    ''' <summary>
    ''' Decodes a blob as a root entity. When pEntity is given, that object is filled and returned
    ''' instead of a new one.
    ''' </summary>
    Private Function ReadEntity(pContent As Byte(), Optional pEntity As AbstractRootEntity = Nothing) As AbstractRootEntity
      Using lStream As MemoryStream = New MemoryStream(pContent)
        Using lReader As BinaryReader = New BinaryReader(lStream)
          Return DirectCast(ReadEntity(lReader, True, pEntity), AbstractRootEntity)
        End Using
      End Using
    End Function

    ''' <summary>
    ''' Blob layout: 16-byte id, type name, Int32 property count, the properties, Int32 list count,
    ''' the lists. A supplied pEntity keeps its own type name, and the stored name is read only to
    ''' advance the stream.
    ''' </summary>
    Private Function ReadEntity(pReader As BinaryReader, pReadRootEntity As Boolean, Optional pEntity As AbstractEntity = Nothing) As AbstractEntity
      Dim lEntity As AbstractEntity = Nothing
      Dim lId As Guid = Guid.Empty
      Dim lTypeName As String = String.Empty

      With pReader
        lId = New Guid(.ReadBytes(16))
        lTypeName = .ReadString()
        lEntity = pEntity

        If lEntity Is Nothing Then
          If Not pReadRootEntity Then
            lEntity = New AbstractComponentEntity(lTypeName)
          Else
            lEntity = New AbstractRootEntity(lTypeName)
          End If
        End If

        ' Components get a fresh Guid on every load, so their stored id is discarded. Root
        ' entities keep the stored id.
        If TypeOf lEntity Is AbstractComponentEntity Then
          lEntity.Id = Guid.NewGuid
        Else
          lEntity.Id = lId
        End If

        ' Each loop bound is read from the stream once, before its loop starts. A count of 0 reads
        ' nothing further for that section.
        For lIndex As Integer = 1 To .ReadInt32
          ReadEntityProperty(pReader, lEntity)
        Next
        For lIndex As Integer = 1 To .ReadInt32
          ReadEntityChildEntityList(pReader, lEntity)
        Next
      End With

      Return lEntity
    End Function

    Private Sub ReadEntityProperty(pReader As BinaryReader, pEntity As AbstractEntity)
      Dim lPropertyName As String = String.Empty
      Dim lPropertyValue As Object = Nothing

      lPropertyName = pReader.ReadString()
      lPropertyValue = ReadEntityPropertyValue(pReader, New Dictionary(Of String, Object))

      pEntity.SetPropertyValue(lPropertyName, lPropertyValue)
    End Sub

    ''' <summary>
    ''' Value layout: a Boolean null flag, then a TypeIndicator byte. A root entity is stored as a
    ''' reference of type name plus 16-byte id and is resolved rather than decoded. A component is
    ''' decoded inline, and any other indicator goes to the base reader.
    ''' </summary>
    Protected Overrides Function ReadEntityPropertyValue(pReader As BinaryReader, pParameters As Dictionary(Of String, Object)) As Object
      Dim lTypeIndicator As TypeIndicator = TypeIndicator.ByteType
      Dim lEntityId As Guid = Guid.Empty
      Dim lTypeName As String = String.Empty

      With pReader
        If .ReadBoolean() Then
          Return Nothing
        End If

        lTypeIndicator = CType(.ReadByte, TypeIndicator)

        Select Case lTypeIndicator
          Case TypeIndicator.RootEntityType
            lTypeName = .ReadString()
            lEntityId = New Guid(.ReadBytes(16))
            Return ReadEntityFromCacheOrDatabase(lTypeName, lEntityId)
          Case TypeIndicator.ComponentEntityType
            Return ReadEntity(pReader, False)
          Case Else
            Return ReadNonReferenceEntityPropertyValue(lTypeIndicator, pReader, pParameters)
        End Select
      End With
    End Function

    ''' <summary>
    ''' List layout: list name, TypeIndicator byte, Int32 item count, then for each item a null flag
    ''' followed by either a root reference or an inline component.
    ''' </summary>
    Private Sub ReadEntityChildEntityList(pReader As BinaryReader, pEntity As AbstractEntity)
      Dim lEntity As AbstractEntity = Nothing
      Dim lEntityId As Guid = Guid.Empty
      Dim lEntityTypeName As String = String.Empty
      Dim lEntityListInstance As IAbstractEntityList = Nothing
      Dim lEntityList As ChildAbstractEntityList = Nothing
      Dim lEntityCount As Integer = Integer.MinValue
      Dim lListTypeName As String = String.Empty
      Dim lListTypeIndicator As TypeIndicator = TypeIndicator.ByteType
      Dim lComponentIdList As New List(Of Guid)
      Dim lComponentList As New List(Of AbstractComponentEntity)

      With pReader
        lListTypeName = .ReadString()
        lListTypeIndicator = CType(.ReadByte, TypeIndicator)
        lEntityCount = .ReadInt32

        Select Case lListTypeIndicator
          Case TypeIndicator.RootEntityType
            lEntityList = New ChildAbstractEntityList(lListTypeName, True)
          Case TypeIndicator.ComponentEntityType
            lEntityList = New ChildAbstractEntityList(lListTypeName, False)
        End Select

        ' The list is attached to the entity before its items are read, and items are added
        ' through the Entities instance afterwards.
        pEntity.SetChildEntityList(lEntityList)

        lEntityListInstance = lEntityList.Entities

        Select Case lListTypeIndicator
          Case TypeIndicator.RootEntityType
            ' Root lists keep null items as Nothing placeholders, so positions match the stored
            ' order.
            For lIndex As Integer = 1 To lEntityCount
              If .ReadBoolean() Then
                lEntityListInstance.Add(Nothing)
              Else
                lEntityTypeName = .ReadString()
                lEntityId = New Guid(.ReadBytes(16))
                lEntity = ReadEntityFromCacheOrDatabase(lEntityTypeName, lEntityId)
                lEntityListInstance.Add(lEntity)
              End If
            Next
          Case TypeIndicator.ComponentEntityType
            For lIndex As Integer = 1 To lEntityCount
              If .ReadBoolean() Then
                lComponentList.Add(Nothing)
              Else
                lComponentList.Add(DirectCast(ReadEntity(pReader, False), AbstractComponentEntity))
              End If
            Next

            ' Component lists drop nulls. For example, stored items [A, null, B] give a list of A
            ' and B with count 2. A component whose id was already seen in this list gets a new
            ' Guid, so ids stay distinct within the list.
            For Each currentComponent In lComponentList
              If currentComponent IsNot Nothing Then
                If lComponentIdList.Contains(currentComponent.Id) Then
                  currentComponent.Id = Guid.NewGuid
                End If
                lComponentIdList.Add(currentComponent.Id)
                lEntityListInstance.Add(currentComponent)
              End If
            Next
        End Select
      End With
    End Sub

    ''' <summary>
    ''' The writer is disposed before ToArray so its buffered output reaches the stream.
    ''' MemoryStream.ToArray still works after the stream has been closed.
    ''' </summary>
    Private Function WriteEntity(pEntity As AbstractRootEntity) As Byte()
      Using lStream As New MemoryStream
        Using lWriter As BinaryWriter = New BinaryWriter(lStream)
          WriteEntity(pEntity, lWriter)
        End Using
        Return lStream.ToArray()
      End Using
    End Function

    ''' <summary>
    ''' Writes the exact layout that ReadEntity(BinaryReader, ...) reads. Both counts are Integer
    ''' and therefore written as the Int32 values the reader expects.
    ''' </summary>
    Private Sub WriteEntity(pEntity As AbstractEntity, pWriter As BinaryWriter)
      Dim lProperties As IEnumerable(Of AbstractEntityProperty) = Nothing
      Dim lEntityLists As IEnumerable(Of ChildAbstractEntityList) = Nothing

      With pWriter
        .Write(pEntity.Id.ToByteArray)
        .Write(pEntity.EntityTypeName)

        lProperties = pEntity.GetProperties()
        .Write(lProperties.Count)
        For Each currentProperty In lProperties
          WriteEntityProperty(currentProperty, pWriter)
        Next

        lEntityLists = pEntity.GetChildEntityLists()
        .Write(lEntityLists.Count)
        For Each currentEntityList In lEntityLists
          WriteChildEntityList(currentEntityList, pWriter)
        Next
      End With
    End Sub

    Private Sub WriteEntityProperty(pProperty As AbstractEntityProperty, pWriter As BinaryWriter)
      pWriter.Write(pProperty.Name)
      WriteEntityPropertyValue(pProperty.Value, pWriter)
    End Sub

    ''' <summary>
    ''' Mirrors ReadEntityPropertyValue. A root entity is written only as type name and id, so its
    ''' own content must be persisted separately. A component is written in full, inline.
    ''' </summary>
    Protected Overrides Sub WriteEntityPropertyValue(pValue As Object, pWriter As BinaryWriter)
      With pWriter
        If pValue Is Nothing Then
          .Write(True)
          Return
        Else
          .Write(False)
        End If

        If TypeOf pValue Is AbstractEntity Then
          If TypeOf pValue Is AbstractRootEntity Then
            .Write(CByte(TypeIndicator.RootEntityType))
            .Write(DirectCast(pValue, AbstractRootEntity).EntityTypeName)
            .Write(DirectCast(pValue, AbstractRootEntity).Id.ToByteArray)
            Return
          Else
            .Write(CByte(TypeIndicator.ComponentEntityType))
            WriteEntity(CType(pValue, AbstractEntity), pWriter)
            Return
          End If
        Else
          WriteNonReferenceEntityPropertyValue(pValue, pWriter)
        End If
      End With
    End Sub

    ''' <summary>
    ''' Whether the list holds root references or inline components is decided by whether Entities
    ''' is an AbstractRootEntityList. That choice is stored as the indicator byte the reader
    ''' switches on.
    ''' </summary>
    Private Sub WriteChildEntityList(pChildEntityList As ChildAbstractEntityList, pWriter As BinaryWriter)
      With pWriter
        .Write(pChildEntityList.Name)
        If TypeOf pChildEntityList.Entities Is AbstractRootEntityList Then
          .Write(CByte(TypeIndicator.RootEntityType))
        Else
          .Write(CByte(TypeIndicator.ComponentEntityType))
        End If
        .Write(pChildEntityList.Entities.Count)
        If TypeOf pChildEntityList.Entities Is AbstractRootEntityList Then
          For Each currentEntity In pChildEntityList.Entities
            If currentEntity Is Nothing Then
              .Write(True)
            Else
              .Write(False)
              .Write(currentEntity.EntityTypeName)
              .Write(currentEntity.Id.ToByteArray)
            End If
          Next
          Return
        Else
          For Each currentEntity In pChildEntityList.Entities
            If currentEntity Is Nothing Then
              .Write(True)
            Else
              .Write(False)
              WriteEntity(CType(currentEntity, AbstractEntity), pWriter)
            End If
          Next
          Return
        End If
      End With
    End Sub

    ''' <summary>
    ''' Renames a type everywhere. Referencing root entities are loaded first, then the three tables
    ''' are updated, then those entities are saved again so their blobs carry the new names. Only
    ''' the final PersistEntity calls run inside their own transactions.
    ''' </summary>
    Friend Sub ChangeTypeName(pFromTypeName As String, pToTypeName As String)
      Dim lReferencingRootEntityId As Guid = Guid.Empty
      Dim lReferencingRootEntityType As String = String.Empty
      Dim lReferencingRootEntities As New List(Of AbstractRootEntity)
      Dim lIndexList As New List(Of Guid)

      Using lCommand As SQLiteCommand = GetCommand("SELECT DISTINCT [ReferencingRootEntityId], [ReferencingRootEntityType] FROM [Reference] WHERE [ReferencedEntityType]=@ReferencedEntityType")
        With lCommand
          .Parameters.AddWithValue("ReferencedEntityType", pFromTypeName)

          Using lReader As SQLiteDataReader = .ExecuteReader()
            With lReader
              While .Read
                lReferencingRootEntityId = New Guid(.Item("ReferencingRootEntityId").ToString())
                lReferencingRootEntityType = .Item("ReferencingRootEntityType").ToString()
                ' Referrers are loaded before any rename, while their stored type names still
                ' match the values in the Reference table.
                lReferencingRootEntities.Add(ReadEntityFromDatabase(lReferencingRootEntityType, lReferencingRootEntityId))
              End While
            End With
          End Using
        End With
      End Using
      Server.Services.Metrics.Monitoring.Instance.IncrementDbSelectOperation("Reference")

      ' The in-memory rename covers the referrer's own type and the type of each entity it
      ' references. Re-serializing then writes the new name into the root references inside the
      ' blob.
      For Each currentEntity In lReferencingRootEntities
        If currentEntity.EntityTypeName = pFromTypeName Then
          currentEntity.EntityTypeName = pToTypeName
        End If
        For Each currentReference In currentEntity.GetReferences()
          If currentReference.ReferencedEntity.EntityTypeName = pFromTypeName Then
            currentReference.ReferencedEntity.EntityTypeName = pToTypeName
          End If
        Next
      Next

      Using lCommand As SQLiteCommand = GetCommand("UPDATE [Reference] SET [ReferencingRootEntityType]=@NewTypeName WHERE [ReferencingRootEntityType]=@OldTypeName")
        With lCommand
          .Parameters.AddWithValue("NewTypeName", pToTypeName)
          .Parameters.AddWithValue("OldTypeName", pFromTypeName)
          .ExecuteNonQuery()
        End With
      End Using
      Server.Services.Metrics.Monitoring.Instance.IncrementDbUpdateOperation("Reference")

      Using lCommand As SQLiteCommand = GetCommand("UPDATE [Reference] SET [ReferencedEntityType]=@NewTypeName WHERE [ReferencedEntityType]=@OldTypeName")
        With lCommand
          .Parameters.AddWithValue("NewTypeName", pToTypeName)
          .Parameters.AddWithValue("OldTypeName", pFromTypeName)
          .ExecuteNonQuery()
        End With
      End Using
      Server.Services.Metrics.Monitoring.Instance.IncrementDbUpdateOperation("Reference")

      ' Entity rows are renamed before re-saving. PersistEntity matches on id and type, so a
      ' referrer whose own type changed is then found and updated rather than inserted again.
      Using lCommand As SQLiteCommand = GetCommand("UPDATE [Entity] SET [Type]=@NewTypeName WHERE [Type]=@OldTypeName")
        With lCommand
          .Parameters.AddWithValue("NewTypeName", pToTypeName)
          .Parameters.AddWithValue("OldTypeName", pFromTypeName)
          .ExecuteNonQuery()
        End With
      End Using
      Server.Services.Metrics.Monitoring.Instance.IncrementDbUpdateOperation("Entity")

      For Each currentEntity In lReferencingRootEntities
        PersistEntity(currentEntity)
      Next
    End Sub

    ''' <summary>
    ''' Returns the referrers reached transitively through cascaded-deletion references. The
    ''' starting entity is not included.
    ''' </summary>
    Private Function GetCascadedDeletedEntities(pEntity As AbstractRootEntity) As AbstractRootEntityList
      Dim lEntities As New AbstractRootEntityList

      CollectCascadedDeletedEntities(pEntity, lEntities)

      Return lEntities
    End Function

    ''' <summary>
    ''' Depth-first walk. The Contains check skips ids already collected, so an entity reached by
    ''' two paths is added once and each branch is expanded only once.
    ''' </summary>
    Private Sub CollectCascadedDeletedEntities(pEntity As AbstractRootEntity, pCascadedDeletedEntities As AbstractRootEntityList)
      Dim lReferencingEntityId As Guid = Guid.Empty

      Using lCommand As SQLiteCommand = GetCommand("SELECT [ReferencingRootEntityId], [ReferencingRootEntityType] FROM [Reference] WHERE [ReferencedEntityId]=@ReferencedEntityId AND [CascadedDeletion]=@True")
        With lCommand
          .Parameters.AddWithValue("ReferencedEntityId", pEntity.Id.ToString)
          .Parameters.AddWithValue("True", True)
          Using lReader As SQLiteDataReader = .ExecuteReader()
            With lReader
              While .Read
                lReferencingEntityId = New Guid(.Item("ReferencingRootEntityId").ToString())
                If Not pCascadedDeletedEntities.Contains(lReferencingEntityId) Then
                  pCascadedDeletedEntities.Add(ReadEntityFromCacheOrDatabase(.Item("ReferencingRootEntityType").ToString(), lReferencingEntityId))
                  CollectCascadedDeletedEntities(pCascadedDeletedEntities.Last, pCascadedDeletedEntities)
                End If
              End While
            End With
          End Using
        End With
        Server.Services.Metrics.Monitoring.Instance.IncrementDbSelectOperation("Reference")
      End Using
    End Sub

    ''' <summary>
    ''' Runs the given statement as-is inside a write context, without a transaction of its own.
    ''' </summary>
    Friend Sub ExecuteSql(pSql As String)
      Using CreateWriteContext()
        Using lCommand As SQLiteCommand = GetCommand(pSql)
          lCommand.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Cached instances belong to one open session of the database file, so the cache is emptied
    ''' whenever the file is opened or closed.
    ''' </summary>
    Protected Overrides Sub OnOpen()
      Me.ReadCache.Clear()
    End Sub

    Protected Overrides Sub OnClose()
      Me.ReadCache.Clear()
    End Sub

    Friend Overloads Sub BeginTransaction()
      MyBase.BeginTransaction()
    End Sub

    Friend Overloads Sub CommitTransaction()
      MyBase.CommitTransaction()
    End Sub

    ''' <summary>
    ''' A failing rollback is written to the console and ignored. The exception that callers rethrow
    ''' after calling this method therefore still surfaces.
    ''' </summary>
    Friend Overloads Sub RollbackTransaction()
      Try
        MyBase.RollbackTransaction()
      Catch ex As Exception
        Console.WriteLine("Ignoring rollback transaction error " & ex.ToString)
      End Try
    End Sub
  End Class
End Namespace
