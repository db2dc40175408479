' Provides a drop-down input that renders an HTML select element from an observable item list and
' keeps the chosen item as component state. Items and the selection are held in component
' properties owned by this control. A browser change posts the SelectionChanged event through the
' onchange handler, and the submitted value comes back through SetViewStateValue, where it is
' matched to an item by value. Whenever the item list changes, the selection is resolved again by
' value, so it points into the current list or falls back to its first item.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Web
Imports System.Text
Imports QuabeTor.Server.Collections

Namespace Ui
    Friend Class DropDownInput
        Inherits SizableInput
        Implements IViewStateComponent

#Region "Declarations"

#Region "Events"

        Friend Event SelectionChanged()

#End Region

#Region "Properties"

        Friend ReadOnly Property Items As ObservableList(Of DropDownItem)
            Get
                Return Me.m_Items
            End Get
        End Property

        ''' <summary>
        ''' When nothing is stored, reading returns the first item, or Nothing for an empty list.
        ''' The setter compares by reference and raises SelectionChanged only when a different item
        ''' is assigned, so reassigning the current item is a no-op.
        ''' </summary>
        Friend Property SelectedItem As DropDownItem
            Get
                If Me.m_SelectedItem.Value Is Nothing Then
                    Return Me.Items.FirstOrDefault
                End If
                Return Me.m_SelectedItem.Value
            End Get
            Set(value As DropDownItem)
                If Me.m_SelectedItem.Value IsNot value Then
                    Me.m_SelectedItem.Value = value
                    RaiseEvent SelectionChanged()
                End If
            End Set
        End Property

#End Region

#Region "States"

        Private ReadOnly m_Items As ComponentListProperty(Of DropDownItem)
        Private ReadOnly m_SelectedItem As ComponentScalarProperty(Of DropDownItem)

#End Region

#End Region

#Region "Methods - Constructor"

        Friend Sub New()

            Me.m_Items = New ComponentListProperty(Of DropDownItem)(Me)
            Me.m_SelectedItem = New ComponentScalarProperty(Of DropDownItem)(Me, Nothing)

            ' Subscribing here keeps the stored selection consistent with every later edit of the
            ' list.
            AddHandler Me.Items.ContentChanged, AddressOf Me.Items_ContentChanged

        End Sub

#End Region

#Region "Methods - Base Overrides"

        ''' <summary>
        ''' The data attributes mark the select as a view-state component whose value comes from its
        ''' value attribute. The onchange attribute builds a request that raises SelectionChanged on
        ''' the server.
        ''' </summary>
        Friend Overrides Sub AppendInnerHtmlCode(pCodeBuilder As StringBuilder)
            With pCodeBuilder
                .Append($"<select id='{Me.Id.ToString}'")
                .Append("        class='Base_DropDownInput'")
                .Append("        data-isviewstatecomponent='true'")
                .Append("        data-viewstatevalueattributename='value'")
                .Append($"        style='{Me.GetCssStyleProperties.ToCssDeclaration}'")
                .Append(New HtmlAttribute("onchange", Page.CreateEventHandlingRequestCall(Me, NameOf(Me.SelectionChanged), String.Empty, String.Empty, True)).ToHtmlCode)
                If Not Me.Enabled Then
                    .Append($" disabled")
                End If
                .Append(">")

                For Each lItem In Me.Items
                    ' Value and caption are escaped here, which is why SetViewStateValue unescapes
                    ' the value it receives.
                    .Append($"   <option value='{HtmlSupporter.ConvertTextToHtml(lItem.Value)}'")
                    .Append($" title='{HtmlSupporter.ConvertTextToHtml(lItem.Caption)}'")
                    ' The check uses reference identity with the SelectedItem getter, so with no
                    ' stored selection the first option is marked selected. This matches what the
                    ' server reports.
                    .Append($"           {If(lItem Is Me.SelectedItem, "selected", String.Empty)}")
                    .Append($"   >{HtmlSupporter.ConvertTextToHtml(lItem.Caption)}</option>")
                Next

                .Append("</select>")
            End With
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' For an empty list this stores Nothing, clearing the selection.
        ''' </summary>
        Friend Sub SelectFirstOrNone()
            Me.SelectedItem = Me.Items.FirstOrDefault
        End Sub

        ''' <summary>
        ''' Performs a linear search in which the first item with an equal value wins, so duplicate
        ''' values cannot be told apart. With no match it falls back to the first item. For example,
        ''' searching for "x" in the items "a" and "b" selects "a".
        ''' </summary>
        Friend Sub SelectItemByValue(pValue As String)
            For Each lItem As DropDownItem In Me.Items
                If lItem.Value = pValue Then
                    Me.SelectedItem = lItem
                    Exit Sub
                End If
            Next

            Me.SelectFirstOrNone()
        End Sub

        ''' <summary>
        ''' Matches by identity rules per tag kind: entities by Id, encodings by CodePage, types by
        ''' FullName, cultures by LCID and time zones by Id. Any other tag uses plain equality. A
        ''' Nothing tag selects the first item or none.
        ''' </summary>
        Friend Sub SelectItemByTag(pTag As Object)
            If pTag Is Nothing Then
                Me.SelectFirstOrNone()
            ElseIf EntityModel.IsEntityType(pTag.GetType) Then
                For Each lItem As DropDownItem In Me.Items
                    ' Item tags are cast to Entity here, so in this branch every non-Nothing tag
                    ' in the list must be an entity.
                    If lItem.Tag IsNot Nothing AndAlso DirectCast(lItem.Tag, Entity).Id = DirectCast(pTag, Entity).Id Then
                        Me.SelectedItem = lItem
                        Exit Sub
                    End If
                Next
            ElseIf TypeOf pTag Is System.Text.Encoding Then
                For Each lItem As DropDownItem In Me.Items
                    If DirectCast(lItem.Tag, System.Text.Encoding).CodePage = DirectCast(pTag, System.Text.Encoding).CodePage Then
                        Me.SelectedItem = lItem
                        Exit Sub
                    End If
                Next
            ElseIf TypeOf pTag Is Type Then
                For Each lItem As DropDownItem In Me.Items
                    If DirectCast(lItem.Tag, Type).FullName = DirectCast(pTag, Type).FullName Then
                        Me.SelectedItem = lItem
                        Exit Sub
                    End If
                Next
            Else
                ' Select Case compares the exact runtime type, so a subclass of CultureInfo or
                ' TimeZoneInfo falls through to Case Else.
                Select Case pTag.GetType

                    Case GetType(Globalization.CultureInfo)
                        For Each lItem As DropDownItem In Me.Items
                            If DirectCast(lItem.Tag, Globalization.CultureInfo).LCID = DirectCast(pTag, Globalization.CultureInfo).LCID Then
                                Me.SelectedItem = lItem
                                Exit Sub
                            End If
                        Next

                    Case GetType(TimeZoneInfo)
                        For Each lItem As DropDownItem In Me.Items
                            If DirectCast(lItem.Tag, TimeZoneInfo).Id = DirectCast(pTag, TimeZoneInfo).Id Then
                                Me.SelectedItem = lItem
                                Exit Sub
                            End If
                        Next

                    Case GetType(System.Text.Encoding)
                        For Each lItem As DropDownItem In Me.Items
                            If DirectCast(lItem.Tag, System.Text.Encoding) Is DirectCast(pTag, System.Text.Encoding) Then
                                Me.SelectedItem = lItem
                                Exit Sub
                            End If
                        Next

                    Case Else
                        For Each lItem As DropDownItem In Me.Items
                            If lItem.Tag = pTag Then
                                Me.SelectedItem = lItem
                                Exit Sub
                            End If
                        Next

                End Select

                Me.SelectFirstOrNone()
            End If
        End Sub

#End Region

#Region "Methods - Accessors"

        ''' <summary>
        ''' Because the SelectedItem getter falls back to the first item, the default is returned
        ''' only for an empty list. The tag object is converted to T on return, and a Nothing tag
        ''' yields Nothing rather than the default.
        ''' </summary>
        Friend Function GetSelectedTag(Of T)(Optional pDefaultValue As T = Nothing) As T
            If Me.SelectedItem Is Nothing Then
                Return pDefaultValue
            Else
                Return Me.SelectedItem.Tag
            End If
        End Function

        ''' <summary>
        ''' The default applies only when the list is empty.
        ''' </summary>
        Friend Function GetSelectedValue(Optional pDefaultValue As String = "") As String
            If Me.SelectedItem Is Nothing Then
                Return pDefaultValue
            Else
                Return Me.SelectedItem.Value
            End If
        End Function

#End Region

#Region "Methods - Implements IViewStateComponent"

        ''' <summary>
        ''' The submitted value is unescaped so it equals the raw item value. The suppress flag is
        ''' raised only around this one selection call and lowered afterwards. SelectionChanged
        ''' still fires if the matched item differs from the current one.
        ''' </summary>
        Private Sub SetViewStateValue(pValue As String) Implements IViewStateComponent.SetViewStateValue
            Me.m_SelectedItem.SuppressComponentUpdateOnNextValueChange = True
            Me.SelectItemByValue(HtmlSupporter.ConvertHtmlToText(pValue))
            Me.m_SelectedItem.SuppressComponentUpdateOnNextValueChange = False
        End Sub

        ''' <summary>
        ''' A select element has no text selection, so the indices are ignored.
        ''' </summary>
        Private Sub SetViewStateSelection(pStartIndex As Integer, pEndIndex As Integer) Implements IViewStateComponent.SetViewStateSelection
        End Sub

#End Region

#Region "Event Handlers"

#Region "Items"

        ''' <summary>
        ''' The Nothing branch is reached only when the list is empty, because the getter otherwise
        ''' returns the first item. In the other branch, re-matching by value lets a replaced item
        ''' be picked up. For example, if "b" is selected and the list is rebuilt with new items "a"
        ''' and "b", the new "b" is selected. If no item has that value, the first item is selected.
        ''' </summary>
        Private Sub Items_ContentChanged()
            If Me.SelectedItem Is Nothing Then
                Me.SelectedItem = Me.Items.FirstOrDefault
            Else
                Me.SelectItemByValue(Me.SelectedItem.Value)
            End If
        End Sub

#End Region

#End Region

#Region "Nested Types"

        ''' <summary>
        ''' Each item is immutable after construction. Value is rendered as the option value and
        ''' used for matching, Caption is shown as both the text and the tooltip, and Tag carries
        ''' the object used by SelectItemByTag and GetSelectedTag.
        ''' </summary>
        Friend Class DropDownItem

#Region "Properties"

            Friend ReadOnly Property Value As String
                Get
                    Return _Value
                End Get
            End Property

            Friend ReadOnly Property Caption As String
                Get
                    Return _Caption
                End Get
            End Property

            Friend ReadOnly Property Tag As Object
                Get
                    Return _Tag
                End Get
            End Property

#End Region

#Region "States"

            Private _Value As String = String.Empty
            Private _Caption As String = String.Empty
            Private _Tag As Object = Nothing

#End Region

#Region "Methods - Constructor"

            Friend Sub New(pValue As String, pCaption As String, pTag As Object)
                _Value = pValue
                _Caption = pCaption
                _Tag = pTag
            End Sub

            ''' <summary>
            ''' Creates an item without a tag, which SelectItemByTag can match only through its
            ''' Nothing or plain-equality paths.
            ''' </summary>
            Friend Sub New(pValue As String, pCaption As String)
                Me.New(pValue, pCaption, Nothing)
            End Sub

#End Region

        End Class

#End Region

    End Class
End Namespace
