' Records a past task execution that was started by a request, and fills the inherited links from
' that request just before it is persisted. OnBeforePersist runs the base step first, which stamps
' the version caption, and then resets User, Task, Report, Datasource and Workspace. It then
' refills them according to the exact runtime type of the request and, for single report
' documents, of its specification. Unrecognised types throw, so such an execution cannot be
' persisted.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
    Friend Class PastRequestedTaskExecution
        Inherits PastTaskExecution

        <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)>
        Friend Property Request As Request = Nothing

        Protected Overrides Sub OnBeforePersist()
            MyBase.OnBeforePersist()

            ' The reset comes first so that links from an earlier persist or an earlier request
            ' cannot survive. With no request, all five links stay Nothing.
            User = Nothing
            Task = Nothing
            Report = Nothing
            Datasource = Nothing
            Workspace = Nothing

            If Request IsNot Nothing Then
                ' "User" is inherited property.
                User = Request.User

                ' The match compares Type objects for equality, so a subclass of a listed request
                ' type does not match its parent's case and reaches Case Else.
                Select Case Request.GetType()
                    Case GetType(CreateReportDocumentRequest)
                        With Request.CastAs(Of CreateReportDocumentRequest)()
                            Select Case .Specification.GetType()
                                Case GetType(CreateReportDocumentFromReportSpecification)
                                    Report = .Specification.CastAs(Of CreateReportDocumentFromReportSpecification).Report
                                    ' The workspace follows the report and is Nothing when the
                                    ' specification carries no report.
                                    Workspace = If(Report Is Nothing, Nothing, Report.Workspace)

                                Case GetType(CreateReportDocumentFromDatasourceObjectSpecification)
                                    Datasource = .Specification.CastAs(Of CreateReportDocumentFromDatasourceObjectSpecification).DatasourceObject.Datasource
                                    Workspace = If(Datasource Is Nothing, Nothing, Datasource.Workspace)

                                ' The exception propagates out of OnBeforePersist, so the persist
                                ' step fails instead of storing an execution without a report or
                                ' datasource link.
                                Case Else
                                    Throw New Exception("The created report document specification type '" & .Specification.GetType().Name & "' is not supported in past requested task executions.")
                            End Select
                        End With

                    Case GetType(CreateReportDocumentsRequest)
                        With Request.CastAs(Of CreateReportDocumentsRequest)()
                            ' "Report" is inherited property.
                            Report = .Specification.Report
                            ' "Workspace" is inherited property.
                            Workspace = .Specification.GetWorkspace()
                        End With

                    ' Only the task and its workspace are set here. Report and Datasource keep the
                    ' Nothing values from the reset.
                    Case GetType(ExecuteTaskRequest)
                        ' "Task" is inherited property.
                        Task = Request.CastAs(Of ExecuteTaskRequest)().Task
                        ' "Workspace" is inherited property.
                        Workspace = If(Task Is Nothing, Nothing, Task.Workspace)

                    Case Else
                        Throw New Exception("A request of type '" & Request.GetType().Name & "' is not supported in past requested task executions.")

                End Select
            End If
        End Sub
    End Class
End Namespace
