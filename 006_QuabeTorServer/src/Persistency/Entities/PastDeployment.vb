' Records one past deployment, either incoming or outgoing, with its name, description, source,
' target, UTC time and the notifications it produced. Result is not stored. Each time it is read,
' it is derived from the notifications, so changing the notification collection changes the
' reported outcome.
Option Strict On
Option Explicit On

Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Data

Namespace Persistency.Entities


    Friend Class PastDeployment
        Inherits WorkspaceEntity

        ''' <summary>
        ''' Parameterless constructor for serialization support.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Type = PastDeploymentType.Incoming
            Me.Name = String.Empty
            Me.Description = String.Empty
            Me.Source = String.Empty
            Me.Target = String.Empty
            ' The timestamp defaults to the largest Date value, converted to NeutralDateTime.
            Me.DeploymentDateTimeUtc = CType(Date.MaxValue, NeutralDateTime)
            Me.Notifications = Nothing
        End Sub


        ''' <summary>
        ''' Only Type carries the Indexed feature; the other properties are plain persisted values.
        ''' </summary>
        <EntityProperty(EntityPropertyFeature.Indexed)>
        Friend Property Type As PastDeploymentType


        <EntityProperty>
        Friend Property Name As String


        <EntityProperty>
        Friend Property Description As String


        <EntityProperty>
        Friend Property Source As String


        <EntityProperty>
        Friend Property Target As String


        <EntityProperty>
        Friend Property DeploymentDateTimeUtc As NeutralDateTime


        <EntityProperty>
        Friend Property Notifications As NotificationCollection


        ''' <summary>
        ''' Missing notifications count as Success. The scan returns ContainsWarnings at the first
        ''' Warning and ignores every other notification type, e.g. [Information, Warning] gives
        ''' ContainsWarnings and [Information] gives Success.
        ''' </summary>
        Friend ReadOnly Property Result As PastDeploymentResult
            Get
                If Me.Notifications Is Nothing Then Return PastDeploymentResult.Success
                For Each lNotification As Notification In Me.Notifications
                    If lNotification.Type = Notification.NotificationType.Warning Then Return PastDeploymentResult.ContainsWarnings
                Next

                Return PastDeploymentResult.Success
            End Get
        End Property


        ''' <summary>
        ''' Both enums are Byte-based with explicit values, so the numbers must stay fixed once
        ''' stored.
        ''' </summary>
        Friend Enum PastDeploymentType As Byte
            Incoming = 0
            Outgoing = 1
        End Enum


        Friend Enum PastDeploymentResult As Byte
            Success = 0
            ContainsWarnings = 1
        End Enum
    End Class


End Namespace
