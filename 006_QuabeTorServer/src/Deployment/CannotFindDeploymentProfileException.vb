' Exception used when no deployment profile exists under the requested name, and it carries that
' name.
Namespace Deployment
  Friend Class CannotFindDeploymentProfileException
    Inherits Exception

#Region "Lifecycle"

    Friend Sub New(pProfileName As String)
      MyBase.New()

      ' Initialize
      ProfileName = pProfileName

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Set once by the constructor so handlers can report which profile name failed to resolve.
    ''' </summary>
    Friend ReadOnly Property ProfileName As String = String.Empty

#End Region

  End Class
End Namespace
