Imports System.Resources

Imports QuabeTor.Interop
Imports QuabeTor.Designer.Runtime

Namespace Ui
Partial Friend Class BrowseDatasourceFieldValueForm
    Inherits BaseForm

#Region "Constructor(s)"

    ''' <summary>
    ''' Values must be set before Initialize, because Initialize fills the list from it.
    ''' </summary>
    Friend Sub New(ByVal pValues As InteropStructureCollection(Of InteropStructure))
        MyBase.New()

        '------------------------------------------------------------------------------------------------
        ' Constructor(s)
        '------------------------------------------------------------------------------------------------
        ' This method is called whenever a new instance of this form is created.
        '------------------------------------------------------------------------------------------------

        '-----------------------------------------------------------------
        ' Invoke constructors of controls.
        '-----------------------------------------------------------------
        InitializeComponent()

        '-----------------------------------------------------------------
        ' Initialize properties.
        '-----------------------------------------------------------------
        Values = pValues

        '-----------------------------------------------------------------
        ' Initialize controls and member variables of this form.
        '-----------------------------------------------------------------
        Initialize()
    End Sub

    Friend Sub New()
        MyBase.New()

        '------------------------------------------------------------------------------------------------
        ' Constructor(s)
        '------------------------------------------------------------------------------------------------
        ' This method is called whenever a new instance of this form is created.
        '------------------------------------------------------------------------------------------------

        '-----------------------------------------------------------------
        ' Invoke constructors of controls.
        '-----------------------------------------------------------------
        InitializeComponent()

        '-----------------------------------------------------------------
        ' Initialize controls and member variables of this form.
        '-----------------------------------------------------------------
        Initialize()
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The initializer gives an empty collection, so the parameterless constructor shows an empty
    ''' list.
    ''' </summary>
    Private ReadOnly Property Values As New InteropStructureCollection(Of InteropStructure)

#End Region

#Region "Variables"

    ''' <summary>
    ''' Stays Nothing unless the dialog closes with OK.
    ''' </summary>
    Protected Friend Value As Object = Nothing

#End Region

#Region "Initialize"

    Friend Overrides Sub Initialize()

        '------------------------------------------------------------------------------------------------
        ' Initialize
        '------------------------------------------------------------------------------------------------
        ' This method initializes control properties and member variables.
        '------------------------------------------------------------------------------------------------

        '-----------------------------------------------------------------
        ' Initialize form.
        '-----------------------------------------------------------------
        Me.Width = DpiContext.Scale(650)
        Me.Height = DpiContext.Scale(650)

        ' Runs after Width and Height are set, so centering uses the final size.
        CenterToParent
        Me.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceFieldValueForm.Title@]")

        '-----------------------------------------------------------------
        ' Initialize controls.
        '-----------------------------------------------------------------
        ItemsLvw_ValueClm.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceFieldValueForm.ItemsLvw.ValueClm@]")

        '-----------------------------------------------------------------
        ' Initialize controls and member variables of base class.
        '-----------------------------------------------------------------
        MyBase.Initialize()

        ReloadItems

    End Sub

    Friend Overrides Sub PerformLayouting()

        '------------------------------------------------------------------------------------------------
        ' PerformLayouting
        '------------------------------------------------------------------------------------------------
        ' This method makes possible to change positions and sizes of controls that are not supported 
        ' by .NET Winforms Layouting.
        '------------------------------------------------------------------------------------------------

        '-----------------------------------------------------------------
        ' Layout controls.
        '-----------------------------------------------------------------
        MyBase.PerformLayouting

        '-----------------------------------------------------------------
        ' Layout image list.
        '-----------------------------------------------------------------
        With ImagesIlt
            ' Layout can run more than once, so the image is cleared and re-added at the current
            ' scale instead of piling up.
            .Images.Clear
            .ImageSize = New Size(DpiContext.Scale(16), DpiContext.Scale(16))

            ' This key must match the ImageKey given to each item in ReloadItems.
            .Images.Add("Image.Value.016", My.Resources.Image_Value_016)
        End With

        '-----------------------------------------------------------------
        ' Layout filter field.
        '-----------------------------------------------------------------
        With FilterFld
            .Width = ClientRectangle.Width - DpiContext.Scale(20)
            .Height = DpiContext.Scale(27)

            .Left = DpiContext.Scale(10)
            .Top = DpiContext.Scale(10)
            .PerformLayouting
        End With

        '-----------------------------------------------------------------
        ' Layout button.
        '-----------------------------------------------------------------
        With CancelBtn 
            .Width = DpiContext.Scale(28)
            .Height = DpiContext.Scale(26)
            
            ' Cancel keeps a 10-pixel margin from the bottom-right corner.
            .Left = ClientRectangle.Width - DpiContext.Scale(10) - .Width
            .Top = ClientRectangle.Height - DpiContext.Scale(10) - .Height

            .Image = DpiContext.Scale(My.Resources.Image_Cancel_016)
        End With

        '-----------------------------------------------------------------
        ' Layout button.
        '-----------------------------------------------------------------
        With OkayBtn 
            .Width = CancelBtn.Width
            .Height = CancelBtn.Height

            ' OK sits left of Cancel with a 3-pixel gap.
            .Left = CancelBtn.Left - DpiContext.Scale(3) - .Width
            .Top = CancelBtn.Top

            .Image = DpiContext.Scale(My.Resources.Image_Okay_016)
        End With

        '-----------------------------------------------------------------
        ' Layout listview.
        '-----------------------------------------------------------------
        With ItemsLvw
            .Font = DpiContext.Scale(FontManager.GetNormalUiFont(10, FontStyle.Bold))
            .Width = FilterFld.Width
            ' The list keeps a 10-pixel gap to the filter and to the buttons. For example, at 100%
            ' scale with the filter bottom at 37 and OK top at 600, the height is 543.
            .Height = OkayBtn.Top - FilterFld.Bottom - DpiContext.Scale(20)

            .Left = DpiContext.Scale(10)
            .Top = FilterFld.Bottom + DpiContext.Scale(10)
        End With
        ' The column width is fixed and does not follow the list width.
        ItemsLvw_ValueClm.Width = DpiContext.Scale(570)
    End Sub
