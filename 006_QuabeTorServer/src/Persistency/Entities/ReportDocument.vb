' ReportDocument stores a generated file's bytes and file type, plus metadata recording where the
' file came from: a report, a datasource object, a merge or a conversion. The Title and Tags
' setters and every SetOrigin method rebuild SearchText through RecalculateSearchText, so the
' indexed search value follows those changes. Assigning OriginName directly does not rebuild it.
' GetOriginCaption turns the origin into a localizable phrase, and RenderThumbnail chooses a
' preview image according to FileType.
Imports System.Drawing
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
 Partial Friend Class ReportDocument
  Inherits WorkspaceEntity

#Region "Persistent properties"
  ''' <summary>
  ''' Backing field for Title, so that its setter can refresh SearchText after storing the value.
  ''' </summary>
  Protected m_Title As String = String.Empty
  ''' <summary>
  ''' A Nothing array is allowed here, and RecalculateSearchText then adds no tag values.
  ''' </summary>
  Protected m_Tags As String() = Nothing

  <EntityProperty(EntityPropertyFeature.Indexed)>
  Friend Property Origin As ReportDocumentOrigin = ReportDocumentOrigin.Report

  <EntityProperty(EntityPropertyFeature.Indexed)>
  Friend Property OriginId As Guid = Guid.Empty

  <EntityProperty()>
  Friend Property OriginName As String = String.Empty

  <EntityProperty(EntityPropertyFeature.Indexed)>
  Friend Property Title As String
    Get
      Return m_Title
    End Get
    Set(value As String)
      m_Title = value
      RecalculateSearchText()
    End Set
  End Property

  <EntityProperty()>
  Friend Property FileType As FileType = FileType.Unknown

  <EntityProperty()>
  Friend Property Content As Byte() = Nothing

  <EntityProperty(EntityPropertyFeature.Indexed)>
  Friend Property CreationDateTimeUtc As Date = Date.UtcNow

  <EntityProperty(EntityPropertyFeature.Indexed)>
  Friend Property ExpirationDateTimeUtc As Date = Date.MaxValue

  <EntityProperty()>
  Friend Property Tags As String()
    Get
      Return m_Tags
    End Get
    Set(value As String())
      m_Tags = value
      RecalculateSearchText()
    End Set
  End Property

  ''' <summary>
  ''' Derived from Title, OriginName and Tags, so a value assigned here directly is overwritten by
  ''' the next call to RecalculateSearchText.
  ''' </summary>
  <EntityProperty(EntityPropertyFeature.Indexed)>
  Friend Property SearchText As String = String.Empty

  <ChildEntityList()>
  Friend ReadOnly Property ParameterValues As New EntityList(Of EvaluatedParameterValue)
#End Region

#Region "Not persistent properties"

#End Region

#Region "Construction and disposal"
  ''' <summary>
  ''' Leaves every property at its declared default, with Origin set to Report and an empty
  ''' OriginId.
  ''' </summary>
  Friend Sub New()
  End Sub

  Friend Sub New(pReport As Report, pTitle As String, pFileType As FileType, pContent As Byte(), pParameterValues As IEnumerable(Of EvaluatedParameterValue), pExpirationDateTimeUtc As Date)
    ' SetOriginReport at the end of this constructor assigns the same workspace again.
    Me.Workspace = pReport.Workspace
    ' The Title setter already builds SearchText here, before OriginName is known, so
    ' SetOriginReport must run last to rebuild it with the report name.
    Me.Title = pTitle
    Me.FileType = pFileType
    Me.Content = pContent
    Me.CreationDateTimeUtc = Date.UtcNow
    Me.ExpirationDateTimeUtc = pExpirationDateTimeUtc

    ParameterValues.AddRange(pParameterValues)

    'Report
    SetOriginReport(pReport)
  End Sub

  Friend Sub New(pWorkspace As Workspace, pOrigin As ReportDocumentOrigin, pOriginId As Guid, pOriginName As String, pTitle As String, pFileType As FileType, pContent As Byte(), pParameterValues As IEnumerable(Of EvaluatedParameterValue), pExpirationDateTimeUtc As Date)
    Me.Workspace = pWorkspace
    ' OriginName is assigned before Title, so the search text built by the Title setter already
    ' includes it and needs no extra rebuild.
    Me.Origin = pOrigin
    Me.OriginId = pOriginId
    Me.OriginName = pOriginName
    Me.Title = pTitle
    Me.FileType = pFileType
    Me.Content = pContent
    Me.CreationDateTimeUtc = Date.UtcNow
    Me.ExpirationDateTimeUtc = pExpirationDateTimeUtc

    ParameterValues.AddRange(pParameterValues)
  End Sub
#End Region

#Region "Finalization"
#End Region

