' Provides a composite control that edits one ParameterInputFieldSpecification. Eight child fields
' are added in a fixed order, and typed accessors fetch them back by position. Reading
' Specification builds a new entity from the current field values, based on the selected type and
' source. Assigning it fills the fields from an entity. UpdateUserInterface shows or hides fields
' to match the type and source selections; it runs after each assignment and whenever either
' drop-down changes its selection.
Namespace Services.Management.Ui
  Friend Class ParameterInputFieldSpecificationField
    Inherits QuabeTor.Server.Ui.Control

#Region "Properties"

    ''' <summary>
    ''' Each accessor casts the child at a fixed index. The indices 0 to 7 must match the order in
    ''' which the constructor adds the children, or the cast fails.
    ''' </summary>
    Private ReadOnly Property TypeField As QuabeTor.Server.Ui.DropDownField
      Get
        Return ChildComponents(0).CastAs(Of QuabeTor.Server.Ui.DropDownField)
      End Get
    End Property

    Private ReadOnly Property DisplayIndexField As QuabeTor.Server.Ui.NumberField
      Get
        Return ChildComponents(1).CastAs(Of QuabeTor.Server.Ui.NumberField)
      End Get
    End Property

    Private ReadOnly Property HiddenField As QuabeTor.Server.Ui.CheckboxField
      Get
        Return ChildComponents(2).CastAs(Of QuabeTor.Server.Ui.CheckboxField)
      End Get
    End Property

    Private ReadOnly Property AllowMultipleValuesField As QuabeTor.Server.Ui.CheckboxField
      Get
        Return ChildComponents(3).CastAs(Of QuabeTor.Server.Ui.CheckboxField)
      End Get
    End Property

    Private ReadOnly Property AllowToSpecifyTimeField As QuabeTor.Server.Ui.CheckboxField
      Get
        Return ChildComponents(4).CastAs(Of QuabeTor.Server.Ui.CheckboxField)
      End Get
    End Property

    Private ReadOnly Property ExpressionSourceTypeField As QuabeTor.Server.Ui.DropDownField
      Get
        Return ChildComponents(5).CastAs(Of QuabeTor.Server.Ui.DropDownField)
      End Get
    End Property

    Private ReadOnly Property CustomExpressionsField As QuabeTor.Server.Ui.ExpressionsField
      Get
        Return ChildComponents(6).CastAs(Of QuabeTor.Server.Ui.ExpressionsField)
      End Get
    End Property

    Private ReadOnly Property ValueTableField As QuabeTor.Server.Ui.DropDownField
      Get
        Return ChildComponents(7).CastAs(Of QuabeTor.Server.Ui.DropDownField)
      End Get
    End Property

    ''' <summary>
    ''' The getter never returns the object that was assigned. Each read builds a new entity from
    ''' the fields, so two reads give two distinct instances.
    ''' </summary>
    Friend Property Specification As Persistency.Entities.ParameterInputFieldSpecification
      Get
        Return GetSpecification()
      End Get
      Set(value As Persistency.Entities.ParameterInputFieldSpecification)
        SetSpecification(value)
      End Set
    End Property

#End Region

