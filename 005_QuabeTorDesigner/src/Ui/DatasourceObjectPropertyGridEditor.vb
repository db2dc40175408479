' A property-grid input field that holds one datasource object reference and shows it as text,
' with a browse button to pick another. The reference is stored in the browse label's Tag. Setting
' Value rewrites the text box under a DataContext lock, and any resulting text change commits the
' value through RaiseValueCommitted. The browse dialog is filtered by
' RequiredReportElementTypeName and the RequiredFeatures list, and GetDatasourceObject resolves
' the stored reference back to the object.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Data

Namespace Ui
Friend Class DatasourceObjectPropertyGridEditor
    Inherits InputFieldPropertyGridEditor

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    Public Property Value() As DatasourceObjectReferenceStructure
        Get
            Return Me.EditLbl.Tag
        End Get
        Set(ByVal value As DatasourceObjectReferenceStructure)
            Dim pDatasourceObject As DatasourceObjectStructure = Nothing
            ' Storing the Tag and reading the names share one lock, so the shown text matches the
            ' data at the moment of assignment.
            Using DataContext.CreateLock
                Me.EditLbl.Tag = value
                If value Is Nothing Then
                    Me.TextFld.Text = String.Empty
                Else
                    Dim pDatasource = DataContext.GetDatasource(value.DatasourceId)
                    pDatasourceObject = DataContext.GetDatasourceObject(value.DatasourceId, value.ObjectId)
                    ' An unresolved object blanks the text, but Tag still keeps the reference, so
                    ' Value does not return Nothing.
                    If pDatasourceObject Is Nothing Then
                        Me.TextFld.Text = String.Empty
                    ElseIf pDatasourceObject.Name <> String.Empty Then
                        ' For example, datasource "Orders", object "Customer" and id 7 give
                        ' "Orders: Customer (7)". An unnamed object gives "Orders: 7".
                        Me.TextFld.Text = pDatasource.Name & ": " & pDatasourceObject.Name & " (" & pDatasourceObject.ObjectId & ")"
                    Else
                        Me.TextFld.Text = pDatasource.Name & ": " & pDatasourceObject.ObjectId
                    End If
                End If
            End Using

        End Set
    End Property

    ''' <summary>
    ''' Browsable so the element type filter can be set in the designer's property window.
    ''' </summary>
    <ComponentModel.Browsable(True)>
    Public Property RequiredReportElementTypeName As String = String.Empty

    ''' <summary>
    ''' Callers fill this list in place. It is copied to an array each time the dialog opens.
    ''' </summary>
    Friend ReadOnly Property RequiredFeatures As New List(Of DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType)

    Friend Overrides Sub ApplyLayout()
        MyBase.ApplyLayout()

        With Me.EditLbl
            .Font = DpiContext.Scale(FontManager.GetNormalUiFont(6))
            .Width = DpiContext.Scale(16.4R)
            .Height = DpiContext.Scale(21)
            ' Centres the button vertically in the container and pulls it in from the right edge
            ' by the container's Top plus one pixel.
            .Top = CInt(Me.FieldContainerPnl.Top + (Me.FieldContainerPnl.Height / 2D - .Height / 2D))
            .Left = Me.FieldContainerPnl.Right - .Width - 1 - Me.FieldContainerPnl.Top
            .Image = DpiContext.Scale(My.Resources.Image_Browse_CCC)
        End With

        With Me.TextFld
            .Font = DpiContext.Scale(FontManager.GetNormalUiFont(9))
            ' The vertical centring offset is reused as left padding, and the width leaves room
            ' for the button plus that padding on both sides.
            .Top = CInt(Me.FieldContainerPnl.Height / 2D - .Height / 2D)
            .Left = Me.FieldContainerPnl.Left + .Top
            .Width = Me.FieldContainerPnl.Width - Me.EditLbl.Width - 2 * .Top
        End With
    End Sub

    Friend Function GetDatasourceObject() As DatasourceObjectStructure
        If Me.Value Is Nothing Then Return Nothing
        Using DataContext.CreateLock
            ' Returns Nothing when the datasource is gone, without asking for the object.
            If DataContext.GetDatasource(Me.Value.DatasourceId) Is Nothing Then
                Return Nothing
            Else
                Return DataContext.GetDatasourceObject(Me.Value.DatasourceId, Me.Value.ObjectId)
            End If
        End Using
    End Function

    Private Sub EditLbl_MouseEnter(sender As Object, e As EventArgs) Handles EditLbl.MouseEnter
        EditLbl.BackColor = (New System.Windows.Forms.ProfessionalColorTable).ButtonCheckedHighlight
    End Sub

    Private Sub EditLbl_MouseLeave(sender As Object, e As EventArgs) Handles EditLbl.MouseLeave
        EditLbl.BackColor = Color.FromKnownColor(KnownColor.Control)
    End Sub

    Private Sub EditLbl_Click(sender As Object, e As EventArgs) Handles EditLbl.Click
        Dim pForm = New BrowseDatasourceObjectForm(Me.RequiredReportElementTypeName, Me.RequiredFeatures.ToArray)
        ' Only an OK result replaces the value. The new value commits through the text change it
        ' causes.
        If pForm.ShowDialog = DialogResult.OK Then
            Me.Value = pForm.Value
            pForm = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Any edit to the text box commits, whether typed by the user or written by the Value setter.
    ''' </summary>
    Private Sub TextFld_TextChanged(sender As Object, e As EventArgs) Handles TextFld.TextChanged
        RaiseValueCommitted()
    End Sub
End Class
End Namespace
