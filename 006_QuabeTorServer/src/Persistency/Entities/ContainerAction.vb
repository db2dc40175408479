Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  ''' <summary>
  ''' Defines an action container, which can contain other actions. It typically represents
  ''' and object than contains actions when relevant.
  ''' </summary>
  Friend MustInherit Class ContainerAction
    Inherits Action

#Region "Public Properties"

    ''' <summary>
    ''' Child actions contained by this action, kept as a child entity list.
    ''' </summary>
    <ChildEntityList()>
    Friend ReadOnly Property Actions As New EntityList(Of Action)

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Each container supplies a closing caption in addition to its action caption.
    ''' </summary>
    Friend MustOverride Function GetFormattedActionClosingCaption() As LocalizableString

#End Region

  End Class
End Namespace
