' Wraps a combo box whose entries carry values in their Tag, exposing the selected entry's value,
' the typed text and the list style, and re-raising selection changes as SelectionChanged.
' PerformLayouting has to run again after a resize or DPI change, since it insets the field in its
' background panel and re-applies the scaled font.
Namespace Ui
Friend Class DropDownField
	Inherits BaseControl

#Region "Events"
	Friend Event SelectionChanged()
#End Region

	''' <summary>
	''' Holds the scaled font currently set on ValueFld, so that ApplyScaledFont can dispose it when
	''' the next layout replaces it.
	''' </summary>
	Private ScaledValueFont As Drawing.Font

#Region "Control Properties"
	Friend Property Value As Object
		Get
			If (
			 Me.HasSelection() = False
			) Then
				Return Nothing
			End If
			Return DirectCast(
			 Me.ValueFld.SelectedItem,
			 DropDownItem
			).Tag
		End Get
		Set(ByVal pValue As Object)
			' Selects the first item whose Tag matches under AreValuesEqual; with no match the
			' selection is cleared, so Value then reads Nothing.
			For Each i As Object In Me.ValueFld.Items
				If (
				 Data.DataSupporter.AreValuesEqual(
				  DirectCast(i, DropDownItem).Tag,
				  pValue
				 ) = True
				) Then
					Me.ValueFld.SelectedItem = i
					Return
				End If
			Next
			Me.ValueFld.SelectedItem = Nothing
		End Set
	End Property

	Friend Property TextValue As String
		Get
			Return Me.ValueFld.Text
		End Get
		Set(ByVal pValue As String)
			Me.ValueFld.Text = pValue
		End Set
	End Property

	<ComponentModel.Browsable(True)>
	Public Property DropDownStyle As System.Windows.Forms.ComboBoxStyle
		Get
			Return Me.ValueFld.DropDownStyle
		End Get
		Set(ByVal pValue As System.Windows.Forms.ComboBoxStyle)
			Me.ValueFld.DropDownStyle = pValue
		End Set
	End Property

#End Region

#Region "Control Events"
	Private Sub ValueFld_SelectedValueChanged(sender As Object, e As EventArgs) Handles ValueFld.SelectedValueChanged
		RaiseEvent SelectionChanged()
	End Sub
#End Region

#Region "Layout Methods"
	Friend Sub PerformLayouting()
		' RSC: backgroundColorPnl
		With Me.BackgroundPnl
			.Left = 1
			.Top = 1
			.Width = Me.ClientRectangle.Width - 2 * .Left
			.Height = Me.ClientRectangle.Height - 2 * .Top
		End With

		' RSC: dropDownFld
		With Me.ValueFld
			Me.DpiContext.ApplyScaledFont(
			 Me.ValueFld,
			 Me.ScaledValueFont,
			 FontManager.GetNormalUiFont(
			  10,
			  Drawing.FontStyle.Regular
			 )
			)
			.Left = 0
			' The font is applied first so the centring uses the height it gives; Math.Max stops
			' the field rising above a shorter panel, e.g. panel 30 and field 24 give Top 3.
			.Top = Math.Max(
			 0,
			 New Decimal(Me.BackgroundPnl.Height) / 2 - New Decimal(.Height) / 2
			)
			.Width = Me.BackgroundPnl.Width
		End With
	End Sub
#End Region

#Region "Control Methods"
	Friend Sub ClearItems()
		Me.ValueFld.Items.Clear()
	End Sub

	Friend Sub AddItem(pItem As DropDownItem)
		Me.ValueFld.Items.Add(
		 pItem
		)
	End Sub

	Friend Sub AddTextItem(pText As String)
		Me.ValueFld.Items.Add(
		 pText
		)
	End Sub

	Friend Function HasSelection() As Boolean
		If (
		 Me.ValueFld.SelectedItem Is Nothing
		) Then
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' Returns Nothing, the default of T, with no selection; otherwise the selection must be a
	''' DropDownItem whose Tag is a T.
	''' </summary>
	Friend Function GetValueAs(Of T)() As T
		If (
		 Me.ValueFld.SelectedItem Is Nothing
		) Then
			Return Nothing
		End If
		Return DirectCast(
		 DirectCast(
		  Me.ValueFld.SelectedItem,
		  DropDownItem
		 ).Tag,
		 T
		)
	End Function
#End Region

End Class
End Namespace
