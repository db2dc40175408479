' Singleton entity that holds server-wide bookkeeping, here the UTC time of the last repository
' clean-up. A shared lockable hands out locks, and Read fetches the stored instance from the
' runtime repository.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class ServerStatistics
    Inherits SingletonEntity

    Private Shared ReadOnly Property Lock As New Threading.Lockable

#Region "Properties"

#Region "Persisted"

#Region "LastRepositoryCleanUpDateTimeUtc"
    <EntityProperty()>
    Friend Property LastRepositoryCleanUpDateTimeUtc As Date = Date.MaxValue
#End Region

#End Region

#Region "Not Persisted"

#End Region

#End Region

    ''' <summary>
    ''' Every call draws on the same shared Lockable, so all callers coordinate on one lock.
    ''' </summary>
    Friend Shared Function CreateLock() As Threading.Lock
      Return Lock.CreateLock
    End Function

    Friend Shared Function Read() As ServerStatistics
      ' FirstOrDefault yields Nothing when no statistics entity has been stored.
      Return Server.Runtime.RuntimeContext.Repository.QueryEntities(Of ServerStatistics).FirstOrDefault
    End Function

  End Class
End Namespace
