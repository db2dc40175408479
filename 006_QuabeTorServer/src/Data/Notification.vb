' Holds a user-facing message (type, localizable title and message, optional additional
' information and stack trace, plus lists of items and categories) and moves it through two paths:
' localization into a LocalizedNotification through a language dictionary, and binary
' round-tripping through Serialize and Deserialize. The two constructors and the shared factory
' methods give the three ways to build one; the factories fix the type and a localization path for
' common cases. Serialize and Deserialize must read and write fields in exactly the same order,
' because nothing in the stream marks where one field ends and the next begins.
Namespace Data
  Friend Class Notification

#Region "Enumerations"

    ''' <summary>
    ''' The enum is backed by a Byte and Serialize writes it as one byte, so the member order fixes
    ''' the values 0 to 3 on the wire; reordering or inserting members changes how stored or
    ''' transmitted notifications are read back.
    ''' </summary>
    Friend Enum NotificationType As Byte
      Question
      Information
      Warning
      [Exception]
    End Enum

#End Region

#Region "Lifecycle"

    ''' <summary>
    ''' Primary constructor; every other way of building a notification, including Deserialize, ends
    ''' up here.
    ''' </summary>
    Friend Sub New(pType As NotificationType, pTitle As Localization.LocalizableString, pMessage As Localization.LocalizableString, Optional pAdditionalInformation As String = "", Optional pStackTrace As String = "")
      MyBase.New()

      ' Initialize
      Type = pType
      Title = pTitle
      Message = pMessage
      AdditionalInformation = pAdditionalInformation
      StackTrace = pStackTrace

    End Sub
    Friend Sub New(pType As NotificationType, pPath As String, Optional pParameters As Localization.LocalizableString() = Nothing, Optional pAdditionalInformation As String = "", Optional pStackTrace As String = "")
      Me.New(pType, New Localization.LocalizableString("[@" & pPath & ".Title@]"), New Localization.LocalizableString("[@" & pPath & ".Message@]", pParameters), pAdditionalInformation, pStackTrace)

    End Sub

#End Region

#Region "Properties"

    Friend Property Type As NotificationType = NotificationType.Information
    Friend Property Title As Localization.LocalizableString = Nothing
    Friend Property Message As Localization.LocalizableString = Nothing
    Friend Property AdditionalInformation As String = String.Empty
    ''' <summary>
    ''' In Visual Basic, string equality treats Nothing as equal to String.Empty, so both null and
    ''' empty count as having no additional information.
    ''' </summary>
    Friend ReadOnly Property HasAdditionalInformation As Boolean
      Get
        If Me.AdditionalInformation = String.Empty Then Return False
        Return True
      End Get
    End Property
    Friend Property StackTrace As String = String.Empty
    ''' <summary>
    ''' Same rule as HasAdditionalInformation: a null or empty stack trace counts as absent.
    ''' </summary>
    Friend ReadOnly Property HasStackTrace As Boolean
      Get
        If Me.StackTrace = String.Empty Then Return False
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Items and Categories are created with each instance and their references cannot be replaced,
    ''' but their contents can change; Deserialize fills them after construction.
    ''' </summary>
    Friend ReadOnly Property Items As New List(Of NotificationItem)
    Friend ReadOnly Property Categories As New List(Of NotificationCategory)

#End Region

#Region "Methods"

    ''' <summary>
    ''' The exception's message becomes the additional information, and its stack trace text comes
    ''' from NotificationSupporter; the message takes no parameters.
    ''' </summary>
    Friend Shared Function CreateGeneralExceptionNotification(pException As Exception) As Notification
      Return New Notification(Notification.NotificationType.Exception, "Core.Notification.GeneralException", {}, pException.Message, NotificationSupporter.GetStackTrace(pException))
    End Function

#Region "UI"

    ''' <summary>
    ''' The item name is the only message parameter, so the localized text can name the item being
    ''' deleted.
    ''' </summary>
    Friend Shared Function CreateReallyDeleteThisNamedItemUiNotification(pItemName As String) As Notification
      Return New Notification(NotificationType.Question, "Core.Notification.ReallyDeleteThisNamedItem", {pItemName}, String.Empty, String.Empty)
    End Function
    Friend Shared Function CreateReallyDeleteThisItemUiNotification() As Notification
      Return New Notification(NotificationType.Question, "Core.Notification.ReallyDeleteThisItem", {}, String.Empty, String.Empty)
    End Function
    Friend Shared Function CreateReallyRemoveThisItemUiNotification() As Notification
      Return New Notification(NotificationType.Question, "Core.Notification.ReallyRemoveThisItem", {}, String.Empty, String.Empty)
    End Function
    Friend Shared Function CreateItemHasUnsavedChangesUiNotification() As Notification
      Return New Notification(NotificationType.Question, "Core.Notification.ItemHasUnsavedChanges", {}, String.Empty, String.Empty)
    End Function
    Friend Shared Function CreateItemValidationFailedUiNotification(pItemName As String, pValidationMessages As String) As Notification
      Return New Notification(NotificationType.Warning, "Core.Notification.a2cde031-c7e7-449a-840d-a4af20f1961a", {pItemName, pValidationMessages}, String.Empty, String.Empty)
    End Function
    Friend Shared Function CreateNoValidLicenseNotification() As Notification
      Return New Notification(NotificationType.Warning, "Core.Notification.NoValidLicense", {}, String.Empty, String.Empty)
    End Function

