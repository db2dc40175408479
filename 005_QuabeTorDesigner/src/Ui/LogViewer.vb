' Draws a list of execution log entries on a scrollable canvas and opens a detail dialog for the
' row that is clicked. Assigning Entries forces a full redraw. QueryContentSize reports a height
' of one fixed-height row per entry. Render paints only the rows that touch the invalidated
' region, but it walks every entry so that group indentation stays right, and it rebuilds the
' entry-to-rectangle map. The click handler reads that map, so a click only finds rows laid out by
' the latest render.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Rendering.GdiPlus

Namespace Ui

Friend Class LogViewer
    Inherits QuabeTor.Designer.Ui.BaseControl

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region "Fields"

    ''' <summary>
    ''' The sequence is enumerated twice per layout, by Count for the size and by For Each in
    ''' Render, so a lazy sequence is evaluated again each time.
    ''' </summary>
    Private m_Entries As IEnumerable(Of ExecutionLogEntryStructure) = Nothing
    Private m_Font As Font = Nothing

#End Region

#Region "Properties"

    Friend Property Entries As IEnumerable(Of ExecutionLogEntryStructure)
        Get
            Return Me.m_Entries
        End Get
        Set(ByVal pValue As IEnumerable(Of ExecutionLogEntryStructure))

            ' The canvas is redrawn on every assignment, so a replacement of equal length or
            ' Nothing does not keep the current drawing.
            Me.m_Entries = pValue

            Me.CanvasCvs.PerformRendering(True)

        End Set
    End Property

    ''' <summary>
    ''' Cleared and refilled on every render. Add throws if two entries in the sequence compare
    ''' equal as keys.
    ''' </summary>
    Private ReadOnly Property RegionsByEntry As New Dictionary(Of ExecutionLogEntryStructure, Rectangle)

#End Region

