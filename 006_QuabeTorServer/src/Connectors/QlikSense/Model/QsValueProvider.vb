' An abstract wrapper around the JSON definition of one hypercube value, exposing its title,
' number format, alignment, representation settings, attribute expression ids and tags. The
' constructor stores the JSON and the two indexes, parses the number format and works out Hidden
' once. Every other property re-reads the JSON on each access. Several properties throw for values
' they do not recognize, and a missing key often counts as unrecognized, so callers must be ready
' for exceptions.
Imports System.Collections.ObjectModel
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Data

Namespace Connectors.QlikSense.Model

  Friend MustInherit Class QsValueProvider

#Region "Properties"

    Friend ReadOnly Property JsonObject As JsonObject
      Get
        Return m_JsonObject
      End Get
    End Property
    Private m_JsonObject As JsonObject = Nothing

    ''' <summary>
    ''' Id is the definition index, not the ordered index.
    ''' </summary>
    Friend ReadOnly Property Id As Integer
      Get
        Return DefinitionIndex
      End Get
    End Property

    Friend ReadOnly Property Title As String
      Get
        Return JsonObject.GetString("qFallbackTitle", "")
      End Get
    End Property

    Friend ReadOnly Property NumberFormat As QsNumberFormat
      Get
        Return m_NumberFormat
      End Get
    End Property
    Private m_NumberFormat As QsNumberFormat = Nothing

    Friend ReadOnly Property TextAlignment As QsTextAlignment
      Get
        ' With no textAlign object, or with its auto flag set, the result is Auto. Otherwise align
        ' must be left, center or right, and a missing align throws because "" matches none of
        ' them.
        If JsonObject.GetObject("textAlign", Nothing) Is Nothing Then Return QsTextAlignment.Auto
        If JsonObject.GetBoolean("textAlign/auto", False) Then Return QsTextAlignment.Auto
        Dim sAlign As String = JsonObject.GetString("textAlign/align", "").ToLower
        Select Case sAlign
          Case "left"
            Return QsTextAlignment.Left
          Case "center"
            Return QsTextAlignment.Centered
          Case "right"
            Return QsTextAlignment.Right
          Case Else
            Throw New Exception($"The text alignment '{JsonObject.GetString("textAlign/align", "")}' is not supported.")
        End Select
      End Get
    End Property

    Friend ReadOnly Property UrlPosition As QsUrlPosition
      Get
        ' A missing urlPosition throws, because the empty default matches no case.
        Select Case JsonObject.GetString("representation/urlPosition", "").ToLower
          Case "attribute"
            Return QsUrlPosition.Attribute
          Case "dimension"
            Return QsUrlPosition.Dimension
          Case Else
            Throw New Exception($"The URL position '{JsonObject.GetString("representation/urlPosition", "")}' is not supported.")
        End Select
      End Get
    End Property

    Friend ReadOnly Property HyperlinkUrl As String
      Get
        Return JsonObject.GetString("representation/linkUrl", "")
      End Get
    End Property

    Friend ReadOnly Property HyperlinkLabel As String
      Get
        Return JsonObject.GetString("representation/urlLabel", "")
      End Get
    End Property

    ''' <summary>
    ''' Representation type of a dimension value or measure value
    ''' </summary>
    Friend ReadOnly Property RepresentationType As QsRepresentationType
      Get
        ' A missing type defaults to "text" and gives Text. The error message, however, reads with
        ' an empty default, so it shows the actual stored value.
        Select Case JsonObject.GetString("representation/type", "text").ToLower
          Case "text"
            Return QsRepresentationType.Text
          Case "url"
            Return QsRepresentationType.Url
          Case "image"
            Return QsRepresentationType.Image
          Case Else
            Throw New Exception($"The representation type '{JsonObject.GetString("representation/type", "")}' is not supported.")
        End Select
      End Get
    End Property

    Friend ReadOnly Property ImageRepresentationType As QsImageRepresentationType
      Get
        ' Returning early for non-image values keeps a missing imageSetting from throwing.
        If RepresentationType <> QsRepresentationType.Image Then Return QsImageRepresentationType.None
        Select Case JsonObject.GetString("representation/imageSetting", "").ToLower
          ' Given this mapping, ImageUrl returns data only when imageSetting is "url", and
          ' ImageLabel only when it is "label".
          Case "url"
            Return QsImageRepresentationType.DataContainsLabel
          Case "label"
            Return QsImageRepresentationType.DataContainsUrl
          Case Else
            Throw New Exception($"The image representation type '{JsonObject.GetString("representation/imageSetting", "")}' is not supported.")
        End Select
      End Get
    End Property

    ''' <summary>
    ''' Data used to render the image from
    ''' </summary>
    Friend ReadOnly Property ImageUrl As String
      Get
        ' This goes through ImageRepresentationType, so it can throw for an unsupported
        ' representation type or image setting.
        If ImageRepresentationType <> QsImageRepresentationType.DataContainsLabel Then Return String.Empty
        Return JsonObject.GetString("representation/imageUrl", "")
      End Get
    End Property

    ''' <summary>
    ''' Data bound for the tooltip
    ''' </summary>
    Friend ReadOnly Property ImageLabel As String
      Get
        If ImageRepresentationType <> QsImageRepresentationType.DataContainsUrl Then Return String.Empty
        Return JsonObject.GetString("representation/imageLabel", "")
      End Get
    End Property

    Friend ReadOnly Property ImageAlignment As HorizontalContentAlignment
      Get
        Dim sImagePosition As String = JsonObject.GetString("representation/imagePosition", "")
        ' Only the prefix of the position is checked, and the check is case-sensitive, so
        ' "topCenter" gives Left and "bottomRight" gives Right. A missing position throws.
        If sImagePosition.StartsWith("top") Then Return HorizontalContentAlignment.Left
        If sImagePosition.StartsWith("center") Then Return HorizontalContentAlignment.Centered
        If sImagePosition.StartsWith("bottom") Then Return HorizontalContentAlignment.Right
        Throw New Exception($"The image alignment '{sImagePosition}' is not supported.")
      End Get
    End Property

    ''' <summary>
    ''' List of attribute expression ids that are defined on the dimension
    ''' </summary>
    Friend ReadOnly Property AttributeExpressionIds As IEnumerable(Of String)
      Get
        Dim sAttrExprIds As New List(Of String)
        ' The list is rebuilt from qAttrExprInfo on every read. A missing id becomes an empty
        ' string.
        For Each sAttrExprObj In JsonObject.GetArray("qAttrExprInfo")
          sAttrExprIds.Add(sAttrExprObj.GetString("id", ""))
        Next
        Return New ReadOnlyCollection(Of String)(sAttrExprIds)
      End Get
    End Property

    ''' <summary>
    ''' Field tags assigned to the value
    ''' </summary>
    Friend ReadOnly Property Tags As String()
      Get
        Dim sTags As New List(Of String)
        For Each sTag In JsonObject.GetArray("qTags", New JsonArray())
          sTags.Add(sTag.AsValue.GetString())
        Next
        Return sTags.ToArray()
      End Get
    End Property

    ''' <summary>
    ''' Boolean indicating whether the value provider is hidden in the original app
    ''' </summary>
    Friend ReadOnly Property Hidden As Boolean
      Get
        Return m_Hidden
      End Get
    End Property
    Private m_Hidden As Boolean = False

    Friend ReadOnly Property DefinitionIndex As Integer
      Get
        Return m_DefinitionIndex
      End Get
    End Property
    ''' <summary>
    ''' Integer.MinValue stays only until the constructor sets the real index.
    ''' </summary>
    Private m_DefinitionIndex As Integer = Integer.MinValue

    Friend ReadOnly Property OrderedIndex As Integer
      Get
        Return m_OrderedIndex
      End Get
    End Property
    Private m_OrderedIndex As Integer = Integer.MinValue

