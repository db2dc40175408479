' Exception used when the deployment target reports this runtime's own id.
Namespace Deployment
  Friend Class CannotDeployToSameInstanceException
    Inherits Exception

  End Class
End Namespace