#Region "Private methods"

    ''' <summary>
    ''' The font is created on first use and then reused, so every row shares one instance.
    ''' </summary>
    Private Function GetFont() As Font
        If Me.m_Font Is Nothing Then
            Me.m_Font = New Font("Segoe UI", 9.0!, FontStyle.Regular)
        End If
        Return Me.m_Font
    End Function

    ''' <summary>
    ''' Row height is the font height times 1.2, then DPI-scaled. For example, a font height of 15
    ''' gives 18 before scaling.
    ''' </summary>
    Private Function GetEntryHeight() As Integer
        Return Me.DpiContext.Scale(Me.GetFont().Height * 1.2!)
    End Function

#End Region

#Region "Events"

    ''' <summary>
    ''' Width follows the available width. Height is the entry count times the row height, e.g. 10
    ''' rows of 18 give 180, and 0 when Entries is Nothing.
    ''' </summary>
    Private Sub CanvasCvs_QueryContentSize(ByRef pSize As Size, ByVal pAvailableSize As Size) Handles CanvasCvs.QueryContentSize
        pSize = New Size(pAvailableSize.Width, If(Me.Entries Is Nothing, 0, Me.Entries.Count) * Me.GetEntryHeight)
    End Sub

    Private Sub CanvasCvs_Render(ByVal pDevice As GdiPlusDevice, ByVal pSection As Rectangle, ByVal pRegion As Rectangle) Handles CanvasCvs.Render

        Dim lDoRender As Boolean = False
        Dim lRegion As Rectangle = Rectangle.Empty
        Dim lEntryWidth As Integer = Integer.MinValue
        Dim lEntryTop As Integer = 0
        Dim lFixedIndent As Integer = 0
        Dim lDynamicIndent As Integer = 0
        Dim lIconImage As Image = Nothing
        Dim lIconVerticalPadding As Integer = Integer.MinValue
        Dim lEntryNumber As Integer = 0
        Dim lIconInformation As Image = My.Resources.Image_Information_016
        Dim lIconWarning As Image = My.Resources.Image_Warning_016
        Dim lIconCriticalError As Image = My.Resources.Image_Exception_016
        Dim lEntryBackColor As Color = Color.White
        Dim lEntryHeight As Integer = Integer.MinValue
        Dim lEntryFont As Font = Nothing

        Me.RegionsByEntry.Clear()

        If Me.Entries IsNot Nothing Then

            lEntryFont = Me.GetFont()
            lEntryHeight = Me.GetEntryHeight()
            ' Centres the 16-pixel icon vertically: half the row height minus half the icon, e.g.
            ' 18 / 2 - 8 = 1 before scaling.
            lIconVerticalPadding = (lEntryHeight / 2.0) - Me.DpiContext.Scale(8.0!)

            With Me.CanvasCvs.GetCanvasSize()
                lEntryWidth = .Width
            End With

            lEntryNumber = 0
            ' Starting at minus the section offset places rows in viewport coordinates, so rows
            ' scrolled above the view get negative tops.
            lEntryTop = -1 * pSection.Y

            For Each lEntry In Me.Entries

                lEntryNumber += 1
                lRegion = New Rectangle(0, lEntryTop, lEntryWidth, lEntryHeight)
                ' Rows outside the invalidated region are skipped for drawing, but their indent
                ' and region are still tracked below.
                lDoRender = pRegion.IntersectsWith(lRegion)

                If lDoRender Then

                    ' Striping counts from the first entry, not the first visible one, so a row
                    ' keeps its colour while scrolling.
                    If lEntryNumber Mod 2 = 1 Then
                        lEntryBackColor = Color.White
                    Else
                        lEntryBackColor = Color.FromArgb(250, 250, 250)
                    End If

                    Using lBrush As New SolidBrush(lEntryBackColor)
                        pDevice.GdiGraphics.FillRectangle(lBrush, New Rectangle(0, lEntryTop, Me.ClientRectangle.Width, lEntryHeight))
                    End Using

                    Select Case lEntry.Notification.Type

                        Case NotificationType.Information
                            lIconImage = lIconInformation

                        Case NotificationType.Warning
                            lIconImage = lIconWarning

                        Case NotificationType.[Exception]
                            lIconImage = lIconCriticalError

                    End Select

                    pDevice.GdiGraphics.DrawImage(lIconImage, New Rectangle(Me.DpiContext.Scale(2.0!), lEntryTop + lIconVerticalPadding, Me.DpiContext.Scale(16.0!), Me.DpiContext.Scale(16.0!)))
                    pDevice.RenderText(New Rectangle(Me.DpiContext.Scale(22.0!), lEntryTop, Me.ClientRectangle.Width, lEntryHeight), TimeZone.CurrentTimeZone.ToLocalTime(lEntry.DateTimeOfOccurrenceUtc).ToString("HH:mm:ss"), lEntryFont, Color.FromArgb(80, 80, 80), HorizontalContentAlignment.Left, VerticalContentAlignment.Middle, False)

                    ' The indent is read before the group counter changes below. An OpenGroup row
                    ' therefore sits at the current level and its children sit one deeper. A
                    ' CloseGroup row is drawn one level out, so it lines up with its opener.
                    Select Case lEntry.IndentType

                        Case ExecutionLogEntryStructure.ExecutionLogEntryIndentType.None
                            lDynamicIndent = 0

                        Case ExecutionLogEntryStructure.ExecutionLogEntryIndentType.Fixed
                            lDynamicIndent = lEntry.IndentParameter

                        Case ExecutionLogEntryStructure.ExecutionLogEntryIndentType.CloseGroup
                            lDynamicIndent = lFixedIndent - 1

                        Case Else
                            lDynamicIndent = lFixedIndent

                    End Select

                    pDevice.RenderText(New Rectangle(Me.DpiContext.Scale(70.0!) + (lDynamicIndent * Me.DpiContext.Scale(10.0!)), lEntryTop, Me.ClientRectangle.Width, lEntryHeight), lEntry.Notification.Message, lEntryFont, Color.FromArgb(80, 80, 80), HorizontalContentAlignment.Left, VerticalContentAlignment.Middle, False)

                End If

                ' Runs for every entry, drawn or not, so rows further down get the right nesting.
                Select Case lEntry.IndentType

                    Case ExecutionLogEntryStructure.ExecutionLogEntryIndentType.OpenGroup
                        lFixedIndent += 1

                    Case ExecutionLogEntryStructure.ExecutionLogEntryIndentType.CloseGroup
                        lFixedIndent -= 1

                End Select

                ' Adding the section offset back stores the rectangle in content coordinates
                ' rather than viewport coordinates.
                Me.RegionsByEntry.Add(lEntry, New Rectangle(0, lEntryTop + pSection.Y, Me.ClientRectangle.Width, lEntryHeight))
                lEntryTop += lEntryHeight

            Next

        End If

        ' The three icons are fetched from resources at the start of each render and released here
        ' once drawing is done.
        lIconInformation.Dispose()
        lIconWarning.Dispose()
        lIconCriticalError.Dispose()

    End Sub

    Private Sub CanvasCvs_CanvasClicked(ByVal pLocation As Point) Handles CanvasCvs.CanvasClicked

        Dim lEntry As ExecutionLogEntryStructure = Nothing

        ' Row rectangles are stacked without overlap, so at most one matches. A click below the
        ' last row matches none and opens nothing.
        For Each lPair In Me.RegionsByEntry
            If lPair.Value.Contains(pLocation) Then
                lEntry = lPair.Key
            End If
        Next

        If lEntry IsNot Nothing Then
            ' The dialog is modal and is disposed when it closes.
            Using lForm As LogEntryForm = New LogEntryForm()
                lForm.ShowDialog(lEntry)
            End Using
        End If

    End Sub

#End Region

End Class
End Namespace
