' Password-protects the PDF content of a report document. Apply rewrites the content only when at
' least one password flag is set. A flag that is not set passes Nothing in place of that password.
' When a task execution context exists, the user password is also stored there against the
' document.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

    Friend Class AdobePdfDocumentFileTypeSettings
        Inherits FileTypeSettings

#Region "Constructors"
        Public Sub New()
            Me.HasUserPassword = False
            Me.UserPassword = String.Empty

            Me.HasOwnerPassword = False
            Me.OwnerPassword = String.Empty
        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' Each Has flag decides whether its password string is used. While the flag is off, the
        ''' string is ignored.
        ''' </summary>
        <EntityProperty()>
        Friend Property HasUserPassword As Boolean

        <EntityProperty()>
        Friend Property UserPassword As String

        <EntityProperty()>
        Friend Property HasOwnerPassword As Boolean

        <EntityProperty()>
        Friend Property OwnerPassword As String

#End Region

#Region "Methods"
        ''' <summary>
        ''' Opens the PDF from the document's current content and swaps in the protected bytes.
        ''' </summary>
        Friend Overrides Sub Apply(pReportDocument As ReportDocument)
            Dim lTaskExecutionContext As TaskExecutionContext = TaskExecutionContext.Current

            If Me.HasUserPassword OrElse Me.HasOwnerPassword Then
                Using lAdobePdfDocument = New AdobePdfDocument(pReportDocument.Content)
                    If Me.HasUserPassword OrElse Me.HasOwnerPassword Then
                        ' Protect with the specified user and/or owner password
                        lAdobePdfDocument.SetPasswords(If(Me.HasUserPassword, Me.UserPassword, Nothing), If(Me.HasOwnerPassword, Me.OwnerPassword, Nothing))

                        ' Return the protected content
                        pReportDocument.Content = lAdobePdfDocument.GetContent()
                    End If

                    ' The context is Nothing outside task execution, and then nothing is stored.
                    ' The owner password is never stored.
                    If Me.HasUserPassword AndAlso lTaskExecutionContext IsNot Nothing Then
                        lTaskExecutionContext.StoreReportDocumentPassword(pReportDocument, Me.UserPassword)
                    End If
                End Using
            End If
        End Sub
#End Region
    End Class

End Namespace
