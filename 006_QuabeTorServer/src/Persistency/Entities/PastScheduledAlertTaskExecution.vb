' Execution record of a scheduled alert. Before persisting, OnBeforePersist clears the copied
' links and refills user, datasource and workspace from the alert. Task and Report stay Nothing,
' so these fields always mirror the current alert.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

    Friend Class PastScheduledAlertTaskExecution
        Inherits PastTaskExecution

#Region "Constructors"
        Public Sub New()
            Me.Alert = Nothing
        End Sub
#End Region

#Region "Properties"
        <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)>
        Friend Property Alert As Alert
#End Region

#Region "Initialization"
        ''' <summary>
        ''' Clearing first means a Nothing alert leaves every copied field empty.
        ''' </summary>
        Protected Overrides Sub OnBeforePersist()
            MyBase.OnBeforePersist()
            Me.User = Nothing
            Me.Task = Nothing

            Me.Report = Nothing
            Me.Datasource = Nothing
            Me.Workspace = Nothing

            If Me.Alert IsNot Nothing Then
                Me.User = Me.Alert.User
                Me.Datasource = Me.Alert.Datasource
                Me.Workspace = Me.Alert.Workspace
            End If
        End Sub
#End Region

    End Class
End Namespace
