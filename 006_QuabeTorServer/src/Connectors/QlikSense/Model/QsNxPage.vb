' Describes a rectangular block of cells by top row, left column, width and height, and turns it
' into the qTop/qLeft/qWidth/qHeight object used in Qlik engine data requests. Distribute takes
' any number of blocks, drops empty ones by way of GetCellCount, and returns read-only row strips
' built with the constructor.
Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model
  Friend Class QsNxPage

#Region "Properties"
    ''' <summary>
    ''' The Integer.MinValue initializers are overwritten, since the constructor sets all four
    ''' fields; nothing changes them afterwards.
    ''' </summary>
    Private _Top As Integer = Integer.MinValue
    Friend ReadOnly Property Top As Integer
      Get
        Return _Top
      End Get
    End Property
    Private _Left As Integer = Integer.MinValue
    Friend ReadOnly Property Left As Integer
      Get
        Return _Left
      End Get
    End Property
    Private _Width As Integer = Integer.MinValue
    Friend ReadOnly Property Width As Integer
      Get
        Return _Width
      End Get
    End Property
    Private _Height As Integer = Integer.MinValue
    Friend ReadOnly Property Height As Integer
      Get
        Return _Height
      End Get
    End Property
#End Region

#Region "Construction"
    Friend Sub New(ByVal pTop As Integer, ByVal pLeft As Integer, ByVal pWidth As Integer, ByVal pHeight As Integer)
      _Top = pTop
      _Left = pLeft
      _Width = pWidth
      _Height = pHeight
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Keys carry the q prefix of the engine's NxPage structure, and the values are the four
    ''' properties unchanged.
    ''' </summary>
    Friend Function ToJsonObject() As JsonObject
      Dim lObject As New JsonObject()
      lObject("qTop") = Top
      lObject("qLeft") = Left
      lObject("qWidth") = Width
      lObject("qHeight") = Height
      Return lObject
    End Function

    ''' <summary>
    ''' Width 3 and Height 7000 give 21000. Distribute relies on a result of 0 to skip pages with no
    ''' width or no height.
    ''' </summary>
    Friend Function GetCellCount() As Integer
      Return Width * Height
    End Function

    ''' <summary>
    ''' Splits each page into horizontal strips of at most 10000 cells, or of one row where a row
    ''' holds more, keeping Left and Width.
    ''' Example: Width 3 and Height 7000 give a strip height of floor(10000/3) = 3333. That yields
    ''' strips of 3333, 3333 and 334 rows at Top, Top+3333 and Top+6666.
    ''' </summary>
    Friend Shared Function Distribute(ParamArray pPages() As QsNxPage) As IEnumerable(Of QsNxPage)
      Dim lPages As New List(Of QsNxPage)
      Dim lRequestedHeight As Integer = Integer.MinValue
      Dim lHandledHeight As Integer = Integer.MinValue
      Dim lRemainingHeight As Integer = Integer.MinValue
      Dim lMaximumHeight As Integer = Integer.MinValue
      For Each lPage In pPages
        If lPage.GetCellCount = 0 Then Continue For
        lRequestedHeight = 0
        lHandledHeight = 0
        lRemainingHeight = lPage.Height
        ' When Width exceeds 10000 the floor is 0, so Math.Max forces one row per strip; Width
        ' 25000 gives strips of one row, each holding 25000 cells.
        lMaximumHeight = Math.Max(1, Convert.ToInt32(Math.Floor(10000 / lPage.Width)))
        Do
          ' Checked before adding, so no strip is created with zero rows.
          If lRemainingHeight = 0 Then Exit Do
          lRequestedHeight = Math.Min(lMaximumHeight, lRemainingHeight)
          ' Each strip starts where the previous one ended, so the strips cover the page's rows
          ' once each and in order.
          lPages.Add(New QsNxPage(lPage.Top + lHandledHeight, lPage.Left, lPage.Width, lRequestedHeight))
          lRemainingHeight -= lRequestedHeight
          lHandledHeight += lRequestedHeight
          lRequestedHeight = 0
        Loop
      Next
      ' Wrapped read-only so callers cannot add or remove strips.
      Return New System.Collections.ObjectModel.ReadOnlyCollection(Of QsNxPage)(lPages)
    End Function
#End Region

  End Class
End Namespace
