''' <summary>
''' Groups items under a localizable title. Items is read-only, so entries are added to it rather
''' than the collection being replaced.
''' </summary>
Public Class NotificationCategoryStructure
    Inherits InteropStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The title of the category.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Title As New LocalizableStringStructure
    ''' <summary>
    ''' The items of the category.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public ReadOnly Property Items As New InteropStructureCollection(Of NotificationItemStructure)
#End Region
End Class

''' <summary>
''' Title and Message start as empty localizable strings, not Nothing. Items holds loose entries,
''' while Categories groups further items under their own titles, so a notification nests two levels
''' deep. Items and Categories are read-only and created per instance.
''' </summary>
Public Class NotificationStructure
    Inherits InteropStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The type of the notification.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Type As NotificationType = NotificationType.Information
    ''' <summary>
    ''' The title.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Title As New LocalizableStringStructure
    ''' <summary>
    ''' The message.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Message As New LocalizableStringStructure
    ''' <summary>
    ''' Additional information.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property AdditionalInformation As String = String.Empty
    ''' <summary>
    ''' The stack trace.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property StackTrace As String = String.Empty
    ''' <summary>
    ''' The items.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public ReadOnly Property Items As New InteropStructureCollection(Of NotificationItemStructure)
    ''' <summary>
    ''' The categories.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public ReadOnly Property Categories As New InteropStructureCollection(Of NotificationCategoryStructure)
#End Region
End Class

''' <summary>
''' One line of a notification or category, carried as a localizable string.
''' </summary>
Public Class NotificationItemStructure
    Inherits InteropStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The message.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Message As New LocalizableStringStructure
#End Region
End Class
