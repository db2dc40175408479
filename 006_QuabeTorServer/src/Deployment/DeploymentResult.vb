' Collects the notifications returned by a deployment and derives the outcome from them.
Imports QuabeTor.Server.Data

Namespace Deployment
  Friend Class DeploymentResult
    Inherits Disposable

#Region "Lifecycle"

    Public Sub New()
      MyBase.New()

      ' Initialize
      Notifications = New NotificationCollection

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Exceptions outrank warnings: any exception notification gives Failed, otherwise any warning
    ''' gives ContainsWarnings, and an empty collection gives Success.
    ''' </summary>
    Friend ReadOnly Property Type As DeploymentResultType
      Get

        ' Check for exception
        For Each lNotification As Notification In Notifications
          If lNotification.Type = Notification.NotificationType.Exception Then Return DeploymentResultType.Failed
        Next

        ' Check for warnings
        For Each lNotification As Notification In Notifications
          If lNotification.Type = Notification.NotificationType.Warning Then Return DeploymentResultType.ContainsWarnings
        Next

        ' Return success
        Return DeploymentResultType.Success

      End Get
    End Property
    ''' <summary>
    ''' Created once in the constructor, so it is never Nothing.
    ''' </summary>
    Friend ReadOnly Property Notifications As NotificationCollection

#End Region

  End Class
End Namespace
