' Edits a parameter input field specification in a property grid by spreading its values over a
' set of editor fields and building a new specification back from them. The Value setter loads a
' spec into the fields, and the getter builds a fresh spec of the selected kind from the current
' field values rather than handing back the object it was given. LoadSupportingData supplies the
' choices offered by the type, source type and value table drop-downs. UpdateUi shows only the
' fields that apply to the selected field kind and source type, and the two commit handlers rerun
' it whenever either choice changes.
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Friend Class ParameterInputFieldSpecificationPropertyGridEditor

    ''' <summary>
    ''' Reading returns a newly built spec, so edits to the returned object don't reach the fields.
    ''' Writing copies a spec's values into the fields. For example, after setting a drop-down spec
    ''' with a custom source, reading gives a new drop-down spec with a new custom source holding
    ''' the same expressions.
    ''' </summary>
    Friend Property Value As ParameterInputFieldSpecificationStructure
        Get

            ' Retrieve type from type field and instantiate a new spec of this type
            Dim VValue As ParameterInputFieldSpecificationStructure = Nothing
            ' The type field's items carry the Type objects themselves (see LoadSupportingData),
            ' so the kind is picked by comparing against each concrete spec type.
            Dim VType As Type = TypeFld.GetValueAs(Of Type)()
            If VType Is GetType(TextParameterInputFieldSpecificationStructure) Then
                VValue = New TextParameterInputFieldSpecificationStructure()
            ElseIf VType Is GetType(DropDownParameterInputFieldSpecificationStructure) Then
                VValue = New DropDownParameterInputFieldSpecificationStructure()
            ElseIf VType Is GetType(BrowserParameterInputFieldSpecificationStructure) Then
                VValue = New BrowserParameterInputFieldSpecificationStructure()
            ElseIf VType Is GetType(DateTimeParameterInputFieldSpecificationStructure) Then
                VValue = New DateTimeParameterInputFieldSpecificationStructure()
                ' The time option is the only setting specific to the date/time kind, so it is
                ' copied here while the concrete type is known.
                VValue.CastAs(Of DateTimeParameterInputFieldSpecificationStructure).AllowToSpecifyTime = AllowToSpecifyTimeFld.Value
            End If

            ' Move basic property values into spec
            VValue.DisplayIndex = DisplayIndexFld.Value
            VValue.Hidden = HiddenFld.Value
            VValue.AllowMultipleValues = AllowMultipleValuesFld.Value


            ' Expression specific information
            If TypeOf VValue Is ExpressionSourceParameterInputFieldSpecificationStructure Then

                ' Only specs deriving from the expression source base get a source, chosen by the
                ' source type field. A source type matching no case leaves Source unset.
                Dim VExpressionSourceSPec As ExpressionSourceParameterInputFieldSpecificationStructure = VValue.CastAs(Of ExpressionSourceParameterInputFieldSpecificationStructure)()
                Select Case ExpressionSourceTypeFld.GetValueAs(Of Type)()

                    Case GetType(CustomExpressionSourceStructure)
                        VExpressionSourceSPec.Source = New CustomExpressionSourceStructure()
                        ' Expressions are added to the new source's own collection instead of
                        ' replacing that collection with the field's collection object.
                        VExpressionSourceSPec.Source.CastAs(Of CustomExpressionSourceStructure)().Expressions.AddRange(CustomExpressionsFld.Value)

                    Case GetType(ValueTableExpressionSourceStructure)
                        VExpressionSourceSPec.Source = New ValueTableExpressionSourceStructure()
                        ' The value table field's items carry the table objects themselves, so the
                        ' selected value is the table to reference.
                        VExpressionSourceSPec.Source.CastAs(Of ValueTableExpressionSourceStructure)().ValueTable = ValueTableFld.Value
                    Case GetType(UserNameExpressionSourceStructure)
                        ' User name and e-mail sources carry no data of their own, so creating
                        ' them is enough.
                        VExpressionSourceSPec.Source = New UserNameExpressionSourceStructure()
                    Case GetType(UserEMailAddressExpressionSourceStructure)
                        VExpressionSourceSPec.Source = New UserEMailAddressExpressionSourceStructure()

                End Select
            End If

            ' Done
            Return VValue
        End Get
        Set(pValue As ParameterInputFieldSpecificationStructure)

            ' Ensure valid value
            If pValue Is Nothing Then
                ' A Nothing value loads as a default text spec, so the fields always reflect some
                ' concrete kind.
                pValue = New TextParameterInputFieldSpecificationStructure() ' Text type by default
            End If

            ' Basic property values
            TypeFld.Value = pValue.GetType()
            DisplayIndexFld.Value = pValue.DisplayIndex
            HiddenFld.Value = pValue.Hidden
            AllowMultipleValuesFld.Value = pValue.AllowMultipleValues

            ' Reset input fields
            CustomExpressionsFld.Value = New InteropStructureCollection(Of ExpressionStructure)()
            ' Clearing both source data fields first keeps a previously loaded spec's expressions
            ' or table from surviving into the next getter call when the new spec has a different
            ' source or none.
            ValueTableFld.Value = Nothing

            ' Time fields
            If TypeOf pValue Is DateTimeParameterInputFieldSpecificationStructure Then
                ' The time option is written only for date/time specs. Other kinds leave the field
                ' with its earlier value.
                AllowToSpecifyTimeFld.Value = pValue.CastAs(Of DateTimeParameterInputFieldSpecificationStructure).AllowToSpecifyTime
            End If

            ' For expression source specs, the source type field takes the runtime type of the
            ' spec's Source, and only the matching data field is filled. User name and e-mail
            ' sources have nothing to load.
            If TypeOf pValue Is ExpressionSourceParameterInputFieldSpecificationStructure Then

                ' Set expression source type
                ExpressionSourceTypeFld.Value = pValue.CastAs(Of ExpressionSourceParameterInputFieldSpecificationStructure)().Source.GetType()

                ' Populate input fields depending on source type
                With pValue.CastAs(Of ExpressionSourceParameterInputFieldSpecificationStructure)()

                    ' Determine source type
                    Select Case .Source.GetType()

                        Case GetType(CustomExpressionSourceStructure)
                            ' The field receives the spec's Expressions collection. The getter
                            ' later adds its items into a fresh source.
                            CustomExpressionsFld.Value = .Source.CastAs(Of CustomExpressionSourceStructure).Expressions

                        Case GetType(ValueTableExpressionSourceStructure)
                            ValueTableFld.Value = .Source.CastAs(Of ValueTableExpressionSourceStructure).ValueTable

                    End Select

                End With

            End If

            ' Done

        End Set
    End Property

    ''' <summary>
    ''' Each drop-down item pairs a localized caption with the Type or object it stands for. That
    ''' object is what Value and UpdateUi compare against and read back.
    ''' </summary>
    Friend Overrides Sub LoadSupportingData()

        ' Forward
        MyBase.LoadSupportingData()

        ' Fill type drop down field
        With TypeFld
            .ClearItems()
            .AddItems(
                New DropDownItem(RuntimeContext.Localize("[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.Type.Item.TextField@]"), GetType(TextParameterInputFieldSpecificationStructure)),
                New DropDownItem(RuntimeContext.Localize("[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.Type.Item.DateTimeField@]"), GetType(DateTimeParameterInputFieldSpecificationStructure)),
                New DropDownItem(RuntimeContext.Localize("[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.Type.Item.DropDownField@]"), GetType(DropDownParameterInputFieldSpecificationStructure)),
                New DropDownItem(RuntimeContext.Localize("[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.Type.Item.BrowsableField@]"), GetType(BrowserParameterInputFieldSpecificationStructure)))
            ' Selecting the first item makes a text field the default kind until a value is set.
            .SelectFirst()
        End With

        ' Fill source type drop down field
        With ExpressionSourceTypeFld
            .ClearItems()
            .AddItems(
                New DropDownItem(RuntimeContext.Localize("[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.ExpressionSourceType.Item.Custom@]"), GetType(CustomExpressionSourceStructure)),
                New DropDownItem(RuntimeContext.Localize("[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.ExpressionSourceType.Item.ValueTable@]"), GetType(ValueTableExpressionSourceStructure)),
                New DropDownItem(RuntimeContext.Localize("[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.ExpressionSourceType.Item.UserName@]"), GetType(UserNameExpressionSourceStructure)),
                New DropDownItem(RuntimeContext.Localize("[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.ExpressionSourceType.Item.UserEMailAddress@]"), GetType(UserEMailAddressExpressionSourceStructure)))
            ' Custom expressions become the default source type until a value is set.
            .SelectFirst()
        End With

        ' Fill value table source types
        With ValueTableFld
            .ClearItems()
            ' Value tables from the data context are listed alphabetically by name.
            For Each VValueTable In (From qValueTable In DataContext.ValueTables Order By qValueTable.Name)
                .AddItems(New DropDownItem(VValueTable.Name, VValueTable))
            Next
        End With

        ' Done

    End Sub

    ''' <summary>
    ''' Shows or hides the type-specific fields for the current kind and source type selections. The
    ''' base call handles the shared fields.
    ''' </summary>
    Friend Overrides Sub UpdateUi()

        ' Forward
        Using Grid.CreateUpdateContext()
            ' All visibility changes happen inside the grid's update context. The Using block
            ' disposes that context on exit, even if an exception is thrown.
            MyBase.UpdateUi()

            ' Determine specification type

            Select Case TypeFld.Value
                Case GetType(TextParameterInputFieldSpecificationStructure)

                    ' This is a text field, fields are built in part of the base class
                    ExpressionSourceTypeFld.Visible = False
                    ValueTableFld.Visible = False
                    CustomExpressionsFld.Visible = False
                    AllowToSpecifyTimeFld.Visible = False

                Case GetType(DateTimeParameterInputFieldSpecificationStructure)

                    ' This is a date/time field, only the time option is shown in addition
                    ExpressionSourceTypeFld.Visible = False
                    ValueTableFld.Visible = False
                    CustomExpressionsFld.Visible = False
                    AllowToSpecifyTimeFld.Visible = True

                ' The kinds other than text and date/time offered by the type field land here. The
                ' source type selector is shown, and its selection decides which data field
                ' appears.
                Case Else

                    ' This isn't a text-field - expressions must be specified, show "Values" field
                    ExpressionSourceTypeFld.Visible = True
                    Select Case ExpressionSourceTypeFld.Value

                        Case GetType(CustomExpressionSourceStructure)
                            ' Custom expressions
                            ValueTableFld.Visible = False
                            CustomExpressionsFld.Visible = True
                            AllowToSpecifyTimeFld.Visible = False

                            ' Initialize with empty list if needed
                            If CustomExpressionsFld.Value Is Nothing Then
                                ' Gives the now visible custom expression editor a list to work on
                                ' when none has been loaded.
                                CustomExpressionsFld.Value = New InteropStructureCollection(Of ExpressionStructure)()
                            End If

                        Case GetType(ValueTableExpressionSourceStructure)
                            ' Value table
                            ValueTableFld.Visible = True
                            CustomExpressionsFld.Visible = False
                            AllowToSpecifyTimeFld.Visible = False

                        ' User name and e-mail sources need no further input, so among the
                        ' type-specific fields only the source type selector stays visible.
                        Case GetType(UserNameExpressionSourceStructure)
                            ' Logged in user name
                            ValueTableFld.Visible = False
                            CustomExpressionsFld.Visible = False
                            AllowToSpecifyTimeFld.Visible = False

                        Case GetType(UserEMailAddressExpressionSourceStructure)
                            ' Logged in user email address
                            ValueTableFld.Visible = False
                            CustomExpressionsFld.Visible = False
                            AllowToSpecifyTimeFld.Visible = False

                    End Select

            End Select

        End Using


        ' Done

    End Sub

    ''' <summary>
    ''' Re-evaluates visibility as soon as a different field kind is committed.
    ''' </summary>
    Private Sub TypeFld_ValueCommitted(pEditor As PropertyGridEditor) Handles TypeFld.ValueCommitted
        UpdateUi()
    End Sub

    ''' <summary>
    ''' Re-evaluates visibility when a different expression source is committed. For example,
    ''' switching from custom to value table swaps the expression list for the table picker.
    ''' </summary>
    Private Sub ExpressionSourceTypeFld_ValueCommitted(pEditor As PropertyGridEditor) Handles ExpressionSourceTypeFld.ValueCommitted
        UpdateUi()
    End Sub
End Class
End Namespace
