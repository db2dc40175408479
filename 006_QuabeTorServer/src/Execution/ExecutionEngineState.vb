' Engine run states, Integer-backed; Stopped is 0 and so the default value.
Namespace Execution
Friend Enum ExecutionEngineState
  Stopped
  Paused
  Running
End Enum
End Namespace
