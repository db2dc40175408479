''' <summary>
''' Values run 0 to 5 in declaration order; NotStarted is 0, so an unassigned status reads as not
''' started.
''' </summary>
Public Enum ExecutionStatus As Byte
    ''' <summary>
    ''' The execution has not yet started.
    ''' </summary>
    NotStarted
    ''' <summary>
    ''' The execution is currently running.
    ''' </summary>
    Running
    ''' <summary>
    ''' The execution was performed successfully.
    ''' </summary>
    Success
    ''' <summary>
    ''' The execution was skipped.
    ''' </summary>
    Skipped
    ''' <summary>
    ''' The execution failed.
    ''' </summary>
    Failed
    ''' <summary>
    ''' The execution was aborted before it had the chance to run to completion.
    ''' </summary>
    Aborted
End Enum
