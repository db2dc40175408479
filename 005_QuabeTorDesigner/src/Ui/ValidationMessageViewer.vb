' Lists validation messages as rows, each with an icon, a localized caption for the message's
' target and the message text. It also lets the user jump to a row's target by clicking it.
' Setting Value calls Refresh, which sizes the content canvas to one row per message and then
' repaints. Each paint draws the rows and rebuilds a map from row rectangles to row indexes. Mouse
' moves use that map to track the hovered row, and a click on that row focuses the target's node
' in the report tree.
Imports QuabeTor.Designer.Data
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Rendering.GdiPlus

Namespace Ui
    Friend Class ValidationMessageViewer
        Inherits BaseControl

        Private m_Value As IEnumerable(Of ValidationMessage) = Nothing
        ''' <summary>
        ''' Set only while Refresh resizes the canvas, so that Render returns without drawing during
        ''' the resize.
        ''' </summary>
        Private Property SuppressRendering As Boolean = False

        Friend Property Value As IEnumerable(Of ValidationMessage)
            Get
                Return Me.m_Value
            End Get
            Set(ByVal value As IEnumerable(Of ValidationMessage))
                Me.m_Value = value
                Me.Refresh()
            End Set
        End Property

        ''' <summary>
        ''' Integer.MinValue means no row is hovered. Both the highlight in Render and
        ''' ContentCvs_Click test for this value.
        ''' </summary>
        Private Property CurrentlyHoveredItemIndex As Integer = Integer.MinValue
        ''' <summary>
        ''' Rebuilt on every Render, so it always describes the rows of the last paint.
        ''' </summary>
        Private ReadOnly Property ItemRegionsByIndex As New Dictionary(Of Rectangle, Integer)

        Public Sub New()
            MyBase.New()

            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Rows are laid out top to bottom; the row height is the scaled font height times 1.2,
        ''' truncated to an integer. The caption column takes a quarter of the width left after the
        ''' icon, and the message column is three times as wide. For example, with a scale of 1 and
        ''' a canvas 400 wide, the icon ends at 5+16=21. The caption column is then
        ''' (400-21-15)*0.25=91 wide and the message column 273 wide.
        ''' </summary>
        Private Sub Render(ByVal pDevice As Graphics)
            Dim aNormalFont As Font = Nothing
            Dim aNormalFontHeight As Integer = Integer.MinValue
            Dim aImageTextY As Integer = Integer.MinValue
            Dim aImageHeight As Integer = Integer.MinValue
            Dim aImageRectangle As Rectangle = Nothing
            Dim aTextRectangle As Rectangle = Nothing
            Dim aTextRectangle2 As Rectangle = Nothing
            Dim aRowIndex As Integer = Integer.MinValue

            If Me.Value Is Nothing Then Exit Sub
            If Me.SuppressRendering Then Exit Sub
            aNormalFont = New Font("Segoe UI", 9.75, FontStyle.Regular)
            aNormalFontHeight = Me.DpiContext.Scale(aNormalFont).Height * 1.2F
            aImageHeight = Me.DpiContext.Scale(16F)
            Me.ItemRegionsByIndex.Clear()
            aImageTextY = 0
            aRowIndex = 0
            For Each aValidationMessage As ValidationMessage In Me.Value
                If aRowIndex = Me.CurrentlyHoveredItemIndex Then pDevice.FillRectangle(Brushes.WhiteSmoke, 0, aImageTextY, Me.ContentCvs.Width, aNormalFontHeight)
                ' The icon is placed so that its 16-unit square is vertically centred within the
                ' row.
                aImageRectangle = New Rectangle(Me.DpiContext.Scale(5F), aImageTextY + ((aNormalFontHeight / 2D) - (aImageHeight / 2D)), aImageHeight, aNormalFontHeight)
                aTextRectangle = New Rectangle(aImageRectangle.Right + Me.DpiContext.Scale(5F), aImageTextY, (Me.ContentCvs.ClientRectangle.Width - aImageRectangle.Right - Me.DpiContext.Scale(15F)) * 0.25F, aNormalFontHeight)
                aTextRectangle2 = New Rectangle(aTextRectangle.Right + Me.DpiContext.Scale(5F), aImageTextY, aTextRectangle.Width * 3F, aNormalFontHeight)
                pDevice.DrawImage(aValidationMessage.Image, aImageRectangle.X, aImageRectangle.Y, aImageHeight, aImageHeight)
                GdiPlusRenderer.RenderText(pDevice, aTextRectangle, GdiPlusText.Parse(Me.GetTargetCaption(aValidationMessage.Target)), aNormalFont, Color.Black, HorizontalContentAlignment.Left, VerticalContentAlignment.Middle, False)
                GdiPlusRenderer.RenderText(pDevice, aTextRectangle2, GdiPlusText.Parse(aValidationMessage.Message), aNormalFont, Color.Black, HorizontalContentAlignment.Left, VerticalContentAlignment.Middle, False)
                ' The hit region spans the full canvas width, so the mouse handlers can match any
                ' point of the row, not just the text.
                Me.ItemRegionsByIndex.Add(New Rectangle(0, aImageTextY, Me.ContentCvs.Width, aNormalFontHeight), aRowIndex)
                aImageTextY += aNormalFontHeight
                aRowIndex += 1
            Next
            aNormalFont.Dispose()
        End Sub

        Public Overrides Sub Refresh()
            Dim aWidth As Integer = Integer.MinValue
            Dim aHeight As Integer = Integer.MinValue

            'Refreshing the control may result in a change in its size (if the "Value" contains more items
            'than before). In order to prevent an endless loop, we suppress all repaint operations before
            'adjusting the canvas size. After this adjustment has completed, we may call the original refresh
            'method, thus repainting the control.
            If Me.Value Is Nothing Then
                Me.ContentCvs.Size = New Size(Me.DpiContext.Scale(10F), Me.DpiContext.Scale(10F))
                Exit Sub
            End If
            Using aMeasureFont As New Font("Segoe UI", 9.75, FontStyle.Regular)
                ' Uses the same row height formula as Render, so the canvas fits all rows exactly;
                ' for example, rows 20 high and 3 messages give 60. The Math.Max keeps an empty
                ' list at a small minimum height.
                aHeight = Math.Max(CInt(Me.DpiContext.Scale(aMeasureFont).Height * 1.2F) * Me.Value.Count, Me.DpiContext.Scale(5F))
            End Using
            ' Leaves 30 scaled units of the control's client width uncovered by the canvas.
            aWidth = Me.ClientRectangle.Width - Me.DpiContext.Scale(30F)
            Me.SuppressRendering = True
            ' The canvas is resized only when its size actually differs, which avoids a needless
            ' resize and repaint.
            If (Me.ContentCvs.Width <> aWidth) OrElse (Me.ContentCvs.Height <> aHeight) Then Me.ContentCvs.Size = New Size(aWidth, aHeight)
            Me.SuppressRendering = False
            MyBase.Refresh()
        End Sub

        ''' <summary>
        ''' Element types are matched exactly on their runtime type, so a type not listed here,
        ''' including a subclass of a listed one, falls through to "?".
        ''' </summary>
        Private Function GetTargetCaption(ByVal pTarget As Object) As String
            If TypeOf pTarget Is ReportStructure Then
                Return Runtime.RuntimeContext.Localize("[@Designer.Phrase.Validator.Report.Title@]", CType(pTarget, ReportStructure).Name)
            End If
            If TypeOf pTarget Is ReportElementStructure Then
                Select Case pTarget.GetType
                    Case GetType(ChartReportElementStructure) : Return Runtime.RuntimeContext.Localize("[@Designer.Phrase.Validator.ChartReportElement.Title@]", CType(pTarget, ReportElementStructure).Name)
                    Case GetType(ExpressionReportElementStructure) : Return Runtime.RuntimeContext.Localize("[@Designer.Phrase.Validator.ExpressionReportElement.Title@]", CType(pTarget, ExpressionReportElementStructure).Name)
                    Case GetType(HyperlinkReportElementStructure) : Return Runtime.RuntimeContext.Localize("[@Designer.Phrase.Validator.HyperlinkReportElement.Title@]", CType(pTarget, HyperlinkReportElementStructure).Name)
                    Case GetType(TableReportElementStructure) : Return Runtime.RuntimeContext.Localize("[@Designer.Phrase.Validator.TableReportElement.Title@]", CType(pTarget, TableReportElementStructure).Name)
                    Case GetType(ImageReportElementStructure) : Return Runtime.RuntimeContext.Localize("[@Designer.Phrase.Validator.ImageReportElement.Title@]", CType(pTarget, ImageReportElementStructure).Name)
                    Case GetType(ConditionReportElementStructure) : Return Runtime.RuntimeContext.Localize("[@Designer.Phrase.Validator.ConditionReportElement.Title@]", CType(pTarget, ConditionReportElementStructure).Name)
                    Case GetType(RepeaterReportElementStructure) : Return Runtime.RuntimeContext.Localize("[@Designer.Phrase.Validator.RepeaterReportElement.Title@]", CType(pTarget, RepeaterReportElementStructure).Name)
                End Select
            End If
            Return "?"
        End Function

        Private Sub ContentCvs_Paint(sender As Object, e As PaintEventArgs) Handles ContentCvs.Paint
            Me.Render(e.Graphics)
        End Sub

        Private Sub ContentCvs_MouseLeave(sender As Object, e As EventArgs) Handles ContentCvs.MouseLeave
            Me.CurrentlyHoveredItemIndex = Integer.MinValue
            Me.ContentCvs.Refresh()
        End Sub

        ''' <summary>
        ''' Only the first region containing the pointer counts. The canvas is repainted only when
        ''' the hovered row changes. A point outside all regions leaves the previous hover in place
        ''' until MouseLeave resets it.
        ''' </summary>
        Private Sub ContentCvs_MouseMove(sender As Object, e As MouseEventArgs) Handles ContentCvs.MouseMove
            For Each aItem As KeyValuePair(Of Rectangle, Integer) In Me.ItemRegionsByIndex
                If aItem.Key.Contains(e.Location) Then
                    If Me.CurrentlyHoveredItemIndex = aItem.Value Then Exit Sub
                    Me.CurrentlyHoveredItemIndex = aItem.Value
                    Me.ContentCvs.Refresh()
                    Exit Sub
                End If
            Next
        End Sub

        ''' <summary>
        ''' Acts on the row last marked as hovered, not on the click position. Only report and
        ''' report element targets lead to a tree node being focused.
        ''' </summary>
        Private Sub ContentCvs_Click(sender As Object, e As EventArgs) Handles ContentCvs.Click
            Dim aTarget As Object = Nothing
            Dim aValidationMessage As ValidationMessage = Nothing

            If Me.CurrentlyHoveredItemIndex = Integer.MinValue Then Exit Sub
            If Me.Value Is Nothing Then Exit Sub
            aValidationMessage = Me.Value(Me.CurrentlyHoveredItemIndex)
            If aValidationMessage Is Nothing Then Exit Sub
            aTarget = aValidationMessage.Target
            If aTarget Is Nothing Then Exit Sub
            If Not (TypeOf aTarget Is ReportStructure OrElse TypeOf aTarget Is ReportElementStructure) Then Exit Sub
            Runtime.RuntimeContext.MainForm.ContentCxp.FocusReportTreeViewNode(aTarget)
        End Sub
    End Class
End Namespace
