' Represents the outcome of a repository operation as one of six kinds, and carries a validation
' result, a missing referenced entity or an exception only for the kind that needs it. Callers
' build instances through the shared From factories, each of which fills just the payload that
' matches its kind and leaves the others Nothing. GetNotification later turns the kind into a
' user-facing notification and reads that payload, so the kind and the payload must agree.
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency
    Friend Class RepositoryOperationResult
        ''' <summary>
        ''' Byte-backed, with explicit values, so Success is 0 and matches the default given to the
        ''' type field.
        ''' </summary>
        Friend Enum RepositoryOperationResultType As Byte
            Success = 0
            EntityHasChanged = 1
            EntityValidationFailed = 2
            EntityCannotBeDeletedDueToReference = 3
            RequiredReferencedEntityDoesNotExist = 4
            [Exception] = 5
        End Enum

#Region "Members"
        ''' <summary>
        ''' These initial values are always replaced, because the only constructor assigns all four
        ''' fields.
        ''' </summary>
        Private _Type As RepositoryOperationResultType = RepositoryOperationResultType.Success
        Private _ValidationResult As EntityValidationResult = Nothing
        Private _MissingReferencedEntity As Entity = Nothing
        Private _Exception As Exception = Nothing
#End Region

#Region "Properties"
        Friend ReadOnly Property Type As RepositoryOperationResultType
            Get
                Return _Type
            End Get
        End Property

        ''' <summary>
        ''' True only for Success; every other kind, including Exception, gives False.
        ''' </summary>
        Friend ReadOnly Property Success As Boolean
            Get
                Select Case Type
                    Case RepositoryOperationResultType.Success
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
        End Property

        Friend ReadOnly Property ValidationResult As EntityValidationResult
            Get
                Return _ValidationResult
            End Get
        End Property

        Friend ReadOnly Property MissingReferencedEntity As Entity
            Get
                Return _MissingReferencedEntity
            End Get
        End Property

        Friend ReadOnly Property [Exception] As Exception
            Get
                Return _Exception
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Stores the arguments as given and does not check that they suit pType, so
        ''' GetNotification depends on the caller supplying the payload that pType requires.
        ''' </summary>
        Friend Sub New(pType As RepositoryOperationResultType, pValidationResult As EntityValidationResult, pMissingReferencedEntity As Entity, pException As Exception)
            _Type = pType
            _ValidationResult = pValidationResult
            _MissingReferencedEntity = pMissingReferencedEntity
            _Exception = pException
        End Sub

#Region "Static methods"
        Friend Shared Function FromSuccess() As RepositoryOperationResult
            Return New RepositoryOperationResult(RepositoryOperationResultType.Success, Nothing, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' The stored exception is what GetNotification passes on to build the general exception
        ''' notification.
        ''' </summary>
        Friend Shared Function FromException(pException As Exception) As RepositoryOperationResult
            Return New RepositoryOperationResult(RepositoryOperationResultType.Exception, Nothing, Nothing, pException)
        End Function

        ''' <summary>
        ''' GetNotification calls GetNotification on this validation result, so it should not be
        ''' Nothing.
        ''' </summary>
        Friend Shared Function FromFailedEntityValidationResult(pValidationResult As EntityValidationResult) As RepositoryOperationResult
            Return New RepositoryOperationResult(RepositoryOperationResultType.EntityValidationFailed, pValidationResult, Nothing, Nothing)
        End Function

        Friend Shared Function FromEntityCannotBeDeletedDueToReference() As RepositoryOperationResult
            Return New RepositoryOperationResult(RepositoryOperationResultType.EntityCannotBeDeletedDueToReference, Nothing, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' GetNotification later asks this entity for its caption, so it should not be Nothing.
        ''' </summary>
        Friend Shared Function FromRequiredReferencedEntityDoesNotExist(pMissingReferencedEntity As Entity) As RepositoryOperationResult
            Return New RepositoryOperationResult(RepositoryOperationResultType.RequiredReferencedEntityDoesNotExist, Nothing, pMissingReferencedEntity, Nothing)
        End Function

        Friend Shared Function FromEntityHasChanged() As RepositoryOperationResult
            Return New RepositoryOperationResult(RepositoryOperationResultType.EntityHasChanged, Nothing, Nothing, Nothing)
        End Function
#End Region

        ''' <summary>
        ''' Success yields Nothing rather than a notification, so callers must check for Nothing
        ''' before using the result. The fixed failure kinds use a message key with an empty
        ''' argument array and empty trailing strings, while a validation failure hands the work to
        ''' the stored validation result.
        ''' </summary>
        Friend Function GetNotification() As Data.Notification
            Select Case Type
                Case RepositoryOperationResultType.Success
                    Return Nothing
                Case RepositoryOperationResultType.EntityHasChanged
                    Return New Data.Notification(Data.Notification.NotificationType.Exception, "Core.Notification.ItemHasChanged", New Localization.LocalizableString() {}, String.Empty, String.Empty)
                Case RepositoryOperationResultType.EntityValidationFailed
                    Return ValidationResult.GetNotification()
                Case RepositoryOperationResultType.EntityCannotBeDeletedDueToReference
                    Return New Data.Notification(Data.Notification.NotificationType.Exception, "Core.Notification.ItemReferencedByAnotherItem", New Localization.LocalizableString() {}, String.Empty, String.Empty)
                Case RepositoryOperationResultType.RequiredReferencedEntityDoesNotExist
                    ' The caption of the missing entity is the only argument passed with this
                    ' message key, so the message can name the entity that was required.
                    Return New Data.Notification(Data.Notification.NotificationType.Exception, "Core.Notification.ItemRequiresAnotherItemThatDoesNotExist", New Localization.LocalizableString() {MissingReferencedEntity.GetCaption}, String.Empty, String.Empty)
                Case RepositoryOperationResultType.Exception
                    Return Data.Notification.CreateGeneralExceptionNotification(Exception)
                Case Else
                    ' Reached only when a value outside the six named members has been cast into
                    ' the enum, for example 6; the value's text appears in the message.
                    Throw New Exception("The repository operation result type '" & Type.ToString & "' is not supported.")
            End Select
        End Function
    End Class
End Namespace
