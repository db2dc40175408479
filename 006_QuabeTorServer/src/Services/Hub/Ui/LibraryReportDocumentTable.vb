' Shows one page of a user's library report documents, with a paginator above a table that has one
' row per document and download and delete buttons on each row. The owner supplies each page
' through SetData, which caches the list and total count, recomputes the page count and rebuilds
' every row. When the paginator's page changes, RequestData is raised with the first document
' index of that page, and the owner answers by calling SetData again. Deleting re-renders from the
' cached list, without a new query.
Option Strict On
Option Explicit On
Option Infer Off

Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Hub.Ui
    Friend Class LibraryReportDocumentTable
        Inherits SizableControl

        Private m_Documents As EntityList(Of LibraryReportDocument) = Nothing

        ''' <summary>
        ''' The argument is a zero-based offset into the full filtered document set, not a page
        ''' number.
        ''' </summary>
        Friend Event RequestData(ByVal pFirstReportDocumentIndex As Integer)

        ''' <summary>
        ''' Page size, set once in the constructor and replacing the Integer.MinValue default.
        ''' SetData divides by it to get the page count, and the paginator handler multiplies by it
        ''' to get the offset.
        ''' </summary>
        Friend ReadOnly Property MaximumDocumentCount As Integer = Integer.MinValue

        Private ReadOnly Property DocumentsPaginator As Paginator

            Get

                ' Index 0 is valid only because the constructor adds the Paginator first.
                Return Me.ChildComponents(0).CastAs(Of Paginator)()

            End Get

        End Property

        Private ReadOnly Property DocumentTable As Table

            Get

                ' Index 1 is the Table, the second component added in the constructor.
                Return Me.ChildComponents(1).CastAs(Of Table)()

            End Get

        End Property

        ''' <summary>
        ''' Kept so that a delete can redraw the current page without querying again.
        ''' </summary>
        Private Property CachedDocuments As EntityList(Of LibraryReportDocument) = Nothing

        ''' <summary>
        ''' Count of all matching documents across every page, not just the cached page, so the page
        ''' count can be recomputed.
        ''' </summary>
        Private Property CachedTotalCount As Integer = Integer.MinValue

        Friend Sub New(ByVal pMaximumDocumentCount As Integer)

            ' The five text columns share 100 percent of the width (20+30+10+25+15), and the two
            ' button columns get a fixed 20 each.
            Me.ChildComponents.AddItems(
                New Paginator(),
                New Table({
                    New Table.TableColumn("[@HubService.Ui.LibraryReportDocumentTable.ThumbnailColumn.Title@]", ComponentLength.FromPercentage(20), ControlHorizontalAlignment.Center),
                    New Table.TableColumn("[@HubService.Ui.LibraryReportDocumentTable.TitleColumn.Title@]", ComponentLength.FromPercentage(30), ControlHorizontalAlignment.Left),
                    New Table.TableColumn("[@HubService.Ui.LibraryReportDocumentTable.FileTypeColumn.Title@]", ComponentLength.FromPercentage(10), ControlHorizontalAlignment.Left),
                    New Table.TableColumn("[@HubService.Ui.LibraryReportDocumentTable.OriginColumn.Title@]", ComponentLength.FromPercentage(25), ControlHorizontalAlignment.Left),
                    New Table.TableColumn("[@HubService.Ui.LibraryReportDocumentTable.CreatedColumn.Title@]", ComponentLength.FromPercentage(15), ControlHorizontalAlignment.Center),
                    New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
                    New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)
                }))

            Me._MaximumDocumentCount = pMaximumDocumentCount

            AddHandler Me.DocumentsPaginator.CurrentPageChanged, AddressOf Me.DocumentsPaginator_CurrentPageChanged

            AddHandler Me.DocumentTable.CellButtonClicked, AddressOf Me.DocumentsTable_CellButtonClicked

        End Sub

        Friend Overrides Function GetBoxStackDirection() As ControlStackDirection

            Return ControlStackDirection.Vertical

        End Function

        Protected Overrides Function GetBoxStackSpacing() As Double

            Return 15

        End Function

        Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment

            Return ControlHorizontalAlignment.Left

        End Function

        Friend Sub SetData(ByVal pDocuments As EntityList(Of LibraryReportDocument), ByVal pTotalCount As Integer)

            Me.CachedDocuments = pDocuments
            Me.CachedTotalCount = pTotalCount

            ' Integer / Integer yields a Double here, so the ceiling rounds up partial pages. For
            ' example, 12 documents at 5 per page gives ceil(2.4) = 3 pages, and 0 documents still
            ' gives 1 page.
            Me.DocumentsPaginator.SetData(CInt(Math.Max(1, Math.Ceiling(Me.CachedTotalCount / Me.MaximumDocumentCount))))

            With Me.DocumentTable.Rows

                .Clear()

                For Each lReportDocument As LibraryReportDocument In pDocuments

                    ' The row's Tag holds the entity itself, which the button handler casts back
                    ' to find the document to act on.
                    With .AddItem(New Table.TableRow(lReportDocument)).Cells

                        .Add(New Table.TablePictureCell(lReportDocument.Thumbnail))
                        .Add(New Table.TableTextCell(lReportDocument.Title, False))
                        .Add(New Table.TableTextCell(IoSupporter.GetShortName(lReportDocument.FileType), False))
                        .Add(New Table.TableTextCell(lReportDocument.GetOriginCaption().GetLocalizedText(), False))

                        ' The cell gets both the formatted text and the local DateTime value, each
                        ' converted from UTC with the current user's settings.
                        .Add(New Table.TableTextCell(ServiceRequestContext.User.FormatShortDateTime(ServiceRequestContext.User.ConvertUtcToLclDateTime(lReportDocument.CreationDateTimeUtc), " "), ServiceRequestContext.User.ConvertUtcToLclDateTime(lReportDocument.CreationDateTimeUtc), False))

                        ' The first argument, "Download" or "Delete", comes back as pSender and
                        ' must match the Select Case labels in the click handler.
                        .Add(New Table.TableButtonCell("Download", Symbol.Download, "[@HubService.Ui.LibraryReportDocumentTable.DownloadButton.Tooltip@]"))
                        .Add(New Table.TableButtonCell("Delete", Symbol.Delete, "[@HubService.Ui.LibraryReportDocumentTable.DeleteButton.Tooltip@]"))

                    End With

                Next

            End With

        End Sub

        Private Sub DocumentsTable_CellButtonClicked(pSender As String, pData As String)

            Select Case pSender

                Case "Download"

                    ' pData identifies the clicked row, and its Tag is the document placed there
                    ' by SetData.
                    Dim lReportDocument As LibraryReportDocument = DirectCast(Me.DocumentTable.GetRow(pData).Tag, LibraryReportDocument)

                    ' Invalid file-name characters in the title become "_", and the extension is
                    ' derived from the document's file type.
                    Dim lFileDownload As HttpFileDownload = HttpFileDownload.CreateFromFile(lReportDocument.FileType, lReportDocument.Content, IoSupporter.GetValidFileName(lReportDocument.Title, "_") & IoSupporter.GetExtension(lReportDocument.FileType))

                    Call UiServiceRequestContext.InstructFileDownload(lFileDownload)

                Case "Delete"

                    Call Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateReallyDeleteThisItemUiNotification(),
                                                                               Sub(pResult)
                                                                                   If pResult.HasBeenCancelled = False Then

                                                                                       ' The row is looked up only after the user confirms,
                                                                                       ' so nothing changes on cancel.
                                                                                       Dim lReportDocument As LibraryReportDocument = DirectCast(Me.DocumentTable.GetRow(pData).Tag, LibraryReportDocument)

                                                                                       ' Delete from users
                                                                                       ' If last delete completely

                                                                                       lReportDocument.Users.Remove(ServiceRequestContext.User.Id)

                                                                                       ' Removal is per user: the entity is deleted
                                                                                       ' outright only when no user references it,
                                                                                       ' otherwise the shrunken Users list is saved.
                                                                                       If lReportDocument.Users.Count = 0 Then
                                                                                           lReportDocument.Delete()
                                                                                       Else
                                                                                           lReportDocument.Persist()
                                                                                       End If

                                                                                       Me.CachedDocuments.Remove(lReportDocument.Id)

                                                                                       ' The total drops by one, so the page count may
                                                                                       ' shrink. For example, 6 documents at 5 per page is
                                                                                       ' 2 pages, and after one delete it is 1.
                                                                                       Me.SetData(Me.CachedDocuments, Me.CachedTotalCount - 1)

                                                                                   End If
                                                                               End Sub))

            End Select

        End Sub

        Private Sub DocumentsPaginator_CurrentPageChanged(pCurrentPage As Integer)

            ' Pages are 1-based, so page 3 with 5 per page requests offset (3 - 1) * 5 = 10.
            RaiseEvent RequestData((pCurrentPage - 1) * Me.MaximumDocumentCount)

        End Sub

    End Class

End Namespace
