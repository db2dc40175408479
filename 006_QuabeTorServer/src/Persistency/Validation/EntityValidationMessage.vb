Imports QuabeTor.Server.Localization

Namespace Persistency.Validation

  ''' <summary>
  ''' Represents a message created by some validation component
  ''' for an <see cref="Entity"/>.
  ''' </summary>
  Friend Class EntityValidationMessage

#Region "Internal properties"

    ''' <summary>
    ''' Gets the <see cref="Entity"/> the message refers to.
    ''' </summary>
    ''' <value>
    ''' A <see cref="Entity"/>.
    ''' </value>
    Friend ReadOnly Property Entity As Entity = Nothing

    ''' <summary>
    ''' Gets the message content.
    ''' </summary>
    ''' <value>
    ''' A <see cref="LocalizableString"/> object identifying the content of the message.
    ''' </value>
    Friend ReadOnly Property Content As LocalizableString = Nothing

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Creates a validation message related to the given <c><paramref name="pEntity"/></c> with
    ''' the given <c><paramref name="pContent"/></c>.
    ''' </summary>
    ''' <param name="pEntity">The <see cref="Entity"/> the message refers to.</param>
    ''' <param name="pContent">A <see cref="LocalizableString"/> object which should be used as
    ''' the content of the message.</param>
    Friend Sub New(pEntity As Entity, pContent As LocalizableString)

      ' Neither argument is checked. A message whose entity is Nothing cannot be grouped by
      ' GetValidationMessagesByEntity, because a Dictionary key cannot be Nothing.
      Me.Entity = pEntity
      Me.Content = pContent

    End Sub

#End Region

  End Class

End Namespace
