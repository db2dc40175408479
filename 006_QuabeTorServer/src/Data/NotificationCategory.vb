' Groups notification items under a localizable title, localizes them through a language
' dictionary and round-trips them through a binary stream. Serialize writes the title, then the
' item count as an Int32, then each item. Deserialize reads them back in exactly that order, so
' both methods must change together.
Imports System.IO
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Services

Namespace Data
  Friend Class NotificationCategory

#Region "Construction and Destruction"

    Friend Sub New(ByVal pTitle As LocalizableString)
      Me.Title = pTitle
    End Sub

#End Region

#Region "Fields"

    Friend Property Title As LocalizableString = Nothing
    Friend ReadOnly Property Items As New List(Of NotificationItem)

#End Region

#Region "Methods"

    Friend Function GetLocalizedNotificationCategory(ByVal pDictionary As LanguageDictionary) As LocalizedNotificationCategory
      Dim wResult As New LocalizedNotificationCategory
      wResult.Title = Me.Title.GetLocalizedText(pDictionary)
      For Each wItem In Me.Items
        wResult.Items.Add(wItem.GetLocalizedNotificationItem(pDictionary))
      Next
      Return wResult
    End Function
    Friend Function GetLocalizedNotificationCategory() As LocalizedNotificationCategory
      ' Uses the dictionary of the current service request context.
      Return GetLocalizedNotificationCategory(ServiceRequestContext.LanguageDictionary)
    End Function

#End Region

#Region "Serialization and Deserialization"

    Friend Sub Serialize(ByVal pWriter As BinaryWriter)
      With pWriter
        Me.Title.Serialize(pWriter)
        .Write(Me.Items.Count)
        For Each wItem In Me.Items
          wItem.Serialize(pWriter)
        Next
      End With
    End Sub
    Friend Shared Function Deserialize(ByVal pReader As BinaryReader) As NotificationCategory
      Dim wResult As NotificationCategory = Nothing
      wResult = New NotificationCategory(LocalizableString.Deserialize(pReader))
      ' The count is read once as the loop bound; a count of 0 leaves Items empty.
      For i = 0 To pReader.ReadInt32 - 1
        wResult.Items.Add(NotificationItem.Deserialize(pReader))
      Next
      Return wResult
    End Function

#End Region

  End Class

End Namespace