#Region "Constructors"

    Friend Sub New()
      MyBase.New
      ' The order of this array sets the indices the private accessors rely on: type 0, display
      ' index 1, hidden 2, multiple values 3, time 4, source type 5, expressions 6, value table 7.
      ChildComponents.AddItems(New QuabeTor.Server.Ui.Component() {New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.ParameterInputFieldSpecificationField.TypeField.Title@]"),
                                                   New QuabeTor.Server.Ui.NumberField("[@ManagementService.Ui.ParameterInputFieldSpecificationField.DisplayIndexField.Title@]", 0, 100),
                                                   New QuabeTor.Server.Ui.CheckboxField("[@ManagementService.Ui.ParameterInputFieldSpecificationField.HiddenField.Title@]"),
                                                   New QuabeTor.Server.Ui.CheckboxField("[@ManagementService.Ui.ParameterInputFieldSpecificationField.AllowMultipleValuesField.Title@]"),
                                                   New QuabeTor.Server.Ui.CheckboxField("[@ManagementService.Ui.ParameterInputFieldSpecificationField.AllowToSpecifyTimeField.Title@]"),
                                                   New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.ParameterInputFieldSpecificationField.ExpressionSourceTypeField.Title@]"),
                                                   New QuabeTor.Server.Ui.ExpressionsField("[@ManagementService.Ui.ParameterInputFieldSpecificationField.ExpressionsField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.ParameterValue),
                                                   New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.ParameterInputFieldSpecificationField.ValueTableField.Title@]")})
      With TypeField.Items
        .Clear()
        ' Each item has a string value and a Type tag. GetSpecification and UpdateUserInterface
        ' match on the value strings, while SetSpecification selects by the Type tag, so the two
        ' must stay consistent.
        .AddItems(New QuabeTor.Server.Ui.DropDownInput.DropDownItem() {New QuabeTor.Server.Ui.DropDownInput.DropDownItem("TextParameterInputFieldSpecification", ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.ParameterInputFieldSpecificationField.TypeField.Item.TextField@]"), GetType(Persistency.Entities.TextParameterInputFieldSpecification)),
                                                       New QuabeTor.Server.Ui.DropDownInput.DropDownItem("DateTimeParameterInputFieldSpecification", ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.ParameterInputFieldSpecificationField.TypeField.Item.DateTimeField@]"), GetType(Persistency.Entities.DateTimeParameterInputFieldSpecification)),
                                                       New QuabeTor.Server.Ui.DropDownInput.DropDownItem("DropDownParameterInputFieldSpecification", ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.ParameterInputFieldSpecificationField.TypeField.Item.DropDownField@]"), GetType(Persistency.Entities.DropDownParameterInputFieldSpecification)),
                                                       New QuabeTor.Server.Ui.DropDownInput.DropDownItem("BrowserParameterInputFieldSpecification", ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.ParameterInputFieldSpecificationField.TypeField.Item.BrowsableField@]"), GetType(Persistency.Entities.BrowserParameterInputFieldSpecification))})
      End With

      With ExpressionSourceTypeField.Items
        .Clear()
        ' GetExpressionSource and SetExpressionSource match these items by their Type tag, while
        ' UpdateUserInterface matches them by their value string.
        .AddItems(New QuabeTor.Server.Ui.DropDownInput.DropDownItem() {New QuabeTor.Server.Ui.DropDownInput.DropDownItem("CustomExpressionSource", ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.ParameterInputFieldSpecificationField.ExpressionSourceTypeField.Item.Custom@]"), GetType(Persistency.Entities.CustomExpressionSource)),
                                                       New QuabeTor.Server.Ui.DropDownInput.DropDownItem("ValueTableExpressionSource", ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.ParameterInputFieldSpecificationField.ExpressionSourceTypeField.Item.ValueTable@]"), GetType(Persistency.Entities.ValueTableExpressionSource)),
                                                       New QuabeTor.Server.Ui.DropDownInput.DropDownItem("UserNameExpressionSource", ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.ParameterInputFieldSpecificationField.ExpressionSourceTypeField.Item.UserName@]"), GetType(Persistency.Entities.UserNameExpressionSource)),
                                                       New QuabeTor.Server.Ui.DropDownInput.DropDownItem("UserEMailAddressExpressionSource", ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.ParameterInputFieldSpecificationField.ExpressionSourceTypeField.Item.UserEMailAddress@]"), GetType(Persistency.Entities.UserEMailAddressExpressionSource))})
      End With
      ' The extra source fields start hidden, and UpdateUserInterface reveals them later depending
      ' on the selections.
      CustomExpressionsField.Visible = False

      With ValueTableField.Items
        .Clear()
        ' Lists the workspace's value tables sorted by name. Each item's value is the table's Id
        ' as a string, and its tag is the ValueTable entity itself, which GetExpressionSource
        ' returns and SetExpressionSource selects by.
        For Each lValueTable As Persistency.Entities.ValueTable In Data.WorkspaceContext.GetValueTables().Select(Function(qValueTable) qValueTable).OrderBy(Function(qValueTable) qValueTable.Name)
          .Add(New QuabeTor.Server.Ui.DropDownInput.DropDownItem(lValueTable.Id.ToString, lValueTable.Name, lValueTable))
        Next
      End With
      ValueTableField.Visible = False

      ' The two drop-downs that decide which other fields are visible re-run UpdateUserInterface
      ' whenever their selection changes.
      AddHandler TypeField.SelectionChanged, Sub() UpdateUserInterface()
      AddHandler ExpressionSourceTypeField.SelectionChanged, Sub() UpdateUserInterface()
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' The control fills its parent's width and height and stacks its children vertically, 10
    ''' apart.
    ''' </summary>
    Friend Overrides Function GetBoxWidth() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
    End Function

    Friend Overrides Function GetBoxHeight() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
    End Function

    Friend Overrides Function GetBoxStackDirection() As QuabeTor.Server.Ui.ControlStackDirection
      Return QuabeTor.Server.Ui.ControlStackDirection.Vertical
    End Function

    Protected Overrides Function GetBoxStackSpacing() As Double
      Return 10
    End Function

    ''' <summary>
    ''' Branches on the type drop-down's value string and creates a new entity of that class.
    ''' Display index, hidden and multiple values are copied for all four types. The time flag is
    ''' copied only for DateTime, and the source is built only for DropDown and Browser. A value
    ''' matching no case returns Nothing.
    ''' </summary>
    Private Function GetSpecification() As Persistency.Entities.ParameterInputFieldSpecification
      Dim lSpecification As Persistency.Entities.ParameterInputFieldSpecification = Nothing

      Select Case TypeField.SelectedItem.Value
        Case "TextParameterInputFieldSpecification"
          lSpecification = New Persistency.Entities.TextParameterInputFieldSpecification
          With lSpecification.CastAs(Of Persistency.Entities.TextParameterInputFieldSpecification)
            .DisplayIndex = DisplayIndexField.Value
            .Hidden = HiddenField.Checked
            .AllowMultipleValues = AllowMultipleValuesField.Checked
          End With
        Case "DateTimeParameterInputFieldSpecification"
          lSpecification = New Persistency.Entities.DateTimeParameterInputFieldSpecification
          With lSpecification.CastAs(Of Persistency.Entities.DateTimeParameterInputFieldSpecification)
            .DisplayIndex = DisplayIndexField.Value
            .Hidden = HiddenField.Checked
            .AllowMultipleValues = AllowMultipleValuesField.Checked
            ' Only the DateTime case reads the time checkbox. For the other types its value is
            ' ignored even if it is checked.
            .AllowToSpecifyTime = AllowToSpecifyTimeField.Checked
          End With
        Case "DropDownParameterInputFieldSpecification"
          lSpecification = New Persistency.Entities.DropDownParameterInputFieldSpecification
          With lSpecification.CastAs(Of Persistency.Entities.DropDownParameterInputFieldSpecification)
            .DisplayIndex = DisplayIndexField.Value
            .Hidden = HiddenField.Checked
            .AllowMultipleValues = AllowMultipleValuesField.Checked
            ' The source comes from the source drop-downs, even when they were hidden when the
            ' user last saw them.
            .Source = GetExpressionSource()
          End With
        Case "BrowserParameterInputFieldSpecification"
          lSpecification = New Persistency.Entities.BrowserParameterInputFieldSpecification
          With lSpecification.CastAs(Of Persistency.Entities.BrowserParameterInputFieldSpecification)
            .DisplayIndex = DisplayIndexField.Value
            .Hidden = HiddenField.Checked
            .AllowMultipleValues = AllowMultipleValuesField.Checked
            .Source = GetExpressionSource()
          End With
      End Select

      Return lSpecification
    End Function

    ''' <summary>
    ''' With Nothing, the fields keep their current values and only the visibility is refreshed.
    ''' </summary>
    Private Sub SetSpecification(pSpecification As Persistency.Entities.ParameterInputFieldSpecification)
      If pSpecification Is Nothing Then
        UpdateUserInterface()
      Else
        ' Selects the type item whose Type tag equals the entity's exact runtime class.
        TypeField.SelectItemByTag(pSpecification.GetType)
        DisplayIndexField.Value = pSpecification.DisplayIndex
        AllowMultipleValuesField.Checked = pSpecification.AllowMultipleValues
        HiddenField.Checked = pSpecification.Hidden
        ' This check compares the exact runtime type, so a class derived from
        ' DateTimeParameterInputFieldSpecification would not load its time flag. The TypeOf check
        ' below also matches derived types.
        If pSpecification.GetType Is GetType(Persistency.Entities.DateTimeParameterInputFieldSpecification) Then
          AllowToSpecifyTimeField.Checked = pSpecification.CastAs(Of Persistency.Entities.DateTimeParameterInputFieldSpecification).AllowToSpecifyTime
        End If
        If TypeOf pSpecification Is Persistency.Entities.ExpressionSourceParameterInputFieldSpecification Then
          SetExpressionSource(pSpecification.CastAs(Of Persistency.Entities.ExpressionSourceParameterInputFieldSpecification).Source)
        End If
        ' Runs once all fields are set, so the visibility matches the loaded type and source.
        UpdateUserInterface()
      End If

    End Sub

    ''' <summary>
    ''' Chooses the source class from the Type tag of the selected source item. If no item is
    ''' selected, the tag defaults to Nothing, no case matches, and the result is Nothing.
    ''' </summary>
    Private Function GetExpressionSource() As Persistency.Entities.ExpressionSource
      Dim lSource As Persistency.Entities.ExpressionSource = Nothing

      Select Case ExpressionSourceTypeField.GetSelectedTag(Of Type)(Nothing)
        Case GetType(Persistency.Entities.CustomExpressionSource)
          lSource = New Persistency.Entities.CustomExpressionSource
          With lSource.CastAs(Of Persistency.Entities.CustomExpressionSource)
            ' The new source gets its own list filled with the expressions currently in the field.
            .Expressions.Clear()
            .Expressions.AddRange(CustomExpressionsField.Expressions)
          End With

        Case GetType(Persistency.Entities.ValueTableExpressionSource)
          lSource = New Persistency.Entities.ValueTableExpressionSource
          ' If no value table is selected, the default Nothing is stored as the table.
          lSource.CastAs(Of Persistency.Entities.ValueTableExpressionSource).ValueTable = ValueTableField.GetSelectedTag(Of Persistency.Entities.ValueTable)(Nothing)

        Case GetType(Persistency.Entities.UserNameExpressionSource)
          ' The user name and e-mail address sources carry no settings, so an empty instance is
          ' enough.
          lSource = New Persistency.Entities.UserNameExpressionSource

        Case GetType(Persistency.Entities.UserEMailAddressExpressionSource)
          lSource = New Persistency.Entities.UserEMailAddressExpressionSource

      End Select

      Return lSource
    End Function

    ''' <summary>
    ''' A Nothing source leaves the source fields unchanged. Cases are chosen by the exact runtime
    ''' type of the source.
    ''' </summary>
    Private Sub SetExpressionSource(pSource As Persistency.Entities.ExpressionSource)
      If pSource IsNot Nothing Then
        ExpressionSourceTypeField.SelectItemByTag(pSource.GetType)
        Select Case pSource.GetType
          Case GetType(Persistency.Entities.CustomExpressionSource)
            With pSource.CastAs(Of Persistency.Entities.CustomExpressionSource)
              ' ToArray gives the field a new array, so it does not hold the entity's own list.
              CustomExpressionsField.Expressions = .Expressions.ToArray
            End With
          Case GetType(Persistency.Entities.ValueTableExpressionSource)
            With pSource.CastAs(Of Persistency.Entities.ValueTableExpressionSource)
              ' Selects the item whose tag matches the source's ValueTable, comparing against the
              ' entities stored as tags in the constructor.
              ValueTableField.SelectItemByTag(.ValueTable)
            End With
        End Select
      End If
    End Sub

    ''' <summary>
    ''' Works on two levels, type first and then source, to set visibility. Example: type
    ''' "DropDownParameterInputFieldSpecification" with source "ValueTableExpressionSource" shows
    ''' the source drop-down and the table list, and hides the expressions and time fields. Type
    ''' "TextParameterInputFieldSpecification" hides all four extra fields. Display index, hidden
    ''' and multiple values are never hidden here. A type value that matches no case leaves
    ''' visibility as it was.
    ''' </summary>
    Private Sub UpdateUserInterface()
      Dim lType As String = String.Empty
      Dim lExpressionSourceType As String = String.Empty

      lType = TypeField.SelectedItem.Value
      lExpressionSourceType = ExpressionSourceTypeField.SelectedItem.Value

      Select Case lType
        Case "TextParameterInputFieldSpecification", "DateTimeParameterInputFieldSpecification"
          ' The time checkbox is shown only for the DateTime type.
          AllowToSpecifyTimeField.Visible = (lType = "DateTimeParameterInputFieldSpecification")
          ExpressionSourceTypeField.Visible = False
          CustomExpressionsField.Visible = False
          ValueTableField.Visible = False
        Case "DropDownParameterInputFieldSpecification", "BrowserParameterInputFieldSpecification"
          AllowToSpecifyTimeField.Visible = False
          ExpressionSourceTypeField.Visible = True
          Select Case lExpressionSourceType
            Case "CustomExpressionSource"
              CustomExpressionsField.Visible = True
              ValueTableField.Visible = False
            Case "ValueTableExpressionSource"
              CustomExpressionsField.Visible = False
              ValueTableField.Visible = True
            Case "UserNameExpressionSource"
              CustomExpressionsField.Visible = False
              ValueTableField.Visible = False
            Case "UserEMailAddressExpressionSource"
              CustomExpressionsField.Visible = False
              ValueTableField.Visible = False
          End Select
      End Select

    End Sub

#End Region

  End Class
End Namespace
