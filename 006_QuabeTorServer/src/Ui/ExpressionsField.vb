' An input field that keeps an ordered array of Expression entities and shows them as table rows,
' each with Edit and Delete buttons, above a button row for creating a new expression or picking
' one of a datasource field's existing values. Every change copies the current array into a new
' EntityList, alters that list and assigns the result back through the Expressions setter, which
' rebuilds the table. Editing relies on CurrentlyEditedExpression being set before the editor
' window closes. Values fetched from a datasource are cached per field, so a second pick does not
' query the connector again. All inner components are found by position, so the order in which the
' constructor adds them must match the accessor properties.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Data

Namespace Ui

  Friend Class ExpressionsField
    Inherits InputField
    
    'Input container fields
    Private ReadOnly Property InputContainer As Container
      Get
        ' The only component passed to the base constructor is this vertical container, and every
        ' inner control is looked up by its position inside it.
        Return Me.FieldComponents.First().CastAs(Of Container)()
      End Get
    End Property
    Private ReadOnly Property ExpressionsTable As Table
      Get
        ' Index 0 is the table and index 1 the button row because the constructor adds them in
        ' that order; reordering those additions breaks both accessors.
        Return Me.InputContainer.Components(0).CastAs(Of Table)()
      End Get
    End Property
    Private ReadOnly Property ButtonRow As ButtonRow
      Get
        Return Me.InputContainer.Components(1).CastAs(Of ButtonRow)()
      End Get
    End Property
    Private ReadOnly Property CreateButton As Button
      Get
        ' The create button is at index 0 and the field value button at index 1, matching the
        ' order of the two Add calls in the constructor.
        Return Me.ButtonRow.Buttons(0)
      End Get
    End Property
    Private ReadOnly Property AddFieldValueButton As Button
      Get
        Return Me.ButtonRow.Buttons(1)
      End Get
    End Property
    
    'Data fields
    Private m_Expressions As Expression() = {}
    ''' <summary>
    ''' Written only through DatasourceField, whose setter also decides whether the field value
    ''' button is shown.
    ''' </summary>
    Private m_DatasourceField As DatasourceFieldReference = Nothing

    'Public properties
    Friend Property Type As ExpressionField.ExpressionType = ExpressionField.ExpressionType.DefaultDynamic
    ''' <summary>
    ''' The getter hands out the stored array itself; only assigning a new array redraws the table,
    ''' so changing an element in place leaves the rows showing the old code.
    ''' </summary>
    Friend Property Expressions() As Expression()
      Get
        Return Me.m_Expressions
      End Get
      
      Set(ByVal value As Expression())
        ' The value is stored before the reload because ReloadExpressionsTable reads the rows from
        ' this property.
        Me.m_Expressions = value
        Me.ReloadExpressionsTable()
      End Set
    End Property
    ''' <summary>
    ''' Lookups at the value button compare datasource Id and field name, not the key instance, so a
    ''' different reference object for the same field still reuses the cached values.
    ''' </summary>
    Private ReadOnly Property CachedDatasourceFieldValuesByField As New Dictionary(Of DatasourceFieldReference, IEnumerable(Of Object))
    Friend Property DatasourceField As DatasourceFieldReference
      Get
        Return Me.m_DatasourceField
      End Get
      
      Set(value As DatasourceFieldReference)
        Me.m_DatasourceField = value
        ' The value button appears only for a non-Nothing reference whose datasource is not a
        ' SqlDatasource; clearing the field or pointing it at a SQL source hides it.
        If value Is Nothing OrElse TypeOf value.Datasource Is SqlDatasource Then
          Me.AddFieldValueButton.Visible = False
        Else
          Me.AddFieldValueButton.Visible = True
        End If
      End Set
    End Property   'For admitting expressions ON a certain datasource field. So the datasource and the field are known.

    ''' <summary>
    ''' Remembered when Edit is clicked so that EditExpressionWindow_Closed can find the
    ''' expression's position in the array.
    ''' </summary>
    Private Property CurrentlyEditedExpression As Expression = Nothing
    
    Friend Sub New(ByVal pTitle As String,
                   ByVal pType As ExpressionField.ExpressionType)
                   
      ' The base gets one full-size vertical container with 10 spacing; a three-column table (a
      ' full-width text column and two 20-wide button columns) and a button row are added to it
      ' right after.
      MyBase.New(pTitle,
                 New Component() {New Container(ComponentLength.FromPercentage(100),
                                                ComponentLength.FromPercentage(100),
                                                ControlStackDirection.Vertical,
                                                10,
                                                ControlHorizontalAlignment.Left,
                                                ControlVerticalAlignment.Top)})
      
      'Input container
      Me.InputContainer.Components.AddItems(New Component() {New Table(New Table.TableColumn() {New Table.TableColumn(String.Empty, ComponentLength.FromPercentage(100), ControlHorizontalAlignment.Left),
                                                                                                New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
                                                                                                New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)}),
                                                             New ButtonRow()})
      ' Button order here fixes which index CreateButton and AddFieldValueButton read.
      With Me.ButtonRow.Buttons
        .Add(New Button(Symbol.Create, "[@Core.Ui.ExpressionsField.CreateButton.Caption@]", "[@Core.Ui.ExpressionsField.CreateButton.Tooltip@]"))
        .Add(New Button(Symbol.Add, "[@Core.Ui.ExpressionsField.AddFieldValueButton.Caption@]", "[@Core.Ui.ExpressionsField.AddFieldValueButton.Tooltip@]"))
      End With

      Me.Type = pType
      Me.Height = ComponentLength.FromPercentage(100)
      ' Starts hidden; only the DatasourceField setter shows it.
      Me.AddFieldValueButton.Visible = False

      'Input container events
      AddHandler Me.ExpressionsTable.CellButtonClicked, AddressOf Me.ExpressionsTable_CellButtonClicked
      AddHandler Me.CreateButton.Clicked, AddressOf Me.CreateButton_Clicked
      ' Gets the value list for the current datasource field, from the cache or from the
      ' datasource connector, then lets the user pick one value in a browser window and appends it
      ' as a new expression. It reads DatasourceField without a Nothing check, which holds because
      ' the button is visible only when that field is set.
      AddHandler Me.AddFieldValueButton.Clicked, Sub(ByVal pSender As String)
                                                   Dim lValues As List(Of Object) = Nothing
                                                   For Each lField As KeyValuePair(Of DatasourceFieldReference, IEnumerable(Of Object)) In Me.CachedDatasourceFieldValuesByField
                                                     ' Scans the whole cache; if several entries match
                                                     ' the same Id and field name, the last one wins.
                                                     If lField.Key.Datasource.Id = Me.DatasourceField.Datasource.Id AndAlso lField.Key.FieldName = Me.DatasourceField.FieldName Then
                                                       lValues = lField.Value
                                                     End If
                                                   Next

                                                   If lValues Is Nothing Then
                                                     lValues = New List(Of Object)
                                                     ' The connector is disposed by Using once every
                                                     ' value from GetFieldValues with the All selector
                                                     ' has been copied into the list.
                                                     Using lDatasourceConnector As DatasourceConnector = Me.DatasourceField.Datasource.CreateConnector(Nothing)
                                                       For Each lValue In lDatasourceConnector.GetFieldValues(Me.DatasourceField.FieldName,
                                                                                                                DatasourceFieldValueSelector.All)
                                                         lValues.Add(lValue)
                                                       Next
                                                     End Using
                                                     ' Stored under the current reference instance, so
                                                     ' later lookups by Id and field name find it.
                                                     Me.CachedDatasourceFieldValuesByField(Me.DatasourceField) = lValues 'Cache the values to avoid fetching the values more than once
                                                   End If

                                                   Me.Page.DisplayWindow(BrowserSheet.CreateValueBrowserWindow(lValues,
                                                                                                               Sub(pWindowResult As Window.WindowResult)
                                                                                                                 If Not pWindowResult.HasBeenCancelled Then
                                                                                                                   Dim lNewExpressions As EntityList(Of Expression) = Nothing
                                                                                                                   Dim lCode As String = String.Empty
                                                                                                                   ' The chosen value comes back in the window result's
                                                                                                                   ' Tag and is turned into code through a constant
                                                                                                                   ' expression.
                                                                                                                   lCode = Expression.FromConstant(pWindowResult.Tag).ToCode
                                                                                                                   ' For a numeric pick whose code ends in a non-digit
                                                                                                                   ' character, that last character is cut off; for
                                                                                                                   ' example, code "5%" becomes "5". Non-numeric values
                                                                                                                   ' and empty code are left as they are.
                                                                                                                   If lCode.Length > 0 AndAlso IsNumeric(pWindowResult.Tag) AndAlso Not IsNumeric(lCode.Last) Then
                                                                                                                     lCode = lCode.Substring(0, lCode.Length - 1) 'Remove the %-sign
                                                                                                                   End If

                                                                                                                   lNewExpressions = New EntityList(Of Expression)
                                                                                                                   lNewExpressions.AddRange(Me.Expressions)
                                                                                                                   ' The value is parsed back from the trimmed code and
                                                                                                                   ' appended after the existing expressions.
                                                                                                                   lNewExpressions.Add(Expression.FromCode(lCode))
                                                                                                                   Me.Expressions = lNewExpressions.ToArray()
                                                                                                                   Me.ReloadExpressionsTable()
                                                                                                                 End If
                                                                                                               End Sub))
                                                 End Sub
    End Sub
    
    'Data methods
    Private Sub ReloadExpressionsTable()
      ' All rows are dropped and rebuilt from the Expressions array, so the table always mirrors
      ' it in the same order.
      With Me.ExpressionsTable.Rows 
        .Clear()
        For Each lExpression As Expression In Me.Expressions
          ' Each row's tag is the expression entity, which the click handler reads back through
          ' GetRow(pData).Tag. The three cells match the three table columns, and the button cell
          ' names "Edit" and "Delete" arrive later as pSender.
          .AddItem(New Table.TableRow(CType(lExpression, Entity), False)).Cells.AddItems(New Table.TableCell() {New Table.TableTextCell(lExpression.ToCode(), False),
                                                                                                                New Table.TableButtonCell("Edit",
                                                                                                                                          Symbol.Edit,
                                                                                                                                          "[@Core.Ui.ExpressionsField.ExpressionsTable.EditButton.Tooltip@]"),
                                                                                                                New Table.TableButtonCell("Delete",
                                                                                                                                          Symbol.Delete,
                                                                                                                                          "[@Core.Ui.ExpressionsField.ExpressionsTable.DeleteButton.Tooltip@]")})
        Next
      End With
    End Sub
    
    'UI events
    Private Sub ExpressionsTable_CellButtonClicked(pSender As String,
                                                   pData As String)
      ' pSender is the name of the clicked button cell and pData identifies its row.
      Select Case pSender
        Case "Edit"
          ' Saved before the window opens, because the close callback needs this instance to
          ' locate the slot to replace.
          Me.CurrentlyEditedExpression = CType(Me.ExpressionsTable.GetRow(pData).Tag, Expression)
          Me.Page.DisplayWindow(New Window(New ExpressionEditorSheet(Me.CurrentlyEditedExpression,
                                                                      Me.Type),
                                           AddressOf Me.EditExpressionWindow_Closed))
          
        Case "Delete"
          ' The row's entity travels with the dialog and returns in pResult.Entity, so the
          ' callback removes the entity that was confirmed rather than one looked up again.
          Me.Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateReallyDeleteThisItemUiNotification(),
                                                                   CType(Me.ExpressionsTable.GetRow(pData).Tag, Entity),
                                                                   Nothing,
                                                                   Sub(pResult As NotificationDialog.NotificationDialogResult)
                                                                     Dim lNewExpressions As EntityList(Of Expression) = Nothing
                                                                     If Not pResult.HasBeenCancelled Then
                                                                       lNewExpressions = New EntityList(Of Expression)
                                                                       lNewExpressions.AddRange(Me.Expressions)
                                                                       lNewExpressions.Remove(CType(pResult.Entity, Expression))
                                                                       ' Assigning the shortened array through the setter
                                                                       ' removes the row from the table.
                                                                       Me.Expressions = lNewExpressions.ToArray()
                                                                     End If
                                                                   End Sub))
      End Select
    End Sub

    Private Sub CreateButton_Clicked(pSender As String)
      ' The editor starts on a new blank Expression with this field's expression type; the result
      ' is handled only when the window closes.
      Me.Page.DisplayWindow(New Window(New ExpressionEditorSheet(New Expression(),
                                                                 Me.Type),
                                       AddressOf Me.CreateExpressionWindow_Closed))
    End Sub

    Private Sub CreateExpressionWindow_Closed(pResult As Window.WindowResult)
      Dim lNewExpressions As EntityList(Of Expression) = Nothing

      ' Nothing is added when the window was cancelled or the editor returned no entity.
      If Not pResult.HasBeenCancelled AndAlso pResult.Entity IsNot Nothing Then
        lNewExpressions = New EntityList(Of Expression)
        lNewExpressions.AddRange(Me.Expressions)
        lNewExpressions.Add(CType(pResult.Entity, Expression))
        Me.Expressions = lNewExpressions.ToArray()
      End If
    End Sub
    
    Private Sub EditExpressionWindow_Closed(pResult As Window.WindowResult)
      Dim lNewExpressions As EntityList(Of Expression) = Nothing

      If Not pResult.HasBeenCancelled Then
        lNewExpressions = New EntityList(Of Expression)
        lNewExpressions.AddRange(Me.Expressions)
        ' The edited result replaces the original in the same slot, keeping the order.
        ' CurrentlyEditedExpression must still be in Expressions for IndexOf to find that slot.
        lNewExpressions(lNewExpressions.IndexOf(Me.CurrentlyEditedExpression)) = pResult.Entity.CastAs(Of Expression)
        Me.Expressions = lNewExpressions.ToArray()
      End If
    End Sub

  End Class
  
End Namespace
