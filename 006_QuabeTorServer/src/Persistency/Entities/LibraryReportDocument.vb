' Stores a report document in a library, adding a thumbnail image and a list of users to the
' inherited report data. The copy constructor builds one from any report document by copying its
' fields and rendering a fresh thumbnail from it.
Imports QuabeTor.Server.Cms.DocumentManagement
Imports QuabeTor.Server.Persistency.Model
Imports System.Drawing

Namespace Persistency.Entities

''' <summary>
''' Represents a library report document.
''' </summary>
Friend Class LibraryReportDocument
    Inherits ReportDocument

#Region "Properties"
    ''' <summary>
    ''' The thumbnail of this document.
    ''' </summary>
    <EntityProperty>
    Friend Property Thumbnail As Image = Nothing

    ''' <summary>
    ''' The list is created once here; the read-only Users property hands out this same instance, so
    ''' callers change it in place.
    ''' </summary>
    Private _Users As New EntityList(Of User)

    ''' <summary>
    ''' The list of users.
    ''' </summary>
    <ChildEntityList(ChildEntityListFeature.Indexed, ChildEntityListFeature.CascadedRemoval)>
    Friend ReadOnly Property Users As EntityList(Of User)
        Get
            Return _Users
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Leaves Thumbnail as Nothing and inherited values at their defaults.
    ''' </summary>
    Friend Sub New()

    End Sub

    ''' <summary>
    ''' Implements a copy constructor.
    ''' </summary>
    ''' <param name="pReportDocument"></param>
    Friend Sub New(pReportDocument As ReportDocument)
        Workspace = pReportDocument.Workspace
        ' The thumbnail is rendered from the source document, not copied from a stored image.
        Thumbnail = pReportDocument.RenderThumbnail()
        Origin = pReportDocument.Origin
        OriginId = pReportDocument.OriginId
        OriginName = pReportDocument.OriginName
        Title = pReportDocument.Title
        FileType = pReportDocument.FileType
        Content = pReportDocument.Content
        CreationDateTimeUtc = pReportDocument.CreationDateTimeUtc
        ExpirationDateTimeUtc = pReportDocument.ExpirationDateTimeUtc
        Tags = pReportDocument.Tags
        ' Parameter values are added into this document's own list rather than assigned.
        ParameterValues.AddRange(pReportDocument.ParameterValues)
    End Sub
#End Region

End Class
End Namespace