#End Region

#Region "Methods"

    Private Sub ReloadItems

        Dim vItem As ListViewItem = Nothing

        Dim vFilter As String = FilterFld.Value.ToLower

        Dim vValues As New List(Of Tuple(Of Object, String, String))

        ' Only string and double entries are listed; any other structure type is skipped.
        For Each vValue As InteropStructure In Values

            If TypeOf (vValue) Is StringStructure Then
                Dim vStringValue As StringStructure = CType(vValue, StringStructure)

                ' A string serves as returned value, display text and sort key at once.
                vValues.Add(New Tuple(Of Object, String, String)(vStringValue.Value, vStringValue.Value, vStringValue.Value))
                vStringValue = Nothing
            End If

            If TypeOf (vValue) Is DoubleStructure Then
                Dim vDoubleValue As DoubleStructure = CType(vValue, DoubleStructure)

                ' Numbers get a 25-digit sort key built by GetNumericSortKey, so plain string order
                ' follows size, including fractions and negative values. For example, 9.5 sorts
                ' before 10 and -5 before 3. The Double itself stays in Item1 as the value returned.
                vValues.Add(New Tuple(Of Object, String, String)(vDoubleValue.Value, vDoubleValue.Value.ToString, GetNumericSortKey(vDoubleValue.Value)))
                vDoubleValue = Nothing
            End If
        Next

        ' Each item has a font of its own, released with it.
        For Each vOldItem As ListViewItem In ItemsLvw.Items
            vOldItem.Font.Dispose()
        Next
        ItemsLvw.Items.Clear

        ' Strings and padded numbers share one ordering by the sort key, using the default string
        ' comparer.
        For Each vValue As Tuple(Of Object, String, String) In vValues.OrderBy(Function(qValue) qValue.Item3)

            ' The filter is case-insensitive and matches the display text, never the padded key.
            ' An empty filter shows every value.
            If (vFilter = String.Empty) OrElse (vValue.Item2.ToLower.Contains(vFilter)) Then
                vItem = New ListViewItem
                ' Matching uses Item2, so this leading space never affects filtering.
                vItem.Text = Space(1) + vValue.Item2
                vItem.ImageKey = "Image.Value.016"
                vItem.Font = New Font(ItemsLvw.Font, FontStyle.Regular)
                ' The Tag keeps the typed value (String or Double), which OkayBtn_Click hands back
                ' through Value.
                vItem.Tag = vValue.Item1

                ItemsLvw.Items.Add(vItem)
            End If

        Next

    End Sub

    Private Function GetNumericSortKey(ByVal pValue As Double) As String
        ' Maps the bits of the Double to an unsigned number whose order matches numeric order.
        Dim vBits As Long = BitConverter.DoubleToInt64Bits(pValue)
        Dim vKey As ULong = If(vBits < 0, CULng(Not vBits), CULng(vBits) Or &H8000000000000000UL)
        Return vKey.ToString.PadLeft(25, "0"c)
    End Function

#End Region

#Region "Event-Handlers"

    Private Sub OkayBtn_Click(sender As Object, e As EventArgs) Handles OkayBtn.Click

        '------------------------------------------------------------------------------------------------
        ' OkayBtn_Click
        '------------------------------------------------------------------------------------------------
        ' This method is invoked, whenever a user clicks the OkayButton.
        '------------------------------------------------------------------------------------------------
        ' Parameters:
        '   sender as System.Object
        '       The control, that invokes the Click-event. The "sender"
        '       maybe casted to the appropriate type.
        '   e as System.EventArgs
        '       The arguments, that were passed to the Click-event.
        '------------------------------------------------------------------------------------------------
        If ItemsLvw.SelectedItems.Count = 1 Then
            Value = ItemsLvw.SelectedItems(0).Tag

            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If

    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As EventArgs) Handles CancelBtn.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ItemsLvw_DoubleClick(sender As Object, e As EventArgs) Handles ItemsLvw.DoubleClick
        ' OkayBtn_Click acts only on exactly one selected item, so a double-click with several
        ' items selected does nothing.
        If ItemsLvw.SelectedItems.Count <> 0 Then OkayBtn.PerformClick()
    End Sub

    Private Sub FilterFld_ValueChanged() Handles FilterFld.ValueChanged
        ' Every filter change rebuilds the whole list from Values.
        ReloadItems
    End Sub

    Private Sub FilterFld_EnterPressed() Handles FilterFld.EnterPressed
        ' Enter confirms only when the filter leaves exactly one item. Selecting it first
        ' satisfies the single-selection check in OkayBtn_Click.
        If ItemsLvw.Items.Count = 1 Then
            ItemsLvw.Items(0).Selected = True
            OkayBtn.PerformClick
        End If
    End Sub


#End Region

End Class
End Namespace
