''' <summary>
''' Byte-backed outcome of a deployment: a success, a result that contains warnings, or a failure.
''' </summary>
Public Enum DeploymentResultType As Byte
    Success
    ContainsWarnings
    Failed
End Enum
