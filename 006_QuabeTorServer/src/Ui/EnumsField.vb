' Input field for picking a set of values of enum type T: a table lists the chosen values, each
' with a remove button, and an add button opens an enum browser offering only values not yet
' chosen. Every change builds a new array and assigns it to Values, whose setter rebuilds the
' table. Removal asks for confirmation first, and cancelling either dialog leaves Values
' unchanged.
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Data

Namespace Ui
	Friend Class EnumsField(Of T As Structure)
		Inherits InputField

		Friend Sub New(pTitle As String)
			' This container is the field's only input component; InputContainer, ValuesTable and
			' AddButton find their parts by position, so the table must stay first and the button
			' last.
			MyBase.New(pTitle, New Container(ComponentLength.FromPercentage(100), ComponentLength.FromPercentage(100), ControlStackDirection.Vertical, 10, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top))

			InputContainer.CustomCssStyleProperties.Add(Web.CssStyleMarginTopProperty.FromPixels(-3))

			'FromResources!
			InputContainer.Components.AddItems( _
				New Table(New Table.TableColumn() {New Table.TableColumn(String.Empty, ComponentLength.FromPercentage(100), ControlHorizontalAlignment.Left), New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right), New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right)}), _
				New Button(Symbol.Add, "[@Core.Ui.EnumsField.AddButton.Caption@]", "[@Core.Ui.EnumsField.AddButton.Tooltip@]")) 'FromResources!

			Height = ComponentLength.FromPercentage(100)

			AddHandler ValuesTable.CellButtonClicked, AddressOf ValuesTable_CellButtonClicked
			AddHandler AddButton.Clicked, Sub(pSender As String)
											  Page.DisplayWindow(BrowserSheet.CreateEnumBrowserWindow(GetType(T), GetAvailableEnumValues, Sub(pResult As Window.WindowResult)
																																			  Dim vValues As List(Of T) = Nothing

																																			  If Not pResult.HasBeenCancelled Then
																																				  vValues = New List(Of T)

																																				  For Each vValue In Values
																																					  vValues.Add(vValue)
																																				  Next

																																				  ' The window's result Tag is the chosen value,
																																				  ' appended to a copy of the current values.
																																				  vValues.Add(pResult.Tag)
																																				  Values = vValues.ToArray
																																			  End If
																																		  End Sub))
										  End Sub
		End Sub

		Private ReadOnly Property InputContainer As Container
			Get
				Return FieldComponents.First.CastAs(Of Container)()
			End Get
		End Property

		Private ReadOnly Property ValuesTable As Table
			Get
				Return InputContainer.Components.First.CastAs(Of Table)()
			End Get
		End Property

		Private ReadOnly Property AddButton As Button
			Get
				Return InputContainer.Components.Last.CastAs(Of Button)()
			End Get
		End Property

		Private Sub ReloadValuesTable()
			With ValuesTable.Rows
				.Clear()

				' Rows are ordered by numeric value converted to Long, not by caption or selection
				' order; values 4 and 1 show as 1 then 4. Each row's tag is the value itself.
				For Each vValue In (From qValue In Values Order By Convert.ChangeType(qValue, GetType(Long)))
					.AddItem(New Table.TableRow(vValue.ToString, vValue)).Cells.AddItems( _
						New Table.TableTextCell(LocalizationSupporter.GetEnumValueCaption(CType(Convert.ChangeType(vValue, GetType([Enum])), [Enum])).GetLocalizedText, False), _
						New Table.TableButtonCell("Remove", Symbol.Remove, "[@Core.Ui.EnumsField.ValuesTable.RemoveButton.Tooltip@]")) 'FromResources!
				Next
			End With
		End Sub

		Private Function GetAvailableEnumValues() As IEnumerable
			Dim vAvailableEnumValues As New List(Of Object)

			For Each vAvailableEnumValue In [Enum].GetValues(GetType(T))
				' Chosen values are excluded, so the browser cannot add the same value twice.
				If Not Values.Contains(CType(vAvailableEnumValue, T)) Then vAvailableEnumValues.Add(vAvailableEnumValue)
			Next

			Return vAvailableEnumValues
		End Function

		Private Sub ValuesTable_CellButtonClicked(pSender As String, pData As String)
			Select Case pSender
				Case "Remove"
					' The clicked row's tag, its enum value, travels through the dialog and comes
					' back as pResult.Tag for removal.
					Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateReallyDeleteThisItemUiNotification(), Nothing, ValuesTable.GetRow(pData).Tag, Sub(pResult As NotificationDialog.NotificationDialogResult)
																																												  Dim vValues As List(Of T) = Nothing

																																												  If Not pResult.HasBeenCancelled Then
																																													  vValues = New List(Of T)

																																													  vValues.AddRange(Values)
																																													  ' List.Remove drops only the first equal element.
																																													  vValues.Remove(DirectCast(pResult.Tag, T))
																																													  Values = vValues.ToArray
																																												  End If
																																											  End Sub))
			End Select
		End Sub

		Friend Property Values As T()
			Get
				Return m_Values
			End Get
			Set(pValue As T())
				m_Values = pValue
				ReloadValuesTable()
			End Set
		End Property
		''' <summary>
		''' Starts as an empty array, so Values can be enumerated before any assignment.
		''' </summary>
		Private m_Values As T() = New T() {}
	End Class
End Namespace