#End Region

#Region "Constructors"

    Friend Sub New(pJsonObject As JsonObject, pDefinitionIndex As Integer, pOrderedIndex As Integer)
      m_JsonObject = pJsonObject
      ' The number format is parsed once here; Nothing is passed when qNumFormat is absent.
      m_NumberFormat = QsNumberFormat.FromNumFormatJsonObject(pJsonObject.GetObject("qNumFormat", Nothing))
      m_DefinitionIndex = pDefinitionIndex
      m_OrderedIndex = pOrderedIndex
      ' Hidden is fixed at construction and does not follow later changes to the JSON.
      m_Hidden = IsHidden(pJsonObject)
    End Sub

#End Region

#Region "Functions"

    Friend Shared Function IsHidden(pJsonObject As JsonObject) As Boolean
      ' The presence of a qError key marks the value hidden, whatever that key holds. The method
      ' is shared, so it can test raw JSON before any wrapper exists.
      Return pJsonObject.HasProperty("qError")
    End Function

    Friend Function HasAttributeExpressionId(pExpressionId As String) As Boolean
      ' Each use of AttributeExpressionIds rebuilds the list from the JSON, so qAttrExprInfo is
      ' read again on every pass.
      For sIndex As Integer = 0 To AttributeExpressionIds.Count - 1
        If AttributeExpressionIds(sIndex) = pExpressionId Then Return True
      Next
      Return False
    End Function

    Friend Function GetAttributeExpressionIndex(pExpressionId As String) As Integer
      For sIndex As Integer = 0 To AttributeExpressionIds.Count - 1
        If AttributeExpressionIds(sIndex) = pExpressionId Then Return sIndex
      Next
      ' The index is the position in qAttrExprInfo. Integer.MinValue means the id was not found.
      Return Integer.MinValue
    End Function

#End Region

  End Class

End Namespace
