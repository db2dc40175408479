' A PastTaskExecution subtype with no members of its own, so only its type distinguishes it.
Namespace Persistency.Entities

  Friend Class PastScheduledTaskExecution
    Inherits PastTaskExecution


  End Class

End Namespace
