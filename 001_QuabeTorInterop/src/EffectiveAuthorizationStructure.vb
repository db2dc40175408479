Imports QuabeTor.Framework.Core
Imports Newtonsoft.Json

''' Contains info on the current user's authorization on an Interop object.
Public Class EffectiveAuthorizationStructure
  Inherits InteropStructure
End Class
