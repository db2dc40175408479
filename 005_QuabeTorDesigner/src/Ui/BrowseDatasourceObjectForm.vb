' Shows a dialog for picking one datasource object out of every cached datasource, and returns the
' choice as a datasource and object id pair in Value. The constructor stores an optional required
' report element type name and required features, and Initialize then sizes and localizes the form
' and fills the list through ReloadItems. Each change of the filter text rebuilds the list from
' DataContext under its lock. The OK button, a double click and Enter on a single match all accept
' the selection. The form owns the regular item font and disposes it when the form itself is
' disposed.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Data


Namespace Ui
Friend Class BrowseDatasourceObjectForm
    Inherits BaseForm

#Region "Construction and Destruction"
    Friend Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Initialize Form
        Initialize()

    End Sub

    ''' <summary>
    ''' The requirements must be stored before Initialize runs, because Initialize calls
    ''' ReloadItems, which reads them. Calling this with no features gives an empty array, so no
    ''' feature check is applied.
    ''' </summary>
    Friend Sub New(pRequiredReportElementTypeName As String, _
                   ParamArray pRequiredFeatures As DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType())

        ' This call is required by the designer.
        InitializeComponent()

        ' Set properties
        _RequiredReportElementTypeName = pRequiredReportElementTypeName
        ' This assigns the backing field of the read-only auto property, which only a constructor
        ' may do.
        _RequiredFeatures = pRequiredFeatures

        ' Initialize Form
        Initialize()

    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' This is assigned only when OK is pressed with exactly one item selected, so it stays Nothing
    ''' after Cancel or a plain close.
    ''' </summary>
    Friend Value As DatasourceObjectReferenceStructure = Nothing

    ''' <summary>
    ''' When empty, objects of any report element type are listed.
    ''' </summary>
    Friend ReadOnly Property RequiredReportElementTypeName As String = String.Empty

    ''' <summary>
    ''' The empty default means the parameterless constructor lists objects without any feature
    ''' check.
    ''' </summary>
    Private ReadOnly Property RequiredFeatures As DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType() = New DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType() {}
#End Region

#Region "Override Methods"
    Friend Overrides Sub Initialize()

        ' Size and position the form.
        Width = DpiContext.Scale(850)
        Height = DpiContext.Scale(650)
        ' Centering comes after sizing so that it uses the final scaled size.
        CenterToParent()

        ' Set form texts
        Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceObjectForm.Title@]")
        ItemsLvw_NameClm.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceObjectForm.ItemsLvw.NameClm@]")
        ItemsLvw_ObjectIdClm.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceObjectForm.ItemsLvw.ObjectIdClm@]")
        ItemsLvw_TypeClm.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceObjectForm.ItemsLvw.TypeClm@]")
        ItemsLvw_ContainedInClm.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceObjectForm.ItemsLvw.ContainedInClm@]")
        ItemsLvw_DatasourceClm.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceObjectForm.ItemsLvw.DatasourceClm@]")

        ' Perform initial layouting.
        MyBase.Initialize()

        ' Reload items
        ReloadItems()

    End Sub

    ''' <summary>
    ''' Cancel sits in the bottom-right corner, OK sits 3 scaled pixels to its left, and the list
    ''' fills the gap between the filter and the buttons. For example, at scale 1 with a client
    ''' height of 600, OK.Top is 564 and FilterFld.Bottom is 37, so the list is 507 high at top 47
    ''' and ends 10 pixels above the buttons.
    ''' </summary>
    Friend Overrides Sub PerformLayouting()

        ' Perform initial layouting.
        MyBase.PerformLayouting()

        ' Layout controls
        With ImagesIlt
            ' Initialize images
            .Images.Clear()
            .ImageSize = New Size(DpiContext.Scale(16), DpiContext.Scale(16))
            .Images.Add("Image.DatasourceElement.016", My.Resources.Image_DatasourceElement_016)
        End With
        With FilterFld
            .Width = ClientRectangle.Width - DpiContext.Scale(20)
            .Height = DpiContext.Scale(27)
            .Left = DpiContext.Scale(10)
            .Top = DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With CancelBtn
            .Width = DpiContext.Scale(28)
            .Height = DpiContext.Scale(26)
            .Left = ClientRectangle.Width - DpiContext.Scale(10) - .Width
            .Top = ClientRectangle.Height - DpiContext.Scale(10) - .Height
            .Image = DpiContext.Scale(My.Resources.Image_Cancel_016)
        End With
        With OkayBtn
            .Width = CancelBtn.Width
            .Height = CancelBtn.Height
            .Left = CancelBtn.Left - DpiContext.Scale(3) - .Width
            .Top = CancelBtn.Top
            .Image = DpiContext.Scale(My.Resources.Image_Okay_016)
        End With
        With ItemsLvw
            .Font = DpiContext.Scale(FontManager.GetNormalUiFont(10, FontStyle.Bold))
            .Width = FilterFld.Width
            .Height = OkayBtn.Top - FilterFld.Bottom - DpiContext.Scale(20)
            .Left = DpiContext.Scale(10)
            .Top = FilterFld.Bottom + DpiContext.Scale(10)
            For Each myColumnHeader In .Columns
                ' The list width minus 25 scaled pixels is split evenly across the columns. For
                ' example, a width of 814 with 5 columns gives (814-25)/5 = 157.8, which becomes
                ' about 158 per column.
                myColumnHeader.Width = (.Width - DpiContext.Scale(25)) / .Columns.Count
            Next
        End With

    End Sub
