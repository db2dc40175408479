' Shows a reference to one object inside a datasource and lets the user pick another through a
' browse dialog. The reference lives in the control's Tag. Setting Value repaints the canvas,
' whose Paint handler looks up the datasource and its cache under a data lock and draws the names
' and the object id. RequiredReportElementTypeName and RequiredFeatures pass through to the browse
' dialog. PerformLayouting places the panel, the browse button and the canvas from the current
' client size.
Imports System.Windows.Forms
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Rendering.GdiPlus
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Friend Class DatasourceObjectField
    Inherits BaseControl

    ''' <summary>
    ''' Setting the value refreshes the canvas so the new reference is drawn at once.
    ''' </summary>
    Friend Shadows Property Value As DatasourceObjectReferenceStructure
        Get
            Return CType(MyBase.Tag, DatasourceObjectReferenceStructure)
        End Get
        Set(value As DatasourceObjectReferenceStructure)
            MyBase.Tag = value
            ValueCvs.Refresh()
        End Set
    End Property


    Friend Property RequiredReportElementTypeName As String = String.Empty

    ''' <summary>
    ''' A mutable list: callers add features to it before the user browses, and it is copied to an
    ''' array when the dialog opens.
    ''' </summary>
    Friend ReadOnly Property RequiredFeatures As New List(Of DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType)


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Friend Sub PerformLayouting()
        With BackgroundPnl
            .Left = DpiContext.Scale(1)
            .Top = DpiContext.Scale(1)
            ' Insets the panel by one scaled pixel on every side; at 100% scaling a 340-wide
            ' client gives a 338-wide panel.
            .Width = ClientRectangle.Width - 2 * .Left
            .Height = ClientRectangle.Height - 2 * .Top
        End With
        With EditLbl
            .Image = DpiContext.Scale(My.Resources.Image_Browse_CCC)
            .Width = DpiContext.Scale(16)
            .Height = BackgroundPnl.Height - 2
            .Left = BackgroundPnl.Width - .Width - 1
            .Top = 1
        End With
        With ValueCvs
            .Top = 0
            .Left = DpiContext.Scale(5)
            ' The canvas starts 5 scaled pixels in and keeps the same gap before the button, so at
            ' 100% its width is EditLbl.Left - 10.
            .Width = EditLbl.Left - 2 * .Left
            .Height = BackgroundPnl.Height
        End With
    End Sub

    Private Sub EditLbl_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditLbl.MouseEnter
        ' Hover highlight; MouseLeave restores the control color.
        EditLbl.BackColor = New ProfessionalColorTable().ButtonCheckedHighlight
    End Sub

    Private Sub EditLbl_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditLbl.MouseLeave
        EditLbl.BackColor = Color.FromKnownColor(KnownColor.Control)
    End Sub

    Private Sub EditLbl_Click(sender As Object, e As EventArgs) Handles EditLbl.Click
        With New BrowseDatasourceObjectForm(RequiredReportElementTypeName, RequiredFeatures.ToArray())
            ' Value changes only on OK, so cancelling keeps the old reference.
            If .ShowDialog() = DialogResult.OK Then
                Value = .Value
            End If
        End With
    End Sub

    Private Sub ValueCvs_Paint(sender As Object, e As PaintEventArgs) Handles ValueCvs.Paint
        Dim qDatasource As DatasourceStructure = Nothing
        Dim qDatasourceCache As DatasourceCacheStructure = Nothing

        ' With no reference, nothing is drawn.
        If Value IsNot Nothing Then
            Using DataContext.CreateLock
                qDatasource = DataContext.GetDatasource(Value.DatasourceId)
                qDatasourceCache = DataContext.GetDatasourceCache(Value.DatasourceId)
            End Using
            ' Builds markup with the bold datasource name and a colon, then the object name if a
            ' cache exists, then the id in parentheses; for example, datasource Sales, object
            ' Orders and id 7 give "Sales: Orders (7)" with "Sales:" in bold.
            GdiPlusRenderer.RenderText(e.Graphics, New Rectangle(0, 0, ValueCvs.ClientRectangle.Width, ValueCvs.ClientRectangle.Height), GdiPlusText.Parse("<b>" & If(qDatasource Is Nothing, String.Empty, qDatasource.Name) & ":</b>" & If(qDatasourceCache Is Nothing, String.Empty, Space(1) & qDatasourceCache.GetObject(Value.ObjectId).Name) & " (" & Value.ObjectId & ")"), FontManager.GetNormalUiFont(9.75F, FontStyle.Regular), Color.Black, HorizontalContentAlignment.Left, VerticalContentAlignment.Middle, False)
        End If
    End Sub

End Class

End Namespace
