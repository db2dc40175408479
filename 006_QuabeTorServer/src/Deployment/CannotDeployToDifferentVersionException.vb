' Exception used when the target server's version number differs from this runtime's.
Namespace Deployment
  Friend Class CannotDeployToDifferentVersionException
    Inherits Exception

  End Class
End Namespace
