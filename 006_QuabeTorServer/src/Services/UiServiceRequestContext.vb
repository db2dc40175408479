' Records, for each thread and UI request, what event handling changed, and turns it into an XML
' list of client instructions. The constructor first lets ServiceRequestContext fill the general
' request fields, then sets the session, the page and fresh empty collections. Code running during
' the event records updated or created components, a download, a redirection, script blocks and a
' focus target in these shared fields. GetClientInstructionsResponse must be called before
' disposal, because disposal clears both the base fields and the UI fields.
Namespace Services

  Friend Class UiServiceRequestContext
    Inherits ServiceRequestContext
    Implements IDisposable

    ''' <summary>
    ''' Lets code check whether it is running inside a UI request before it touches Session, Page or
    ''' the component sets, which are Nothing outside one.
    ''' </summary>
    <ThreadStatic>
    Private Shared m_DoesExist As Boolean = False

    Friend Shared Property DoesExist As Boolean
      Get
        Return m_DoesExist
      End Get
      Private Set(value As Boolean)
        m_DoesExist = value
      End Set
    End Property

    <ThreadStatic>
    Private Shared m_Session As UiServiceSession = Nothing

    Friend Shared Property Session As UiServiceSession
      Get
        Return m_Session
      End Get
      Private Set(value As UiServiceSession)
        m_Session = value
      End Set
    End Property

    <ThreadStatic>
    Private Shared m_Page As Ui.Page = Nothing

    Friend Shared Property Page As Ui.Page
      Get
        Return m_Page
      End Get
      Private Set(value As Ui.Page)
        m_Page = value
      End Set
    End Property

    <ThreadStatic>
    Private Shared m_UpdatedComponents As HashSet(Of Ui.Component) = Nothing

    Friend Shared Property UpdatedComponents As HashSet(Of Ui.Component)
      Get
        Return m_UpdatedComponents
      End Get
      Private Set(value As HashSet(Of Ui.Component))
        m_UpdatedComponents = value
      End Set
    End Property

    <ThreadStatic>
    Private Shared m_CreatedComponents As HashSet(Of Ui.Component) = Nothing

    Friend Shared Property CreatedComponents As HashSet(Of Ui.Component)
      Get
        Return m_CreatedComponents
      End Get
      Private Set(value As HashSet(Of Ui.Component))
        m_CreatedComponents = value
      End Set
    End Property

    <ThreadStatic>
    Private Shared m_FileDownloadId As Guid = Guid.Empty

    Private Shared Property FileDownloadId As Guid
      Get
        Return m_FileDownloadId
      End Get
      Set(value As Guid)
        m_FileDownloadId = value
      End Set
    End Property

    ''' <summary>
    ''' Guid.Empty in FileDownloadId means no download is pending.
    ''' </summary>
    Private Shared ReadOnly Property HasFileDownload As Boolean
      Get
        If FileDownloadId <> Guid.Empty Then Return True
        Return False
      End Get
    End Property

    <ThreadStatic>
    Private Shared m_RedirectionUrl As String = String.Empty

    Friend Shared Property RedirectionUrl As String
      Get
        Return m_RedirectionUrl
      End Get
      Set(value As String)
        m_RedirectionUrl = value
      End Set
    End Property

    Friend Shared ReadOnly Property HasRedirectionUrl As Boolean
      Get
        If RedirectionUrl <> String.Empty Then Return True
        Return False
      End Get
    End Property

    <ThreadStatic>
    Private Shared m_RedirectionTarget As Web.HtmlLinkTarget = Web.HtmlLinkTarget.Self

    Friend Shared Property RedirectionTarget As Web.HtmlLinkTarget
      Get
        Return m_RedirectionTarget
      End Get
      Set(value As Web.HtmlLinkTarget)
        m_RedirectionTarget = value
      End Set
    End Property

    <ThreadStatic>
    Private Shared m_JavaScriptCodeBlocks As Collections.ConcurrentList(Of String) = Nothing

    Friend Shared Property JavaScriptCodeBlocks As Collections.ConcurrentList(Of String)
      Get
        Return m_JavaScriptCodeBlocks
      End Get
      Private Set(value As Collections.ConcurrentList(Of String))
        m_JavaScriptCodeBlocks = value
      End Set
    End Property

    <ThreadStatic>
    Private Shared m_FocusInputId As Guid = Guid.Empty

    Friend Shared Property FocusInputId As Guid
      Get
        Return m_FocusInputId
      End Get
      Set(value As Guid)
        m_FocusInputId = value
      End Set
    End Property

    Friend Sub New(pService As UiService, pUrl As Data.Url, pParameters As Dictionary(Of String, String), pSession As UiServiceSession, pUser As Persistency.Entities.User, pPage As Ui.Page)
      MyBase.New(pService, pUrl, pParameters, pUser)

      CreateContext(pSession, pPage)
      ' Makes the session's workspace the current one for code that runs under this context.
      Persistency.Entities.Workspace.Current = pSession.CurrentWorkspace
    End Sub

    Protected Shared Sub CreateContext(pSession As UiServiceSession, pPage As Ui.Page)
      Session = pSession
      Page = pPage

      ' Fresh sets for each request keep changes recorded in one request out of the next request
      ' on the same thread.
      UpdatedComponents = New HashSet(Of Ui.Component)
      CreatedComponents = New HashSet(Of Ui.Component)

      FileDownloadId = Guid.Empty
      RedirectionUrl = String.Empty

      DoesExist = True

      JavaScriptCodeBlocks = New Collections.ConcurrentList(Of String)

      FocusInputId = Guid.Empty
    End Sub

    Protected Shared Sub DestroyContext()
      DoesExist = False

      Session = Nothing
      Page = Nothing

      ' Assumes CreateContext ran on this thread; if it did not, UpdatedComponents is Nothing and
      ' Clear throws.
      UpdatedComponents.Clear()
      UpdatedComponents = Nothing

      CreatedComponents.Clear()
      CreatedComponents = Nothing

      FileDownloadId = Guid.Empty
      RedirectionUrl = String.Empty

      JavaScriptCodeBlocks = Nothing

      FocusInputId = Guid.Empty
    End Sub

    Friend Shared Sub InstructFileDownload(pId As Guid)
      ' Only records the id; unlike the other overload, it adds nothing to the session's
      ' DownloadsById.
      FileDownloadId = pId
    End Sub

    Friend Shared Sub InstructFileDownload(pDownload As Http.HttpFileDownload)
      ' Each call creates a new id and stores the download under it, so a later DownloadFile
      ' request can fetch it. A second call in the same request replaces FileDownloadId, so only
      ' the last download is announced, although both stay in DownloadsById. Needs a live context,
      ' because Session is Nothing otherwise.
      FileDownloadId = Guid.NewGuid()
      Session.DownloadsById.Add(FileDownloadId, pDownload)
    End Sub

    Friend Shared Function GetClientInstructionsResponse() As Http.HttpResponse
      Dim lXmlDocument As New Xml.XmlDocument
      Dim lComponents As New List(Of Ui.Component)
      Dim lSettingOfChildNotNecessary As Boolean = False
      Dim lReachableComponents As New List(Of Ui.Component)

      ' Ignore any updates performed on components that were create newly
      For Each lComponent In CreatedComponents
        Do While UpdatedComponents.Contains(lComponent)
          UpdatedComponents.Remove(lComponent)
        Loop
      Next

      ' Copies the remaining components into a list that the following steps prune.
      For Each lComponent In UpdatedComponents
        If lComponents.Contains(lComponent) Then Continue For
        lComponents.Add(lComponent)
      Next

      ' In the next loop, only the page itself and the components returned by
      ' Page.GetAllComponents survive; any other component updated during the event gets no
      ' instruction.
      lReachableComponents.Add(Page)
      lReachableComponents.AddRange(Page.GetAllComponents)

      For Each lComponent In lComponents.ToList
        If lReachableComponents.Contains(lComponent) = False Then
          lComponents.Remove(lComponent)
        End If
      Next

      ' Components with a parent are not necessary and need not to be set
      Do
        ' Example: if a panel and a label inside it are both listed, the label is removed and only
        ' the panel is sent. Only Ui.Control ancestors count, and the pass repeats until a whole
        ' pass removes nothing.
        lSettingOfChildNotNecessary = False

        For Each lComponent In lComponents.ToList
          For Each lFindParent In lComponents.OfType(Of Ui.Control)
            If lComponent.GetParents.Contains(lFindParent) Then
              lComponents.Remove(lComponent)
              lSettingOfChildNotNecessary = True
              Exit For
            End If
          Next
        Next
      Loop Until lSettingOfChildNotNecessary = False

      lXmlDocument = New Xml.XmlDocument
      lXmlDocument.RootElement = New Xml.XmlElement("ClientInstructions")

      ' Instructions go out in a fixed order: content updates, then the download, the redirection,
      ' each script block, and the focus target last.
      For Each lComponent In lComponents
        lXmlDocument.RootElement.AppendElement((New Ui.SetComponentContentClientInstruction(lComponent)).ToXmlElement)
      Next

      If HasFileDownload Then lXmlDocument.RootElement.AppendElement(Ui.DownloadFileClientInstruction.FromServiceProvidedDownloadId(FileDownloadId).ToXmlElement)
      If HasRedirectionUrl Then lXmlDocument.RootElement.AppendElement(Ui.InvokeUrlClientInstruction.FromCustomUrl(RedirectionUrl, RedirectionTarget).ToXmlElement)

      For Each lJavaScriptCodeBlock In JavaScriptCodeBlocks
        lXmlDocument.RootElement.AppendElement(New Ui.ExecuteJavaScriptClientInstruction(lJavaScriptCodeBlock).ToXmlElement)
      Next

      If FocusInputId <> Guid.Empty Then lXmlDocument.RootElement.AppendElement((New Ui.FocusInputClientInstruction(FocusInputId)).ToXmlElement)

      Return Http.HttpResponse.FromXmlDocument(lXmlDocument)
    End Function

    Protected Overrides Sub Dispose()
      ' Shared methods cannot be overridden, so the base Dispose clears the general request fields
      ' through its own DestroyContext. This class's DestroyContext then clears the UI fields.
      MyBase.Dispose()
      DestroyContext()
    End Sub

  End Class

End Namespace
