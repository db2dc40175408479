' Displays a WindowSheet as a fixed-layout box on a page. The sheet is the window's first child
' and decides its width and height. The window itself sets the CSS class, vertical stacking and
' top-left alignment. Closing runs in a fixed order: the sheet reacts first, then the window is
' removed from its page, and finally the Closed subscribers receive a WindowResult with the
' entity, tag and change or cancel flags.
Namespace Ui
Partial Friend Class Window

	Inherits Control

	Friend Event Closed(pResult As WindowResult)

#Region "Properties"

	Friend ReadOnly Property Sheet As WindowSheet
		Get
			' The constructor adds the sheet as the first child, and this cast relies on that.
			Return ChildComponents.First.CastAs(Of WindowSheet)
		End Get
	End Property

#End Region

#Region "Constructors"

	Friend Sub New(pSheet As WindowSheet, pClosedEventHandler As ClosedEventHandler)

		MyBase.New

		ChildComponents.Add(pSheet)

		' A handler given here is attached to Closed before any call to Close can raise the event.
		If pClosedEventHandler IsNot Nothing Then AddHandler Closed, pClosedEventHandler

	End Sub

	Friend Sub New(pSheet As WindowSheet)

		Me.New(pSheet, Nothing)

	End Sub

#End Region

#Region "Methods"

	Protected Overrides Function GetBoxCssClassName() As String

		Return "Base_Page_Window"

	End Function

	Friend Overrides Function GetBoxWidth() As ComponentLength

		Return Sheet.GetWindowWidth

	End Function

	Friend Overrides Function GetBoxHeight() As ComponentLength

		Return Sheet.GetWindowHeight

	End Function

	Friend Function GetBoxStackDirection() As ControlStackDirection

		Return ControlStackDirection.Vertical

	End Function

	Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment

		Return ControlHorizontalAlignment.Left

	End Function

	Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment

		Return ControlVerticalAlignment.Top

	End Function

	Friend Sub Close(pResult As WindowResult)

		' The sheet is notified while the window is still on its page, and the event is raised
		' last, so its handlers see the window already closed.
		Sheet.OnWindowClose()

		Page.CloseWindow(Me)

		RaiseEvent Closed(pResult)

	End Sub

	Friend Overridable Sub OnDisplay()

		For Each qControl In GetAllChildControls()

			' Only the first InputField in GetAllChildControls order receives focus.
			If TypeOf qControl Is InputField Then

				UiSupporter.FocusInputField(qControl.CastAs(Of InputField))

				Exit For

			End If

		Next

	End Sub

#End Region

#Region "Classes"

	Friend Class WindowResult

#Region "Properties"

		Friend ReadOnly Property Window As Window = Nothing
		Friend ReadOnly Property Entity As Persistency.Entity = Nothing
		Friend ReadOnly Property Tag As Object = Nothing
		Friend ReadOnly Property HasDataBeenChanged As Boolean = False
		Friend ReadOnly Property HasBeenCancelled As Boolean = False

#End Region

#Region "Constructors"

		Friend Sub New(pWindow As Window, Optional pEntity As Persistency.Entity = Nothing, Optional pTag As Object = Nothing, Optional pHasDataBeenChanged As Boolean = False, Optional pHasBeenCancelled As Boolean = False)

			Window = pWindow

			Entity = pEntity

			Tag = pTag

			HasDataBeenChanged = pHasDataBeenChanged

			HasBeenCancelled = pHasBeenCancelled

		End Sub

#End Region

#Region "Methods"

		Friend Function GetTag(Of T)() As T

			' Tag must not be Nothing, because its runtime type is read. A matching type is cast
			' directly and any other is converted; for example, an Integer tag 5 read as Long
			' becomes 5L.
			If GetType(T).IsAssignableFrom(Tag.GetType) Then
				Return CType(Tag, T)

			Else
				Return CType(Convert.ChangeType(Tag, GetType(T)), T)

			End If

		End Function

#End Region

	End Class

#End Region

End Class
End Namespace
