' Stores entity data in an SQLite file and gives derived repositories the shared plumbing:
' per-thread connection and transaction handling, locking contexts, index and reference rows, and
' a tagged binary format for property values. Each context takes a lock on the repository and then
' opens the connection. Open and Close, like BeginTransaction and CommitTransaction, are reference
' counted per thread, so nested calls share one connection and one transaction until the outermost
' level closes or commits. Commands from GetCommand pick up whatever connection and transaction
' the current thread holds. Derived classes supply ReadEntityPropertyValue and
' WriteEntityPropertyValue, which the non-reference read and write methods call back into for
' array and list items.
Imports System.Data.SQLite
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Services.Metrics
Imports QuabeTor.Server.Text

Namespace Persistency
  Friend MustInherit Class RepositoryBase
    ''' <summary>
    ''' Tag byte written before each persisted property value so the reader knows how to decode the
    ''' bytes after it. The numbers end up in data files, so changing an existing member's value
    ''' would make stored data decode as another type.
    ''' </summary>
    Protected Enum TypeIndicator As Byte
      ByteType = 0
      BooleanType = 1
      Int16Type = 2
      Int32Type = 3
      Int64Type = 4
      SingleType = 5
      DoubleType = 6
      DecimalType = 7
      StringType = 8
      GuidType = 9
      DateTimeType = 10
      TimeSpanType = 11
      ImageType = 12
      ColorType = 13
      JsonObjectType = 14
      RootEntityType = 30
      ComponentEntityType = 31
      ByteArrayType = 40
      ArrayType = 41
      ObjectListType = 42
      NotificationCollectionType = 43
    End Enum

    ''' <summary>
    ''' Connection state lives per thread and is shared by every RepositoryBase instance used on
    ''' that thread. The initializers only run on the thread that initializes the class, but other
    ''' threads still start at Nothing and 0 because those are the type defaults.
    ''' </summary>
    <ThreadStatic>
    Private Shared m_Connection As SQLiteConnection = Nothing
    <ThreadStatic>
    Private Shared m_ConnectionTokenCount As Integer = 0
    <ThreadStatic>
    Private Shared m_Transaction As SQLiteTransaction = Nothing
    <ThreadStatic>
    Private Shared m_TransactionTokenCount As Integer = 0

    Private _FilePath As String = String.Empty
    ''' <summary>
    ''' Held exclusively by write contexts, so writers on this instance run one at a time; recursion
    ''' lets a thread that already holds it open nested write contexts.
    ''' </summary>
    Private _WriteLock As New ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion)
    ''' <summary>
    ''' Shared by read contexts and held exclusively by commit contexts, so a commit waits for
    ''' running reads and blocks new ones, while writes under WriteLock are not excluded by it.
    ''' </summary>
    Private _CommitLock As New ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion)

    ''' <summary>
    ''' Holds only the twelve scalar types listed in the shared constructor; array elements must be
    ''' one of them.
    ''' </summary>
    Private Shared _TypeIndicatorsByType As Dictionary(Of Type, TypeIndicator)
    Private Shared _TypesByTypeIndicator As New Dictionary(Of TypeIndicator, Type)

    ''' <summary>
    ''' Called back for each array and object list item, so items go through the same dispatch as
    ''' top-level values.
    ''' </summary>
    Protected MustOverride Function ReadEntityPropertyValue(pReader As BinaryReader, pParameters As Dictionary(Of String, Object)) As Object
    Protected MustOverride Sub WriteEntityPropertyValue(pValue As Object, pWriter As BinaryWriter)

    Protected ReadOnly Property FilePath As String
      Get
        Return Me._FilePath
      End Get
    End Property

    Private ReadOnly Property WriteLock As ReaderWriterLockSlim
      Get
        Return Me._WriteLock
      End Get
    End Property

    Private ReadOnly Property CommitLock As ReaderWriterLockSlim
      Get
        Return Me._CommitLock
      End Get
    End Property

    Private Shared ReadOnly Property TypeIndicatorsByType As Dictionary(Of Type, TypeIndicator)
      Get
        Return RepositoryBase._TypeIndicatorsByType
      End Get
    End Property

    Private Shared ReadOnly Property TypesByTypeIndicator As Dictionary(Of TypeIndicator, Type)
      Get
        Return RepositoryBase._TypesByTypeIndicator
      End Get
    End Property

    ''' <summary>
    ''' Accessor over the thread-static field: it returns the current thread's connection, not one
    ''' owned by this instance.
    ''' </summary>
    Public Property Connection As SQLiteConnection
      Get
        Return RepositoryBase.m_Connection
      End Get
      Set(value As SQLiteConnection)
        RepositoryBase.m_Connection = value
      End Set
    End Property

    Private Property ConnectionTokenCount As Integer
      Get
        Return RepositoryBase.m_ConnectionTokenCount
      End Get
      Set(value As Integer)
        RepositoryBase.m_ConnectionTokenCount = value
      End Set
    End Property

    Private Property Transaction As SQLiteTransaction
      Get
        Return RepositoryBase.m_Transaction
      End Get
      Set(value As SQLiteTransaction)
        RepositoryBase.m_Transaction = value
      End Set
    End Property

    Private Property TransactionTokenCount As Integer
      Get
        Return RepositoryBase.m_TransactionTokenCount
      End Get
      Set(value As Integer)
        RepositoryBase.m_TransactionTokenCount = value
      End Set
    End Property

    ''' <summary>
    ''' The path is kept as given and only turned into a native path when a connection is opened.
    ''' </summary>
    Friend Sub New(pFilePath As String)
      Me._FilePath = pFilePath
    End Sub

    Shared Sub New()
      RepositoryBase._TypeIndicatorsByType = New Dictionary(Of Type, TypeIndicator) From {
        {GetType(Byte), TypeIndicator.ByteType},
        {GetType(Boolean), TypeIndicator.BooleanType},
        {GetType(Int16), TypeIndicator.Int16Type},
        {GetType(Int32), TypeIndicator.Int32Type},
        {GetType(Int64), TypeIndicator.Int64Type},
        {GetType(Single), TypeIndicator.SingleType},
        {GetType(Double), TypeIndicator.DoubleType},
        {GetType(Decimal), TypeIndicator.DecimalType},
        {GetType(String), TypeIndicator.StringType},
        {GetType(Guid), TypeIndicator.GuidType},
        {GetType(DateTime), TypeIndicator.DateTimeType},
        {GetType(TimeSpan), TypeIndicator.TimeSpanType}
      }

      ' The reverse map is built from the forward one so the two stay exact inverses; a duplicate
      ' indicator would make Add throw during type initialization.
      For Each vPair In RepositoryBase.TypeIndicatorsByType
        RepositoryBase.TypesByTypeIndicator.Add(vPair.Value, vPair.Key)
      Next
    End Sub

    ''' <summary>
    ''' Each context constructor acquires its lock and opens the connection at once, so these belong
    ''' in Using blocks whose end releases both.
    ''' </summary>
    Protected Function CreateWriteContext() As RepositoryWriteContext
      Return New RepositoryWriteContext(Me)
    End Function

    Protected Function CreateCommitContext() As RepositoryCommitContext
      Return New RepositoryCommitContext(Me)
    End Function

    Protected Function CreateReadContext() As RepositoryReadContext
      Return New RepositoryReadContext(Me)
    End Function

    ''' <summary>
    ''' Friend so code outside the derived repositories can hold the write lock across several
    ''' calls; it wraps a RepositoryWriteContext.
    ''' </summary>
    Friend Function CreateExclusiveWriteContext() As RepositoryExclusiveWriteContext
      Return New RepositoryExclusiveWriteContext(Me)
    End Function

    Friend Sub Optimize()
      ' The context has already opened the connection, so this Open only raises the count and
      ' reuses it; the Close in Finally keeps the count balanced.
      Using Me.CreateWriteContext()
        Me.Open()

        Try
          Me.GetCommand("VACUUM;").ExecuteNonQuery()
        Finally
          Me.Close()
        End Try
      End Using
    End Sub

    Friend Function GetVersionNumber() As Long
      Using Me.CreateReadContext()
        Me.Open()

        Try
          Monitoring.Instance.IncrementDbSelectOperation("Meta")
          ' If Meta has no row the scalar is Nothing, which CLng turns into 0.
          Return CLng(Me.GetCommand("SELECT [Version] FROM [Meta]").ExecuteScalar())
        Finally
          Me.Close()
        End Try
      End Using
    End Function

    Friend Sub SetVersionNumber(pNumber As Long)
      Using Me.CreateWriteContext()
        Me.Open()

        Try
          ' There is no WHERE clause, so every row of Meta gets the number.
          With Me.GetCommand("UPDATE [Meta] SET [Version]=@Version")
            .Parameters.AddWithValue("Version", pNumber)
            .ExecuteNonQuery()

            Monitoring.Instance.IncrementDbUpdateOperation("Meta")
          End With
        Finally
          Me.Close()
        End Try
      End Using
    End Sub

    ''' <summary>
    ''' Turns an index value into invariant-culture text so the stored form does not depend on the
    ''' server's locale. Nothing becomes an empty string, so it indexes the same as String.Empty.
    ''' Enums are stored by their underlying number, dates and time spans as tick counts, so
    ''' TimeSpan.FromSeconds(1) becomes 10000000. Any type not listed throws.
    ''' </summary>
    Protected Overridable Function ConvertToIndexValue(pValue As Object) As String
      If pValue Is Nothing Then
        Return String.Empty
      End If

      If pValue.GetType().IsEnum Then
        ' ChangeType yields the underlying integer, which is then converted to text, so a member
        ' with value 3 is stored as 3 whatever its name.
        Return CType(Convert.ChangeType(pValue, pValue.GetType.GetEnumUnderlyingType), String)
      End If

      Select Case pValue.GetType()
        Case GetType(Byte)
          Return DirectCast(pValue, Byte).ToString(CultureInfo.InvariantCulture)
        Case GetType(Boolean)
          Return DirectCast(pValue, Boolean).ToString(CultureInfo.InvariantCulture)
        Case GetType(Int16)
          Return DirectCast(pValue, Int16).ToString(CultureInfo.InvariantCulture)
        Case GetType(Int32)
          Return DirectCast(pValue, Int32).ToString(CultureInfo.InvariantCulture)
        Case GetType(Int64)
          Return DirectCast(pValue, Int64).ToString(CultureInfo.InvariantCulture)
        Case GetType(Single)
          Return DirectCast(pValue, Single).ToString(CultureInfo.InvariantCulture)
        Case GetType(Double)
          Return DirectCast(pValue, Double).ToString(CultureInfo.InvariantCulture)
        Case GetType(Decimal)
          Return DirectCast(pValue, Decimal).ToString(CultureInfo.InvariantCulture)
        Case GetType(String)
          Return DirectCast(pValue, String)
        Case GetType(Guid)
          Return DirectCast(pValue, Guid).ToString()
        Case GetType(DateTime)
          Return DirectCast(pValue, DateTime).Ticks.ToString(CultureInfo.InvariantCulture)
        Case GetType(NeutralDateTime)
          ' The three wrapper types index by the ticks of their Value, so they share one key space
          ' with plain DateTime.
          Return DirectCast(pValue, NeutralDateTime).Value.Ticks.ToString(CultureInfo.InvariantCulture)
        Case GetType(NeutralDayDateTime)
          Return DirectCast(pValue, NeutralDayDateTime).Value.Ticks.ToString(CultureInfo.InvariantCulture)
        Case GetType(NeutralMinuteDateTime)
          Return DirectCast(pValue, NeutralMinuteDateTime).Value.Ticks.ToString(CultureInfo.InvariantCulture)
        Case GetType(TimeSpan)
          Return DirectCast(pValue, TimeSpan).Ticks.ToString(CultureInfo.InvariantCulture)
        Case Else
          Throw New Exception($"The type '{pValue.GetType().Name}' cannot be used for indices.")
      End Select
    End Function

    Protected Sub InsertIndex(pEntityId As Guid,
                              pContainer As String,
                              pValue As Object)
      ' VALUES is positional, so the Index table's columns must be EntityId, Container and Value
      ' in this order.
      Using vCommand As SQLiteCommand = Me.GetCommand("INSERT INTO [Index] VALUES (@EntityId, @Container, @Value)")
        With vCommand
          ' Entity ids are stored as text in the default hyphenated Guid format, so queries on
          ' EntityId must compare against the same form.
          .Parameters.AddWithValue("EntityId", pEntityId.ToString)
          .Parameters.AddWithValue("Container", pContainer)
          .Parameters.AddWithValue("Value", Me.ConvertToIndexValue(pValue))

          .ExecuteNonQuery()
        End With
      End Using

      Monitoring.Instance.IncrementDbInsertOperation("Index")
    End Sub

    Protected Sub DeleteIndex(pEntityId As Guid,
                              pContainer As String)
      ' Removes every row for this entity and container, however many values were inserted for it.
      Using vCommand As SQLiteCommand = Me.GetCommand("DELETE FROM [Index] WHERE [EntityId]=@EntityId AND [Container]=@Container")
        With vCommand
          .Parameters.AddWithValue("EntityId", pEntityId.ToString)
          .Parameters.AddWithValue("Container", pContainer)

          .ExecuteNonQuery()
          Monitoring.Instance.IncrementDbDeleteOperation("Index")
        End With
      End Using
    End Sub

    Protected Sub DeleteIndices(pEntityId As Guid)
      Using vCommand As SQLiteCommand = Me.GetCommand("DELETE FROM [Index] WHERE [EntityId]=@EntityId")
        With vCommand
          .Parameters.AddWithValue("EntityId", pEntityId.ToString)

          .ExecuteNonQuery()
          Monitoring.Instance.IncrementDbDeleteOperation("Index")
        End With
      End Using
    End Sub

    Protected Sub InsertReference(pReferencingRootEntityId As Guid,
                                  pReferencingRootEntityTypeName As String,
                                  pReferencingEntityId As Guid,
                                  pReferencingEntityTypeName As String,
                                  pReferenceContainer As String,
                                  pReferencedEntityId As Guid,
                                  pReferencedEntityTypeName As String,
                                  pCascadedDeletion As Boolean,
                                  pCascadedRemoval As Boolean)
      Using vCommand As SQLiteCommand = Me.GetCommand("INSERT INTO [Reference] (ReferencingRootEntityId, ReferencingRootEntityType, ReferencingEntityId, ReferencingEntityType, ReferenceContainer, ReferencedEntityId, ReferencedEntityType, CascadedDeletion, CascadedRemoval) VALUES (@ReferencingRootEntityId, @ReferencingRootEntityType, @ReferencingEntityId, @ReferencingEntityType, @ReferenceContainer, @ReferencedEntityId, @ReferencedEntityType, @CascadedDeletion, @CascadedRemoval)")
        With vCommand
          .Parameters.AddWithValue("ReferencingRootEntityId", pReferencingRootEntityId.ToString)
          .Parameters.AddWithValue("ReferencingRootEntityType", pReferencingRootEntityTypeName)
          .Parameters.AddWithValue("ReferencingEntityId", pReferencingEntityId.ToString)
          .Parameters.AddWithValue("ReferencingEntityType", pReferencingEntityTypeName)
          .Parameters.AddWithValue("ReferenceContainer", pReferenceContainer)
          .Parameters.AddWithValue("ReferencedEntityId", pReferencedEntityId.ToString)
          .Parameters.AddWithValue("ReferencedEntityType", pReferencedEntityTypeName)
          .Parameters.AddWithValue("CascadedDeletion", pCascadedDeletion)
          .Parameters.AddWithValue("CascadedRemoval", pCascadedRemoval)

          .ExecuteNonQuery()
          Monitoring.Instance.IncrementDbInsertOperation("Reference")
        End With
      End Using
    End Sub

    Protected Sub DeleteReferences(pReferencingEntityId As Guid)
      ' Matches on ReferencingRootEntityId, so every reference row recorded under that root is
      ' removed, including rows whose ReferencingEntityId is a different entity.
      Using vCommand As SQLiteCommand = Me.GetCommand("DELETE FROM [Reference] WHERE [ReferencingRootEntityId]=@EntityId")
        With vCommand
          .Parameters.AddWithValue("EntityId", pReferencingEntityId.ToString)

          .ExecuteNonQuery()
          Monitoring.Instance.IncrementDbDeleteOperation("Reference")
        End With
      End Using
    End Sub

    ''' <summary>
    ''' Decodes one value whose tag the caller has already read, unlike the writer below, which
    ''' writes the tag itself. Fixed-size types read straight from the stream, while images and byte
    ''' arrays read a 32-bit length first.
    ''' </summary>
    Protected Function ReadNonReferenceEntityPropertyValue(pTypeIndicator As TypeIndicator, pReader As BinaryReader, pParameters As Dictionary(Of String, Object)) As Object
      Dim vStringValue As String = String.Empty
      Dim vObjectListValue As ObjectList = Nothing
      Dim vLength As Integer = Integer.MinValue
      Dim vArrayValues As List(Of Object) = Nothing
      Dim vItemType As Type = Nothing

      With pReader
        Select Case pTypeIndicator
          Case TypeIndicator.ByteType : Return .ReadByte
          Case TypeIndicator.BooleanType : Return .ReadBoolean
          Case TypeIndicator.Int16Type : Return .ReadInt16
          Case TypeIndicator.Int32Type : Return .ReadInt32
          Case TypeIndicator.Int64Type : Return .ReadInt64
          Case TypeIndicator.SingleType : Return .ReadSingle
          Case TypeIndicator.DoubleType : Return .ReadDouble
          Case TypeIndicator.DecimalType : Return .ReadDecimal
          Case TypeIndicator.StringType : Return .ReadString
          Case TypeIndicator.GuidType : Return New Guid(.ReadBytes(16))
          ' Kind is always Unspecified, and values written from the Neutral wrapper types come
          ' back here as plain DateTime because they share this tag.
          Case TypeIndicator.DateTimeType : Return New DateTime(.ReadInt64, DateTimeKind.Unspecified)
          Case TypeIndicator.TimeSpanType : Return TimeSpan.FromTicks(.ReadInt64)
          Case TypeIndicator.ImageType
            vLength = .ReadInt32
            Return ImageSupporter.ConvertToImage(.ReadBytes(vLength))
          Case TypeIndicator.ColorType : Return Color.FromArgb(.ReadInt32)
          Case TypeIndicator.ByteArrayType
            vLength = .ReadInt32
            Return .ReadBytes(vLength)
          Case TypeIndicator.ArrayType
            vArrayValues = New List(Of Object)
            ' The element tag picks the element type of the resulting array; a tag outside the
            ' twelve scalar types throws KeyNotFoundException.
            vItemType = RepositoryBase.TypesByTypeIndicator(CType(.ReadByte, TypeIndicator))

            ' The upper bound is read once before the first pass, so the count comes off the
            ' stream ahead of the items; a count of 0 skips the loop and yields an empty array.
            For vCounter As Integer = 1 To .ReadInt32
              ' The derived reader must consume each item exactly as WriteEntityPropertyValue
              ' wrote it, or every later read is misaligned.
              vArrayValues.Add(Me.ReadEntityPropertyValue(pReader, pParameters))
            Next

            Return DataSupporter.ConvertToArray(vArrayValues, vItemType)
          Case TypeIndicator.ObjectListType
            vObjectListValue = New ObjectList()

            For vCounter As Integer = 1 To .ReadInt32
              vObjectListValue.Add(Me.ReadEntityPropertyValue(pReader, pParameters))
            Next

            Return vObjectListValue
          Case TypeIndicator.NotificationCollectionType
            Return NotificationCollection.Deserialize(pReader)
          Case TypeIndicator.JsonObjectType
            vStringValue = pReader.ReadString
            ' An empty string decodes to a new empty JsonObject instead of being parsed.
            If vStringValue = String.Empty Then Return New Json.JsonObject
            Return Json.JsonObject.FromJsonString(vStringValue)
          Case Else
            Throw New Exception($"The type indicator '{pTypeIndicator.ToString()}' is not valid in a persisted property value.")
        End Select
      End With
    End Function

    ''' <summary>
    ''' Writes a tag byte and then the payload; pValue must not be Nothing, since its runtime type
    ''' drives every branch. For example, an Int32 array holding 5 and 7 becomes tag 41, element tag
    ''' 3, the 32-bit length 2, and then each item as written by WriteEntityPropertyValue.
    ''' </summary>
    Protected Sub WriteNonReferenceEntityPropertyValue(pValue As Object, pWriter As BinaryWriter)
      Dim vImageBytes As Byte() = Nothing

      With pWriter
        ' Byte arrays are kept out of this branch so they take the ByteArrayType path: one length
        ' and the raw bytes, instead of one tagged item per byte.
        If pValue.GetType.IsArray AndAlso pValue.GetType IsNot GetType(String) AndAlso pValue.GetType IsNot GetType(Byte()) Then
          .Write(TypeIndicator.ArrayType)
          ' An element type outside the twelve scalar types throws KeyNotFoundException here,
          ' after the ArrayType tag has already been written.
          .Write(RepositoryBase.TypeIndicatorsByType(pValue.GetType.GetElementType))
          .Write(DirectCast(pValue, Array).Length)

          For Each vItem In DirectCast(pValue, Array)
            Me.WriteEntityPropertyValue(vItem, pWriter)
          Next
        ElseIf TypeOf pValue Is Image Then
          ' Images are always re-encoded as PNG, whatever their source format, and stored with a
          ' byte-count prefix.
          vImageBytes = ImageSupporter.ConvertToBytes(CType(pValue, Image), Imaging.ImageFormat.Png)
          .Write(TypeIndicator.ImageType)
          .Write(vImageBytes.Length)
          .Write(vImageBytes)
        Else
          ' Matches the exact runtime type, so a derived type of any listed type falls through to
          ' the exception.
          Select Case pValue.GetType
            Case GetType(Byte)
              .Write(TypeIndicator.ByteType)
              .Write(CType(pValue, Byte))
            Case GetType(Boolean)
              .Write(TypeIndicator.BooleanType)
              .Write(CType(pValue, Boolean))
            Case GetType(Int16)
              .Write(TypeIndicator.Int16Type)
              .Write(CType(pValue, Int16))
            Case GetType(Int32)
              .Write(TypeIndicator.Int32Type)
              .Write(CType(pValue, Int32))
            Case GetType(Int64)
              .Write(TypeIndicator.Int64Type)
              .Write(CType(pValue, Int64))
            Case GetType(Single)
              .Write(TypeIndicator.SingleType)
              .Write(CType(pValue, Single))
            Case GetType(Double)
              .Write(TypeIndicator.DoubleType)
              .Write(CType(pValue, Double))
            Case GetType(Decimal)
              .Write(TypeIndicator.DecimalType)
              .Write(CType(pValue, Decimal))
            Case GetType(String)
              .Write(TypeIndicator.StringType)
              .Write(CType(pValue, String))
            Case GetType(Guid)
              .Write(TypeIndicator.GuidType)
              .Write(CType(pValue, Guid).ToByteArray)
            Case GetType(DateTime)
              .Write(TypeIndicator.DateTimeType)
              .Write(CType(pValue, DateTime).Ticks)
            ' The wrapper types are stored under DateTimeType, so reading returns a DateTime and
            ' the wrapper type is not kept.
            Case GetType(NeutralDateTime)
              .Write(TypeIndicator.DateTimeType)
              .Write(CType(pValue, NeutralDateTime).Value.Ticks)
            Case GetType(NeutralDayDateTime)
              .Write(TypeIndicator.DateTimeType)
              .Write(CType(pValue, NeutralDayDateTime).Value.Ticks)
            Case GetType(NeutralMinuteDateTime)
              .Write(TypeIndicator.DateTimeType)
              .Write(CType(pValue, NeutralMinuteDateTime).Value.Ticks)
            Case GetType(TimeSpan)
              .Write(TypeIndicator.TimeSpanType)
              .Write(CType(pValue, TimeSpan).Ticks)
            Case GetType(Color)
              .Write(TypeIndicator.ColorType)
              .Write(CType(pValue, Color).ToArgb)
            Case GetType(Byte())
              .Write(TypeIndicator.ByteArrayType)
              .Write(CType(pValue, Byte()).Length)
              .Write(CType(pValue, Byte()))
            Case GetType(ObjectList)
              .Write(TypeIndicator.ObjectListType)
              .Write(CType(pValue, ObjectList).Count)

              For Each vItem In CType(pValue, ObjectList)
                Me.WriteEntityPropertyValue(vItem, pWriter)
              Next
            Case GetType(NotificationCollection)
              .Write(TypeIndicator.NotificationCollectionType)
              CType(pValue, NotificationCollection).Serialize(pWriter)
            Case GetType(Json.JsonObject)
              .Write(TypeIndicator.JsonObjectType)
              .Write(CType(pValue, Json.JsonObject).ToJsonString())
            Case Else
              Throw New Exception($"A value of type '{pValue.GetType.Name}' cannot be persisted as a property value.")
          End Select
        End If
      End With
    End Sub

    ''' <summary>
    ''' Only the first Open on a thread builds the connection and runs setup; nested calls just
    ''' raise the count. The count goes up before the connection is created, so a failure here still
    ''' needs a matching Close, which the contexts make.
    ''' </summary>
    Private Sub Open()
      Me.ConnectionTokenCount += 1

      If Me.ConnectionTokenCount = 1 Then
        Me.Connection = New SQLiteConnection($"Data Source={RepositoryInitializer.GetNativePath(Me.FilePath)};Version=3")
        Me.Connection.Open()

        ' Makes SQLite wait on a locked database file instead of failing at once with a busy
        ' error. The value must fit a 32-bit integer, or SQLite reads it as 0 (no waiting).
        Using vCommand As SQLiteCommand = Me.GetCommand("PRAGMA busy_timeout=2147483647;")
          vCommand.ExecuteNonQuery()
        End Using

        ' Keeps changed pages in memory until commit rather than spilling them into the database
        ' file mid-transaction.
        Using vCommand As SQLiteCommand = Me.GetCommand("PRAGMA cache_spill=false;")
          vCommand.ExecuteNonQuery()
        End Using

        ' A positive cache_size is a page count, so each connection may cache up to 131072 pages.
        Using vCommand As SQLiteCommand = Me.GetCommand("PRAGMA cache_size=131072;")
          vCommand.ExecuteNonQuery()
        End Using

        ' The SQL name and argument count come from each class's SQLiteFunction attribute; binding
        ' is per connection, so it is repeated for every new connection.
        Me.Connection.BindFunction(CType(GetType(RegexSqliteFunction).GetCustomAttributes(GetType(SQLiteFunctionAttribute), True).First(), SQLiteFunctionAttribute), New RegexSqliteFunction)
        Me.Connection.BindFunction(CType(GetType(ToLocalDateTimeSqliteFunction).GetCustomAttributes(GetType(SQLiteFunctionAttribute), True).First(), SQLiteFunctionAttribute), New ToLocalDateTimeSqliteFunction)
        ' Runs after setup, so derived classes can issue commands on a fully prepared connection.
        OnOpen()
      End If
    End Sub

    Protected Overridable Sub OnOpen()
    End Sub

    ''' <summary>
    ''' Must be paired one-to-one with Open on the same thread; the last Close disposes the
    ''' connection and clears the field so the next Open builds a new one.
    ''' </summary>
    Private Sub Close()
      Me.ConnectionTokenCount -= 1

      If Me.ConnectionTokenCount = 0 Then
        Me.Connection.Dispose()
        Me.Connection = Nothing

        OnClose()
      End If
    End Sub

    Protected Overridable Sub OnClose()
    End Sub

    ''' <summary>
    ''' Needs an open connection on this thread; nested calls share the one transaction, and
    ''' commands built by GetCommand afterwards are attached to it.
    ''' </summary>
    Protected Sub BeginTransaction()
      Me.TransactionTokenCount += 1

      If Me.TransactionTokenCount = 1 Then
        Me.Transaction = Me.Connection.BeginTransaction

        OnBeginTransaction()
      End If
    End Sub

    Protected Overridable Sub OnBeginTransaction()
    End Sub

    Protected Sub CommitTransaction()
      ' After a rollback at any depth the transaction is gone, so outer levels that then try to
      ' commit get this exception instead of committing part of the work.
      If Me.Transaction Is Nothing Then Throw New Exception("A transaction cannot be committed when a rollback has occurred.")
      Me.TransactionTokenCount -= 1

      If Me.TransactionTokenCount = 0 Then
        Me.Transaction.Commit()
        Me.Transaction = Nothing

        OnCommitTransaction()
      End If
    End Sub

    Protected Overridable Sub OnCommitTransaction()
    End Sub

    ''' <summary>
    ''' Rolls back the whole transaction from any depth and resets the count, so inner and outer
    ''' levels are undone together; with no transaction it does nothing.
    ''' </summary>
    Protected Sub RollbackTransaction()
      If Me.Transaction IsNot Nothing Then
        Me.Transaction.Rollback()
        Me.Transaction = Nothing
        Me.TransactionTokenCount = 0

        OnRollbackTransaction()
      End If
    End Sub

    Protected Overridable Sub OnRollbackTransaction()
    End Sub

    ''' <summary>
    ''' Takes the current thread's connection and transaction when created; a command built before
    ''' BeginTransaction is not enlisted later.
    ''' </summary>
    Protected Function GetCommand(pSql As String) As SQLiteCommand
      Return New SQLiteCommand With {
        .Connection = Me.Connection,
        .Transaction = Me.Transaction,
        .CommandText = pSql
      }
    End Function

    ''' <summary>
    ''' Makes REGEXP callable from SQL with two arguments, both passed on as text.
    ''' </summary>
    <SQLiteFunctionAttribute(Name:="REGEXP", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class RegexSqliteFunction
      Inherits SQLiteFunction

      Public Overrides Function Invoke(pArguments() As Object) As Object
        Return RegularExpressionSupporter.Matches(pArguments.First().ToString(), pArguments.Last().ToString())
      End Function
    End Class

    <SQLiteFunctionAttribute(Name:="TOLOCALDATETIME", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class ToLocalDateTimeSqliteFunction
      Inherits SQLiteFunction

      ''' <summary>
      ''' The first argument is read as ticks and the second as a system time zone id; the converted
      ''' local time is returned as ticks. An unknown id makes FindSystemTimeZoneById throw.
      ''' </summary>
      Public Overrides Function Invoke(pArguments() As Object) As Object
        Return DateTimeSupporter.ConvertToLcl(New Date(Convert.ToInt64(pArguments.First)), TimeZoneInfo.FindSystemTimeZoneById(pArguments.Last.ToString)).Ticks
      End Function
    End Class

    <SQLiteFunctionAttribute(Name:="TOLOCALDATE", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class ToLocalDateSqliteFunction
      Inherits SQLiteFunction

      ''' <summary>
      ''' Same conversion as TOLOCALDATETIME, then reduced by GetDayDateTime before the ticks are
      ''' returned.
      ''' </summary>
      Public Overrides Function Invoke(pArguments() As Object) As Object
        Return DateTimeSupporter.GetDayDateTime(DateTimeSupporter.ConvertToLcl(New Date(Convert.ToInt64(pArguments.First)), TimeZoneInfo.FindSystemTimeZoneById(pArguments.Last.ToString))).Ticks
      End Function
    End Class

    ''' <summary>
    ''' Base for the lock-holding contexts: the constructor calls Open and Dispose calls Close once,
    ''' so a Using block pairs them.
    ''' </summary>
    Protected Friend MustInherit Class RepositoryContext
      Implements IDisposable

      Private _Repository As RepositoryBase = Nothing
      Private _IsDisposed As Boolean = False

      Protected ReadOnly Property Repository As RepositoryBase
        Get
          Return Me._Repository
        End Get
      End Property

      Private Property IsDisposed As Boolean
        Get
          Return Me._IsDisposed
        End Get
        Set(value As Boolean)
          Me._IsDisposed = value
        End Set
      End Property

      Friend Sub New(pRepository As RepositoryBase)
        Me._Repository = pRepository

        Me.Open()
      End Sub

      ''' <summary>
      ''' IsDisposed makes repeated Dispose calls harmless; without it a second call would release
      ''' the lock and the connection count twice.
      ''' </summary>
      Friend Sub Dispose() Implements IDisposable.Dispose
        If Me.IsDisposed = False Then
          Me.Close()
          Me.IsDisposed = True
        End If

        GC.SuppressFinalize(Me)
      End Sub

      Protected MustOverride Sub Open()
      Protected MustOverride Sub Close()
    End Class

    Protected Class RepositoryReadContext
      Inherits RepositoryContext

      Friend Sub New(pRepository As RepositoryBase)
        MyBase.New(pRepository)
      End Sub

      Protected Overrides Sub Open()
        ' Lock first, connection second; Close undoes them in reverse order.
        Me.Repository.CommitLock.EnterReadLock()
        Try
          Me.Repository.Open()
        Catch
          ' No Using block reaches Dispose when the connection cannot be opened, so the count and
          ' the lock are given back here.
          Me.Close()
          Throw
        End Try
      End Sub

      Protected Overrides Sub Close()
        Me.Repository.Close()
        Me.Repository.CommitLock.ExitReadLock()
      End Sub
    End Class

    Protected Class RepositoryWriteContext
      Inherits RepositoryContext

      Friend Sub New(pRepository As RepositoryBase)
        MyBase.New(pRepository)
      End Sub

      Protected Overrides Sub Open()
        ' The lock is entered outside the Try, so if entering it fails there is nothing to give
        ' back.
        Me.Repository.WriteLock.EnterWriteLock()
        Try
          Me.Repository.Open()
        Catch
          Me.Close()
          Throw
        End Try
      End Sub

      Protected Overrides Sub Close()
        Me.Repository.Close()
        Me.Repository.WriteLock.ExitWriteLock()
      End Sub
    End Class

    Protected Class RepositoryCommitContext
      Inherits RepositoryContext

      Friend Sub New(pRepository As RepositoryBase)
        MyBase.New(pRepository)
      End Sub

      Protected Overrides Sub Open()
        ' Exclusive on CommitLock: waits until every read context on this instance has closed and
        ' blocks new ones until this context is disposed.
        Me.Repository.CommitLock.EnterWriteLock()
        Try
          Me.Repository.Open()
        Catch
          Me.Close()
          Throw
        End Try
      End Sub

      Protected Overrides Sub Close()
        Me.Repository.Close()
        Me.Repository.CommitLock.ExitWriteLock()
      End Sub
    End Class

    Friend Class RepositoryExclusiveWriteContext
      Implements IDisposable

      Private _Repository As RepositoryBase = Nothing
      Private _Context As RepositoryWriteContext = Nothing
      Private _IsDisposed As Boolean = False

      Protected ReadOnly Property Repository As RepositoryBase
        Get
          Return Me._Repository
        End Get
      End Property

      Private ReadOnly Property Context As RepositoryWriteContext
        Get
          Return Me._Context
        End Get
      End Property

      Private Property IsDisposed As Boolean
        Get
          Return Me._IsDisposed
        End Get
        Set(value As Boolean)
          Me._IsDisposed = value
        End Set
      End Property

      ''' <summary>
      ''' The write lock is taken here, in the constructor, and held until Dispose.
      ''' </summary>
      Friend Sub New(pRepository As RepositoryBase)
        Me._Repository = pRepository
        Me._Context = Me.Repository.CreateWriteContext
      End Sub

      ''' <summary>
      ''' Protected, but reachable through IDisposable, so a Using block still releases the wrapped
      ''' context.
      ''' </summary>
      Protected Sub Dispose() Implements IDisposable.Dispose
        If Me.IsDisposed = False Then
          Me.Context.Dispose()

          Me.IsDisposed = True
        End If

        GC.SuppressFinalize(Me)
      End Sub
    End Class
  End Class
End Namespace
