' Wraps a single localizable message that belongs to a Notification's item list, and follows the
' same pattern as its parent: it localizes through a language dictionary into a
' LocalizedNotificationItem, and it serializes only its message so that Deserialize can rebuild it
' from one LocalizableString.
Namespace Data
  Friend Class NotificationItem

#Region "Lifecycle"

    ''' <summary>
    ''' Plain string parameters are converted to localizable strings before they are attached to the
    ''' message.
    ''' </summary>
    Friend Sub New(pMessage As String, ParamArray pParameters() As String)
      MyBase.New()

      ' Initialize
      Message = New Localization.LocalizableString(pMessage, pParameters.ToLocalizableStrings)

    End Sub

    Friend Sub New(pString As Localization.LocalizableString)
      MyBase.New()

      ' Initialize
      Message = pString

    End Sub

#End Region

#Region "Properties"

    Friend Property Message As Localization.LocalizableString = Nothing

#End Region

#Region "Methods"

    Friend Function GetLocalizedNotificationItem(pDictionary As Localization.LanguageDictionary) As LocalizedNotificationItem
      Dim lLocalizedNotificationItem As LocalizedNotificationItem = Nothing

      ' Create a localized notification item
      lLocalizedNotificationItem = New LocalizedNotificationItem

      ' Localize message
      lLocalizedNotificationItem.Message = Message.GetLocalizedText(pDictionary)

      ' Return the localized notification item
      Return lLocalizedNotificationItem

    End Function
    ''' <summary>
    ''' Uses the language dictionary of the current service request context.
    ''' </summary>
    Friend Function GetLocalizedNotificationItem() As LocalizedNotificationItem

      ' Return the localized notification item
      Return GetLocalizedNotificationItem(Services.ServiceRequestContext.LanguageDictionary)

    End Function

    ''' <summary>
    ''' Only the message is written, which keeps the item's stream layout identical to a single
    ''' LocalizableString.
    ''' </summary>
    Friend Sub Serialize(pWriter As System.IO.BinaryWriter)

      ' Write message
      Message.Serialize(pWriter)

    End Sub
    Friend Shared Function Deserialize(pReader As System.IO.BinaryReader) As NotificationItem
      Dim lItem As NotificationItem = Nothing

      ' Create item
      lItem = New NotificationItem(Localization.LocalizableString.Deserialize(pReader))

      ' Return item
      Return lItem

    End Function

#End Region

  End Class
End Namespace
