' Exception for a deployment failure reported by the remote server; besides the message it can
' carry the server's converted Notification for display.
Imports QuabeTor.Server.Data

Namespace Deployment
  Friend Class DeploymentException
    Inherits Exception

#Region "Lifecycle"

    Friend Sub New(pMessage As String, pInnerException As Exception, Optional pNotification As Notification = Nothing)
      MyBase.New(pMessage, pInnerException)

      ' Initialize
      Notification = pNotification

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Can be Nothing when the constructor received no notification.
    ''' </summary>
    Friend ReadOnly Property Notification As Notification = Nothing

#End Region

  End Class
End Namespace
