' Edits an action that sorts a datasource object. Its general page offers a datasource object
' picker, limited to object types that support sorting, and a dynamic expression for the sort
' specifications. The appearance page follows it. Loading and writing copy these two values
' between the entity and the fields, after the base sheet's own fields.
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  Friend Class SortDatasourceObjectActionSheet
    Inherits ActionSheet(Of Persistency.Entities.SortDatasourceObjectAction)

    Friend Sub New(pSortDatasourceObjectAction As Persistency.Entities.SortDatasourceObjectAction)
      ' The ascending sort symbol is passed to the base sheet, and Initialize runs after the
      ' action is stored.
      MyBase.New(Symbol.SortedAscending, pSortDatasourceObjectAction)
      Me.Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()
      ' A new page with one Group is created, and both fields are placed in that group in this
      ' order.
      With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.SortDatasourceObjectActionSheet.GeneralPage.Title@]")).Components.
        AddItem(New Group()).CastAs(Of Group).Components
        .Add(Me.GeneralPage_DatasourceObjectField)
        .Add(Me.GeneralPage_SortSpecificationsField)
      End With
      Me.InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(380)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()
      Me.GeneralPage_DatasourceObjectField.Value = Me.Entity.DatasourceObject
      Me.GeneralPage_SortSpecificationsField.Expression = Me.Entity.SortSpecifications
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()
      ' The field's value is cast back to a DatasourceObjectReference; any other runtime type
      ' makes DirectCast throw here.
      Me.Entity.DatasourceObject = DirectCast(Me.GeneralPage_DatasourceObjectField.Value, Persistency.Entities.DatasourceObjectReference)
      Me.Entity.SortSpecifications = Me.GeneralPage_SortSpecificationsField.Expression
    End Sub

#Region "GeneralPage"
    ''' <summary>
    ''' The selector offers only datasource objects whose type has the SupportsSorting feature.
    ''' </summary>
    Private ReadOnly Property GeneralPage_DatasourceObjectField As New DatasourceObjectField("[@ManagementService.Ui.SortDatasourceObjectActionSheet.GeneralPage.DatasourceObjectField.Title@]",
                                                                                            New Data.DatasourceObjectSelector(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSorting))
    Private ReadOnly Property GeneralPage_SortSpecificationsField As New ExpressionField("[@ManagementService.Ui.SortDatasourceObjectActionSheet.GeneralPage.SortSpecificationsField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
#End Region

  End Class

End Namespace
