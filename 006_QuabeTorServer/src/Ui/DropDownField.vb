' Wraps a single DropDownInput inside an InputField and exposes its items, its selection and its
' selection event at the field level. The populate methods share one pattern. Each one remembers
' the tag of the current selection, clears the item list, adds fresh items and then reselects by
' that tag, so a refill keeps the user's choice when an item with a matching tag is still present.
' The selection helpers and getters pass straight through to the input.
Imports System.Text
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Runtime

Namespace Ui
Friend Class DropDownField
	Inherits InputField

	Friend Event SelectionChanged()

#Region "Properties"

	''' <summary>
	''' The constructor passes a DropDownInput to the base class as the component, and this getter
	''' reads it back as the first one.
	''' </summary>
	Private ReadOnly Property Input As DropDownInput
		Get
			Return FieldComponents.First
		End Get
	End Property

	Friend ReadOnly Property Items As ObservableList(Of DropDownInput.DropDownItem)
		Get
			Return Input.Items
		End Get
	End Property

	Friend Property SelectedItem As DropDownInput.DropDownItem
		Get
			Return Input.SelectedItem
		End Get
		Set
			Input.SelectedItem = Value

		End Set
	End Property

#End Region

#Region "Constructors"

	Friend Sub New(pTitle As String)

		MyBase.New(pTitle, New DropDownInput)

		' Relays the inner input's event through Input_SelectionChanged, so callers subscribe only
		' to the field.
		AddHandler Input.SelectionChanged, AddressOf Input_SelectionChanged

	End Sub

#End Region

#Region "Methods"

	Friend Sub PopulateEnumValues(Of T)()

		PopulateSelectedEnumValues(EnumSupporter.GetAllValues(Of T))

	End Sub

	Friend Sub PopulateSelectedEnumValues(Of T)(ParamArray pValues As T())

		' The tag is read before Items.Clear, which would otherwise drop the selection that is
		' restored at the end.
		Dim qSelectedTag As Object = GetSelectedTag(Of Object)()

		Items.Clear()

		For Each qValue In pValues
			' Each item gets the enum's numeric value as an Int64, its localized caption, and the
			' enum value itself as the tag; a member whose value is 2 becomes an item with value
			' 2.
			Items.Add(New DropDownInput.DropDownItem(Convert.ToInt64(qValue), LocalizationSupporter.GetEnumValueCaption(Convert.ChangeType(qValue, GetType([Enum]))).GetLocalizedText, qValue))
		Next

		SelectItemByTag(qSelectedTag)

	End Sub

	Friend Sub PopulateCharacterEncodings()

		Dim qSelectedTag As Object = GetSelectedTag(Of Encoding)()

		Items.Clear()

		For Each qEncodingInfo In System.Text.Encoding.GetEncodings.OrderBy(Function(qEncoding) qEncoding.DisplayName)
			' The code page number becomes the string value, the display name the caption, and the
			' Encoding object the tag, with entries listed alphabetically by display name.
			Items.Add(New DropDownInput.DropDownItem(qEncodingInfo.CodePage.ToString, qEncodingInfo.DisplayName, qEncodingInfo.GetEncoding))
		Next

		SelectItemByTag(qSelectedTag)

	End Sub

	Friend Sub PopulateFontNames()

		Dim qSelectedTag As Object = GetSelectedTag(Of String)()

		Items.Clear()

		For Each qName In RuntimeContext.GetFontNames().Select(Function(qFontName) qFontName)
			' The font name serves as value, caption and tag alike.
			Items.Add(New DropDownInput.DropDownItem(qName, qName, qName))
		Next

		SelectItemByTag(qSelectedTag)

	End Sub

	Friend Sub SelectFirstOrNone()

		Input.SelectFirstOrNone()

	End Sub

	Friend Sub SelectItemByValue(pValue As String)

		Input.SelectItemByValue(pValue)

	End Sub

	Friend Sub SelectItemByTag(pTag As Object)

		Input.SelectItemByTag(pTag)

	End Sub

	Friend Function GetSelectedTag(Of T)(Optional pDefaultValue As T = Nothing) As T

		Return Input.GetSelectedTag(Of T)(pDefaultValue)

	End Function

	Friend Function GetSelectedValue(Optional pDefaultValue As String = "") As String

		Return Input.GetSelectedValue(pDefaultValue)

	End Function

#End Region

#Region "EventHandlers"

	Private Sub Input_SelectionChanged()

		RaiseEvent SelectionChanged()

	End Sub

#End Region

End Class
End Namespace