#End Region

#Region "Event Handlers and Helpers"
    ''' <summary>
    ''' This regular-style copy of the list's bold font is used by every item. It is rebuilt on each
    ''' reload and disposed with the form.
    ''' </summary>
    Private _ItemsRegularFont As Font = Nothing

    ''' <summary>
    ''' The list is rebuilt with datasources ordered by name and objects ordered by name then
    ''' ObjectId. An object must pass the text filter, then the report element type check, then the
    ''' feature check before it is added.
    ''' </summary>
    Private Sub ReloadItems()

        ' Declare local variables
        Dim myItem As ListViewItem = Nothing
        ' Both the filter and the compared fields are lowercased, so matching is a
        ' case-insensitive substring test, and an empty filter matches everything.
        Dim myFilterValue As String = FilterFld.Value.ToLower()
        Dim mySkipItem As Boolean = False

        ' Load Components
        Using DataContext.CreateLock()

            ' Retrieve all datasource objects
            ItemsLvw.Items.Clear()
            ' The items are cleared before the old font is disposed, so no remaining item still
            ' uses the disposed font.
            If _ItemsRegularFont IsNot Nothing Then _ItemsRegularFont.Dispose()
            _ItemsRegularFont = New Font(ItemsLvw.Font, FontStyle.Regular)
            For Each myDatasourceCache As DatasourceCacheStructure In DataContext.DatasourceCaches.OrderBy(Function(qDatasourceCache) qDatasourceCache.Datasource.Name)
                For Each myObject As DatasourceObjectStructure In myDatasourceCache.Objects.Select(Function(qObject) qObject).OrderBy(Function(qObject) qObject.Name).ThenBy(Function(qObject) qObject.ObjectId)

                    ' Check if filter values are matching
                    If myFilterValue = String.Empty OrElse _
                        myObject.Name.ToLower().Contains(myFilterValue) OrElse _
                        myObject.ObjectId.ToLower().Contains(myFilterValue) OrElse _
                        myObject.Type.Name.ToLower().Contains(myFilterValue) OrElse _
                        (myObject.ParentContainerType <> DatasourceObjectStructure.DatasourceObjectParentContainerType.None AndAlso myObject.ParentContainerName.ToLower().Contains(myFilterValue)) OrElse _
                        myDatasourceCache.Datasource.Name.ToLower().Contains(myFilterValue) Then

                        ' Check, if report element type name is matching
                        If RequiredReportElementTypeName = String.Empty OrElse _
                            myObject.Type.VisualizationReportElementTypeNames.Contains(RequiredReportElementTypeName) Then

                            ' Check, if the object is supporting all required features.
                            mySkipItem = False
                            ' The first unsupported feature marks the object as skipped and ends
                            ' the loop, so an object must support all required features to be
                            ' listed.
                            For Each myRequiredFeatureIndex In RequiredFeatures
                                If myObject.Type.SupportsFeature(myRequiredFeatureIndex) = False Then
                                    mySkipItem = True
                                    Exit For
                                End If
                            Next

                            ' Add listview item
                            If mySkipItem = False Then
                                myItem = New ListViewItem()
                                With myItem
                                    ' The leading space is part of the displayed name text.
                                    .Text = Space(1) & myObject.Name
                                    .SubItems.Add(myObject.ObjectId)
                                    .SubItems.Add(myObject.Type.Name)

                                    ' Set contained in value
                                    Select Case myObject.ParentContainerType
                                        ' Objects without a container show "-" in the contained-in
                                        ' column. Sheets and custom folders show their container
                                        ' name.
                                        Case DatasourceObjectStructure.DatasourceObjectParentContainerType.None
                                            .SubItems.Add("-")
                                        Case DatasourceObjectStructure.DatasourceObjectParentContainerType.Sheet
                                            .SubItems.Add(myObject.ParentContainerName)
                                        Case DatasourceObjectStructure.DatasourceObjectParentContainerType.CustomFolder
                                            .SubItems.Add(myObject.ParentContainerName)
                                    End Select

                                    ' Add datasource
                                    .SubItems.Add(myDatasourceCache.Datasource.Name)

                                    ' Set font and icon
                                    .ImageKey = "Image.DatasourceElement.016"
                                    .Font = _ItemsRegularFont

                                    ' Attach tag
                                    .Tag = New DatasourceObjectReferenceStructure
                                    With CType(.Tag, DatasourceObjectReferenceStructure)
                                        .DatasourceId = myDatasourceCache.Datasource.Id
                                        .ObjectId = myObject.ObjectId
                                    End With
                                End With
                                ItemsLvw.Items.Add(myItem)
                            End If

                        End If
                    End If
                Next
            Next
        End Using

    End Sub

    ''' <summary>
    ''' Unless exactly one item is selected, the click does nothing and the dialog stays open.
    ''' </summary>
    Private Sub OkayBtn_Click(sender As Object, e As EventArgs) Handles OkayBtn.Click

        ' Check length and close form
        If ItemsLvw.SelectedItems.Count = 1 Then
            Value = CType(ItemsLvw.SelectedItems(0).Tag, DatasourceObjectReferenceStructure)
            DialogResult = System.Windows.Forms.DialogResult.OK
            Close()
        End If

    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As EventArgs) Handles CancelBtn.Click

        ' Close dialog
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()

    End Sub

    ''' <summary>
    ''' A double click is routed through the OK button so that the same single-selection rule
    ''' applies.
    ''' </summary>
    Private Sub ItemsLvw_DoubleClick(sender As Object, e As EventArgs) Handles ItemsLvw.DoubleClick

        ' Check, if an item has been selected
        If ItemsLvw.SelectedItems.Count = 0 Then Return

        ' Click okay button
        OkayBtn.PerformClick()

    End Sub

    Private Sub FilterFld_ValueChanged() Handles FilterFld.ValueChanged

        ' Reload items
        ReloadItems()

    End Sub

    ''' <summary>
    ''' Enter accepts only when the filter leaves exactly one item. That item is selected first so
    ''' that the OK rule is met.
    ''' </summary>
    Private Sub FilterFld_EnterPressed() Handles FilterFld.EnterPressed

        ' Select item and close dialog
        If ItemsLvw.Items.Count <> 1 Then Return
        ItemsLvw.Items(0).Selected = True
        OkayBtn.PerformClick()

    End Sub

    ''' <summary>
    ''' This releases the form-owned font that ReloadItems created last.
    ''' </summary>
    Private Sub BrowseDatasourceObjectForm_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed

        ' Release the shared item font
        If _ItemsRegularFont IsNot Nothing Then _ItemsRegularFont.Dispose()
        _ItemsRegularFont = Nothing

    End Sub
#End Region

End Class
End Namespace
