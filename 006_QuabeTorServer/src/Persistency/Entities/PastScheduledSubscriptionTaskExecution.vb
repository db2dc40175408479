' Execution record of a scheduled subscription. Before persisting, OnBeforePersist clears the
' copied links. It then takes user and workspace from the subscription, and either Report or
' Datasource depending on the subscription and specification types. Any other type throws and
' persisting fails. Task is always left Nothing.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

    Friend Class PastScheduledSubscriptionTaskExecution
        Inherits PastTaskExecution

#Region "Constructors"
        Public Sub New()
            Me.Subscription = Nothing
        End Sub
#End Region

#Region "Properties"
        <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)>
        Friend Property Subscription As Subscription
#End Region

#Region "Initialization"
        ''' <summary>
        ''' The reset comes first, so switching the subscription never leaves a stale Report or
        ''' Datasource behind.
        ''' </summary>
        Protected Overrides Sub OnBeforePersist()
            MyBase.OnBeforePersist()
            Me.User = Nothing
            Me.Task = Nothing

            Me.Report = Nothing
            Me.Datasource = Nothing
            Me.Workspace = Nothing

            If Me.Subscription IsNot Nothing Then
                Me.User = Me.Subscription.User
                Me.Workspace = Me.Subscription.Workspace
                ' GetType is compared exactly, so a subclass of a listed type falls to Case Else
                ' and throws.
                Select Case Me.Subscription.GetType()
                    Case GetType(ReportSubscription)
                        Dim lTypedSubscription = Me.Subscription.CastAs(Of ReportSubscription)()
                        ' Report specifications copy the report. Datasource object specifications
                        ' copy that object's datasource.
                        Select Case lTypedSubscription.Specification.GetType()
                            Case GetType(CreateReportDocumentFromReportSpecification)
                                Me.Report = lTypedSubscription.Specification.CastAs(Of CreateReportDocumentFromReportSpecification)().Report
                            Case GetType(CreateReportDocumentFromDatasourceObjectSpecification)
                                Me.Datasource = lTypedSubscription.Specification.CastAs(Of CreateReportDocumentFromDatasourceObjectSpecification)().DatasourceObject.Datasource
                            Case Else
                                Throw New Exception("The created report document specification type '" & lTypedSubscription.Specification.GetType().Name & "' is not supported in past scheduled subscription executions.")
                        End Select
                    ' Takes the datasource from the specification's datasource object. Report
                    ' stays Nothing.
                    Case GetType(DatasourceObjectSubscription)
                        Me.Datasource = Me.Subscription.CastAs(Of DatasourceObjectSubscription)().Specification.DatasourceObject.Datasource
                    Case Else
                        Throw New Exception("A subscription of type '" & Me.Subscription.GetType().Name & "' is not supported in past scheduled subscription executions.")
                End Select
            End If
        End Sub
#End Region

    End Class
End Namespace
