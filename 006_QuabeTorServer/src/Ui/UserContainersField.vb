' Edits a list of user containers, shown as a table with type, name and remove-button columns,
' plus an add button below it. The array in m_UserContainers is the single source of the list.
' Every change builds a new array and assigns it through UserContainers, whose setter rebuilds all
' table rows. Adding takes two windows: first a type browser choosing users or user groups, then
' the matching entity browser. Removing asks for confirmation in a notification dialog first.
Imports QuabeTor.Server.Persistency.Entities

Namespace Ui
	Friend Class UserContainersField
		Inherits InputField

		#Region "Private - Members"

		''' <summary>
		''' The array starts empty rather than Nothing, so reloading the table can enumerate it
		''' before any assignment.
		''' </summary>
		Private m_UserContainers As UserContainer() = {}

		#End Region

		#Region "Private - Properties"

		Private ReadOnly Property InputContainer As Container
			Get
				' The parts are found by position: the container is the only field component, its
				' first child is the table and its last child is the add button. The constructor's
				' order must stay as it is.
				Return Me.FieldComponents.First.CastAs(Of Container)
			End Get
		End Property
		Private ReadOnly Property UserContainersTable As Table
			Get
				Return Me.InputContainer.Components.First.CastAs(Of Table)
			End Get
		End Property
		Private ReadOnly Property AddButton As Button
			Get
				Return Me.InputContainer.Components.Last.CastAs(Of Button)
			End Get
		End Property

		#End Region

		#Region "Friend - Properties"

		Friend Property UserContainers As UserContainer()
			Get
				Return Me.m_UserContainers
			End Get
			Set(value As UserContainer())
				' Every assignment, even of the same array, clears and rebuilds all rows.
				Me.m_UserContainers = value
				Me.ReloadUserContainersTable()
			End Set
		End Property

		#End Region

		#Region "(Constructors)"

		Friend Sub New(pTitle As String)
			MyBase.New(
				pTitle,
				New Component() {
					New Container(ComponentLength.FromPercentage(100), ComponentLength.FromPercentage(100), ControlStackDirection.Vertical, 10, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top)
				}
			)

			Me.InputContainer.Components.AddItems(
				New Component() {
					New Table(
						New Table.TableColumn() {
							New Table.TableColumn("[@Core.Ui.UserContainersField.UserContainersTable.TypeColumn.Title@]", ComponentLength.FromPercentage(30), ControlHorizontalAlignment.Left),
							New Table.TableColumn("[@Core.Ui.UserContainersField.UserContainersTable.NameColumn.Title@]", ComponentLength.FromPercentage(70), ControlHorizontalAlignment.Left),
							New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)
						}
					),
					New Button(Symbol.Add, "[@Core.Ui.UserContainersField.AddButton.Caption@]", "[@Core.Ui.UserContainersField.AddButton.Tooltip@]")
				}
			)
			Me.InputContainer.CustomCssStyleProperties.Add(Web.CssStylePaddingTopProperty.FromPixels(4))
			Me.Height = ComponentLength.FromPercentage(100)

			' The handlers are attached only after AddItems, because UserContainersTable and
			' AddButton find their controls by position inside the container.
			AddHandler Me.UserContainersTable.CellButtonClicked, AddressOf Me.UserContainersTable_CellButtonClicked
			AddHandler Me.AddButton.Clicked, AddressOf Me.AddButton_Clicked
		End Sub

		#End Region

		#Region "(Methods)"

		Private Sub ReloadUserContainersTable()
			With Me.UserContainersTable.Rows
				.Clear()

				For Each UserContainer In Me.UserContainers
					' Each row carries its container as its tag. The remove handler gets that tag
					' back through GetRow(pData) and passes it to the dialog as the entity to
					' remove.
					.AddItem(New Table.TableRow(UserContainer, False)).Cells.AddItems(
						New Table.TableCell() {
							New Table.TableTextCell(Localization.LocalizationSupporter.GetEntityTypeSingularName(UserContainer.GetType).GetLocalizedText),
							New Table.TableTextCell(UserContainer.GetName),
							New Table.TableButtonCell(
								"Remove",
								Symbol.Remove,
								"[@Core.Ui.UserContainersField.UserContainersTable.RemoveButton.Tooltip@]"
							)
						}
					)
				Next
			End With
		End Sub

		Private Sub UserContainersTable_CellButtonClicked(pSender As String, pData As String)
			' Only the "Remove" button key is handled, and any other key is ignored.
			Select Case pSender
				Case "Remove"
					Me.Page.DisplayNotificationDialog(
						New NotificationDialog(
							Data.Notification.CreateReallyRemoveThisItemUiNotification(),
							Me.UserContainersTable.GetRow(pData).Tag,
							Nothing,
							Sub(pResult As NotificationDialog.NotificationDialogResult)
								Dim NewUserContainers As Persistency.EntityList(Of UserContainer) = Nothing

								If Not pResult.HasBeenCancelled Then
									' The confirmed entity is removed from a copy, and the copy
									' then replaces the array, which reloads the table.
									NewUserContainers = New Persistency.EntityList(Of UserContainer)
									NewUserContainers.AddRange(Me.UserContainers)
									NewUserContainers.Remove(pResult.Entity)

									Me.UserContainers = NewUserContainers.ToArray
								End If
							End Sub
						)
					)

			End Select
		End Sub

		Private Sub AddButton_Clicked(pSender As String)
			Me.Page.DisplayWindow(
				BrowserSheet.CreateUserContainerTypeBrowserWindow(
					AddressOf Me.TypeBrowserWindow_Closed
				)
			)
		End Sub

		Private Sub TypeBrowserWindow_Closed(pResult As Window.WindowResult)
			If Not pResult.HasBeenCancelled Then
				' The type browser returns a Type as its Tag. Any type other than User or
				' UserGroup closes without opening a second window.
				Select Case pResult.Tag
					Case GetType(User)
						Me.Page.DisplayWindow(
							BrowserSheet.CreateUserBrowserWindow(AddressOf Me.BrowserWindow_Closed)
						)
					Case GetType(UserGroup)
						Me.Page.DisplayWindow(
							BrowserSheet.CreateUserGroupBrowserWindow(AddressOf Me.BrowserWindow_Closed)
						)
				End Select
			End If
		End Sub

		Private Sub BrowserWindow_Closed(pResult As Window.WindowResult)
			Dim NewUserContainer As UserContainer = Nothing
			Dim NewUserContainers As New Persistency.EntityList(Of UserContainer)

			If Not pResult.HasBeenCancelled Then
				NewUserContainer = DirectCast(pResult.Tag, UserContainer)

				NewUserContainers = New Persistency.EntityList(Of UserContainer)
				NewUserContainers.AddRange(Me.UserContainers)
				' If the list already contains the picked container, the array is not replaced, so
				' the table is not rebuilt.
				If Not NewUserContainers.Contains(NewUserContainer) Then
					NewUserContainers.Add(pResult.Tag)

					Me.UserContainers = NewUserContainers.ToArray
				End If
			End If
		End Sub

		#End Region

	End Class

End Namespace