#End Region

    ''' <summary>
    ''' Resolves title, message, every item and every category against the given dictionary, keeping
    ''' list order; type, stack trace and additional information are copied unchanged.
    ''' </summary>
    Friend Function GetLocalizedNotification(pDictionary As Localization.LanguageDictionary) As LocalizedNotification
      Dim lLocalizedNotification As LocalizedNotification = Nothing

      ' Create a localizednotification
      lLocalizedNotification = New LocalizedNotification

      ' Transfer the more simple properties
      lLocalizedNotification.Type = Me.Type
      lLocalizedNotification.Title = Me.Title.GetLocalizedText(pDictionary)
      lLocalizedNotification.Message = Me.Message.GetLocalizedText(pDictionary)
      lLocalizedNotification.StackTrace = Me.StackTrace
      lLocalizedNotification.AdditionalInformation = Me.AdditionalInformation

      ' Handle items
      For Each lItem As NotificationItem In Me.Items
        lLocalizedNotification.Items.Add(lItem.GetLocalizedNotificationItem(pDictionary))
      Next

      ' Handle categories
      For Each lSubContext As NotificationCategory In Me.Categories
        lLocalizedNotification.Categories.Add(lSubContext.GetLocalizedNotificationCategory(pDictionary))
      Next

      ' Return the localized notification
      Return lLocalizedNotification

    End Function
    ''' <summary>
    ''' Convenience overload that localizes with the dictionary of the current service request
    ''' context.
    ''' </summary>
    Friend Function GetLocalizedNotification() As LocalizedNotification

      ' Return the localized notification
      Return GetLocalizedNotification(Services.ServiceRequestContext.LanguageDictionary)


#Disable Warning BC42105, BC42106 ' Not all code paths
      End Function
#Enable Warning BC42105, BC42106 ' Not all code paths

    ''' <summary>
    ''' Layout: one type byte, title, message, additional information and stack trace as
    ''' length-prefixed strings, then an Int32 count followed by that many items, then an Int32
    ''' count followed by that many categories.
    ''' </summary>
    Friend Sub Serialize(pWriter As System.IO.BinaryWriter)

      With pWriter

        ' Write type
        .Write(Convert.ToByte(Me.Type))

        ' Write title
        Me.Title.Serialize(pWriter)

        ' Write message
        Me.Message.Serialize(pWriter)

        ' Write additional information
        .Write(Me.AdditionalInformation)

        ' Write stacktrace
        .Write(Me.StackTrace)

        ' Write items
        .Write(Me.Items.Count)
        For Each lItem As NotificationItem In Me.Items
          lItem.Serialize(pWriter)
        Next

        ' Write categories
        .Write(Me.Categories.Count)
        For Each lCategory As NotificationCategory In Me.Categories
          lCategory.Serialize(pWriter)
        Next

      End With

    End Sub
    ''' <summary>
    ''' Constructor arguments are evaluated left to right, so the type byte, title, message and both
    ''' strings are read in the order Serialize wrote them; each For bound calls ReadInt32 once
    ''' before its loop starts, and a count of zero reads no items.
    ''' </summary>
    Friend Shared Function Deserialize(pReader As System.IO.BinaryReader) As Notification
      Dim lNotification As Notification = Nothing

      ' Create notification
      lNotification = New Notification(pReader.ReadByte, Localization.LocalizableString.Deserialize(pReader), Localization.LocalizableString.Deserialize(pReader), pReader.ReadString, pReader.ReadString)

      ' Read items
      For lLoop As Integer = 0 To pReader.ReadInt32 - 1
        lNotification.Items.Add(NotificationItem.Deserialize(pReader))
      Next

      ' Read categories
      For lLoop As Integer = 0 To pReader.ReadInt32 - 1
        lNotification.Categories.Add(NotificationCategory.Deserialize(pReader))
      Next

      ' Return notification
      Return lNotification

    End Function

#End Region

  End Class
End Namespace
