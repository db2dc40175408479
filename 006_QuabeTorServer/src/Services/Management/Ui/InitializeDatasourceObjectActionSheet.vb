' Builds the dialog sheet for an action that initializes a datasource object. Its general page
' holds a single picker, and the selector limits that picker to objects whose type supports
' initialization. The appearance page is added after it. Loading copies the entity's
' DatasourceObject into the picker, and writing casts the picker's value back. Each override runs
' its base implementation first.
Imports QuabeTor.Server.Extensions
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Data

Namespace Services.Management.Ui
  Friend Class InitializeDatasourceObjectActionSheet
    Inherits ActionSheet(Of InitializeDatasourceObjectAction)

#Region "GeneralPage"

    ''' <summary>
    ''' The selector is built with only the SupportsInitialization feature, so objects whose type
    ''' lacks that feature are not offered.
    ''' </summary>
    Private ReadOnly Property GeneralPage_DatasourceObjectField As New DatasourceObjectField("[@ManagementService.Ui.InitializeDatasourceObjectActionSheet.GeneralPage.DatasourceObjectField.Title@]", New DatasourceObjectSelector({DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization}))

#End Region

#Region "Constructor"

    Friend Sub New(pInitializeDatasourceObjectAction As InitializeDatasourceObjectAction)
      MyBase.New(Symbol.Datasource, pInitializeDatasourceObjectAction)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region

#Region "Sheet Members"

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      ' Adds the general page, puts one Group on it and takes that group's component collection,
      ' so the field below lands inside the group.
      Dim lGeneralComponents = Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.InitializeDatasourceObjectActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)().Components

      lGeneralComponents.Add(Me.GeneralPage_DatasourceObjectField)

      Me.InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(280)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      Me.GeneralPage_DatasourceObjectField.Value = Me.Entity.DatasourceObject
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' DirectCast passes Nothing through unchanged, but throws InvalidCastException if the field
      ' holds a non-null value that is not a DatasourceObjectReference.
      Me.Entity.DatasourceObject = DirectCast(Me.GeneralPage_DatasourceObjectField.Value, DatasourceObjectReference)
    End Sub

#End Region

  End Class
End Namespace
