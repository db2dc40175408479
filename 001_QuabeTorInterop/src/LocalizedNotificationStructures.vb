''' <summary>
''' Models a notification as plain data: a type that starts as Information, title, message,
''' additional information and stack trace text, loose item messages, and titled categories that
''' each hold their own items. Text properties start as empty strings. Each collection is created
''' with its owner and exposed read-only, so callers fill it rather than replace it.
''' </summary>
Public Class LocalizedNotificationCategoryStructure
    Inherits InteropStructure

    <InteropStructureProperty(False)> _
    Public Property Title() As String = String.Empty

    <InteropStructureProperty(False)> _
    Public ReadOnly Property Items() As New InteropStructureCollection(Of LocalizedNotificationItemStructure)

End Class


Public Class LocalizedNotificationItemStructure
    Inherits InteropStructure

    <InteropStructureProperty(False)> _
    Public Property Message() As String = String.Empty

End Class

Public Class LocalizedNotificationStructure
    Inherits InteropStructure

    <InteropStructureProperty(False)> _
    Public Property Type() As NotificationType = NotificationType.Information

    <InteropStructureProperty(False)> _
    Public Property Title() As String = String.Empty

    <InteropStructureProperty(False)> _
    Public Property Message() As String = String.Empty

    <InteropStructureProperty(False)> _
    Public Property AdditionalInformation() As String = String.Empty

    <InteropStructureProperty(False)> _
    Public Property StackTrace() As String = String.Empty

    <InteropStructureProperty(False)> _
    Public ReadOnly Property Items() As New InteropStructureCollection(Of LocalizedNotificationItemStructure)

    ''' <summary>
    ''' Categories sit beside Items, so one notification can mix loose and grouped messages.
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public ReadOnly Property Categories() As New InteropStructureCollection(Of LocalizedNotificationCategoryStructure)

End Class