#Region "Public interface"
  Friend Function GetOriginCaption() As LocalizableString
    Select Case Origin
      Case ReportDocumentOrigin.Report
        ' Report and DatasourceObject phrases receive OriginName as an argument, while the merge
        ' and conversion phrases take none because those origins store an empty name.
        Return New LocalizableString($"[@{LocalizationSupporter.GetEntityTypeRootNamespace(GetType(ReportDocument))}.Phrase.OriginCaption.Report@]", CType(OriginName, LocalizableString))

      Case ReportDocumentOrigin.DatasourceObject
        Return New LocalizableString($"[@{LocalizationSupporter.GetEntityTypeRootNamespace(GetType(ReportDocument))}.Phrase.OriginCaption.DatasourceObject@]", CType(OriginName, LocalizableString))

      Case ReportDocumentOrigin.MergeOperation
        Return New LocalizableString($"[@{LocalizationSupporter.GetEntityTypeRootNamespace(GetType(ReportDocument))}.Phrase.OriginCaption.MergeOperation@]")

      Case ReportDocumentOrigin.ConversionOperation
        Return New LocalizableString($"[@{LocalizationSupporter.GetEntityTypeRootNamespace(GetType(ReportDocument))}.Phrase.OriginCaption.ConversionOperation@]")

      Case Else
        ' Any origin value outside the four handled cases has no caption and raises an error.
        Throw New Exception($"The caption of the origin '{Origin.ToString}' could not be created.")
    End Select
  End Function

  Friend Sub SetOriginReport(pReport As Report)
    Me.Origin = ReportDocumentOrigin.Report
    Me.OriginId = pReport.Id
    Me.OriginName = pReport.Name
    Me.Workspace = pReport.Workspace
    RecalculateSearchText()
  End Sub

  ''' <summary>
  ''' Clears the id and name, so SearchText keeps an empty slot, for example "╯Q1╯╯" for Title "Q1"
  ''' with no tags.
  ''' </summary>
  Friend Sub SetOriginMergeOperation()
    Me.Origin = ReportDocumentOrigin.MergeOperation
    Me.OriginId = Guid.Empty
    Me.OriginName = String.Empty
    RecalculateSearchText()
  End Sub

  Friend Sub SetOriginConversionOperation()
    Me.Origin = ReportDocumentOrigin.ConversionOperation
    Me.OriginId = Guid.Empty
    Me.OriginName = String.Empty
    RecalculateSearchText()
  End Sub

  Friend Sub SetOriginDatasourceObject(pDatasourceObject As DatasourceObjectReference)
    Me.Origin = ReportDocumentOrigin.DatasourceObject
    Me.OriginId = pDatasourceObject.Datasource.Id
    ' Combines the datasource name with the object title, for example "Sales: Orders" for
    ' datasource "Sales" and object "Orders".
    Me.OriginName = $"{pDatasourceObject.Datasource.Name}: {pDatasourceObject.GetDatasourceObjectTitle}"
    Me.Workspace = pDatasourceObject.Datasource.Workspace
    RecalculateSearchText()
  End Sub

  Friend Function RenderThumbnail() As Image
    Select Case FileType
      Case FileType.AdobePdfDocument
        ' The password comes from the current task execution context when one exists, and
        ' otherwise an empty string is passed.
        Using vAdobePdfDocument As New AdobePdfDocument(Content, If(TaskExecutionContext.Current Is Nothing, String.Empty, TaskExecutionContext.Current.GetReportDocumentPassword(Me)))
          Return vAdobePdfDocument.GetThumbnail
        End Using

      Case FileType.CsvFile
        ' CSV and XML files are not rendered from their content and get a fixed resource image
        ' instead.
        Return My.Resources.BaseResources.Image_ReportDocumentThumbnail_Csv_100

      Case FileType.HtmlDocument
        Using vHtmlDocument As New HtmlDocument(Content)
          Return vHtmlDocument.GetThumbnail
        End Using

      Case FileType.MicrosoftExcelWorkbook, FileType.MicrosoftExcelMacroEnabledWorkbook
        Using vMicrosoftExcelWorkbook As New MicrosoftExcelWorkbook(Content)
          Return vMicrosoftExcelWorkbook.GetThumbnail
        End Using

      Case FileType.MicrosoftPowerPointPresentation
        Using vMicrosoftPowerPointPresentation As New MicrosoftPowerPointPresentation(Content)
          Return vMicrosoftPowerPointPresentation.GetThumbnail
        End Using

      Case FileType.MicrosoftWordDocument
        Using vMicrosoftWordDocument As New MicrosoftWordDocument(Content)
          Return vMicrosoftWordDocument.GetThumbnail
        End Using

      Case FileType.BmpImage, FileType.PngImage, FileType.JpegImage
        Dim vGraphic As New Graphic(ImageSupporter.ConvertToImage(Content), 1D)
        ' Scales the longer side to 150 while keeping the aspect ratio. A 600×300 image becomes
        ' 150 by CInt(300×0.25) = 75, and a square image takes the second branch and becomes
        ' 150×150.
        Return If(vGraphic.IntendedWidth > vGraphic.IntendedHeight,
                  vGraphic.GetResizedGraphic(150, CInt(vGraphic.IntendedHeight * (150D / vGraphic.IntendedWidth))).Image,
                  vGraphic.GetResizedGraphic(CInt(vGraphic.IntendedWidth * (150D / vGraphic.IntendedHeight)), 150).Image)

      Case FileType.XmlFile
        Return My.Resources.BaseResources.Image_ReportDocumentThumbnail_Xml_100

      Case Else
        ' Types without a case, including the Unknown default, cannot be previewed and raise an
        ' error.
        Throw New Exception($"Thumbnails cannot be rendered for file type '{FileType.ToString}'.")
    End Select
  End Function

  Friend Sub RecalculateSearchText()
    Dim vValues As New List(Of String)

    vValues.Add(Title)
    vValues.Add(OriginName)
    If Tags IsNot Nothing Then vValues.AddRange(Tags)

    ' The delimiter also wraps both ends, so Title "Sales", OriginName "Q1" and Tags {"a"} give
    ' "╯Sales╯Q1╯a╯". This lets a search match a whole value by including the delimiters.
    SearchText = $"╯{String.Join("╯", vValues)}╯"
  End Sub
#End Region

#Region "Nested types"
  ''' <summary>
  ''' GetOriginCaption handles exactly these four members.
  ''' </summary>
  Friend Enum ReportDocumentOrigin As Byte
    Report = 0
    DatasourceObject = 1
    MergeOperation = 2
    ConversionOperation = 3
  End Enum
#End Region

End Class
End Namespace
