' Lays out clickable tiles in a grid made of rows and cells. Rows stack vertically and split the
' height equally. Cells sit side by side in a row and split its width equally. Each cell shows a
' symbol above a caption. Each cell's onclick markup carries a request call naming the enclosing
' TileGrid, its CellClicked event and the cell's Key, so a click can be identified by that key.
Imports QuabeTor.Server.Web

Namespace Ui
Friend Class TileGrid
  Inherits StyleableControl

#Region "Component Classes"
  ''' <summary>
  ''' One horizontal line of cells, centred, with 50 spacing between cells.
  ''' </summary>
  Friend Class TileGridRow
    Inherits Control

#Region "Components"
#Region "Components"
    Private _Cells As New ComponentCollection(Of TileGridCell)(ChildComponents)
#End Region
#End Region
#Region "Component Accessors"
#End Region
#Region "Public Properties"
    Friend ReadOnly Property Cells As ComponentCollection(Of TileGridCell)
      Get
        Return _Cells
      End Get
    End Property
#End Region
#Region "Constructors"
    Public Sub New()

    End Sub
#End Region
#Region "Workers"
    Friend Overrides Function GetBoxWidth() As ComponentLength
      Return ComponentLength.FromPercentage(100)
    End Function
    Friend Overrides Function GetBoxHeight() As ComponentLength
      ' The height is an equal share of the grid. For example, with 4 rows each row gets 100 / 4 =
      ' 25%.
      Return ComponentLength.FromPercentage(100 / GetParent(Of TileGrid)().Rows.Count)
    End Function
    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      Return ControlStackDirection.Horizontal
    End Function
    Protected Overrides Function GetBoxStackSpacing() As Double
      Return 50
    End Function
    Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
      Return ControlHorizontalAlignment.Center
    End Function
#End Region
#Region "Event Handlers"
#End Region
#Region "Collection Event Handlers"
#End Region
  End Class
  ''' <summary>
  ''' A tile holding a symbol first and a caption label last. The Symbol and CaptionLabel accessors
  ''' depend on that order.
  ''' </summary>
  Friend Class TileGridCell
    Inherits SizableControl

#Region "Components"
    ''' <summary>
    ''' Fixed at construction. It is sent with the click request to tell cells apart.
    ''' </summary>
    Private _Key As String = String.Empty
#End Region
#Region "Component Accessors"
    Private ReadOnly Property Symbol As Symbol
      Get
        Return ChildComponents.First.CastAs(Of Symbol)
      End Get
    End Property
    Private ReadOnly Property CaptionLabel As Label
      Get
        Return ChildComponents.Last.CastAs(Of Label)
      End Get
    End Property
#End Region
#Region "Public Properties"
    Friend ReadOnly Property Key As String
      Get
        Return _Key
      End Get
    End Property
    Friend Property Caption As String
      Get
        Return CaptionLabel.Text
      End Get
      Set(value As String)
        CaptionLabel.Text = value
      End Set
    End Property
#End Region
#Region "Constructors"
    Friend Sub New(pKey As String, pSymbol As Symbol, pCaption As String)
      ChildComponents.AddItems(pSymbol,
                               New Label)
      Symbol.CustomCssClassName = "Base_TileGrid_Cell_Symbol"
      CaptionLabel.CustomCssClassName = "Base_TileGrid_Cell_Caption"

      _Key = pKey
      Caption = pCaption
    End Sub
#End Region
#Region "Workers"
    Protected Overrides Function GetBoxCssClassName() As String
      Return "Base_TileGrid_Cell"
    End Function
    Protected Overrides Function GetBoxCustomHtmlAttributes() As IEnumerable(Of HtmlAttribute)
      Dim lAttributes As New List(Of HtmlAttribute)
      lAttributes.AddRange(MyBase.GetBoxCustomHtmlAttributes)
      ' The request call names the enclosing TileGrid and its CellClicked event rather than the
      ' cell, with the cell's Key as the argument.
      lAttributes.Add(New HtmlAttribute("onclick", Page.CreateEventHandlingRequestCall(GetParent(Of TileGrid)(), "CellClicked", Key, String.Empty, True)))
      Return lAttributes
    End Function
    Friend Overrides Function GetBoxWidth() As ComponentLength
      ' The width is an equal share of the row. For example, with 3 cells each cell gets 100 / 3 ≈
      ' 33.33%.
      Return ComponentLength.FromPercentage(100 / GetParent(Of TileGridRow)().Cells.Count)
    End Function
    Friend Overrides Function GetBoxHeight() As ComponentLength
      Return ComponentLength.FromPercentage(100)
    End Function
    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      Return ControlStackDirection.Vertical
    End Function
    Protected Overrides Function GetBoxStackSpacing() As Double
      Return 5
    End Function
    Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
      Return ControlHorizontalAlignment.Center
    End Function
    Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
      Return ControlVerticalAlignment.Center
    End Function
#End Region
#Region "Event Handlers"
#End Region
#Region "Collection Event Handlers"
#End Region
  End Class
#End Region

#Region "Components"
  ''' <summary>
  ''' Rows wraps the grid's ChildComponents, so added rows are rendered children.
  ''' </summary>
  Private _Rows As New ComponentCollection(Of TileGridRow)(ChildComponents)
#End Region
#Region "Public Properties"
  Friend ReadOnly Property Rows As ComponentCollection(Of TileGridRow)
    Get
      Return _Rows
    End Get
  End Property
#End Region
#Region "Events"
  Friend Event CellClicked(pSender As String)
#End Region
#Region "Constructors"
  Public Sub New()

  End Sub
#End Region
#Region "Workers"
  Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
    Return ControlStackDirection.Vertical
  End Function
  Protected Overrides Function GetBoxStackSpacing() As Double
    Return 50
  End Function
  Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
    Return ControlHorizontalAlignment.Center
  End Function
  Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
    Return ControlVerticalAlignment.Center
  End Function
#End Region

End Class
End Namespace
