' Specializes the generic datasource sheet for SQL Server datasources. It appends one connection
' configuration editor to the General group built by the base sheet. During load and write, the
' entity's ConnectionConfiguration is passed into and taken back out of that editor.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class MicrosoftSqlServerDatabaseDatasourceSheet
    Inherits DatasourceSheet(Of MicrosoftSqlServerDatabaseDatasource)

    Private _GeneralPage_ConnectionConfigurationEditor As New MicrosoftSqlServerDatabaseConnectionConfigurationEditor()

    Private ReadOnly Property GeneralPage_ConnectionConfigurationEditor As MicrosoftSqlServerDatabaseConnectionConfigurationEditor
      Get
        Return _GeneralPage_ConnectionConfigurationEditor
      End Get
    End Property

    Friend Sub New()
      MyClass.New(Nothing)
    End Sub

    Friend Sub New(pDatasource As MicrosoftSqlServerDatabaseDatasource)
      MyBase.New(pDatasource)
      Initialize()
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      ' This expects MyBase.InitializeUi to have built a first page whose last component is a
      ' Group, so it must come after that call.
      Pages.First.Components.Last.CastAs(Of Group).Components.Add(GeneralPage_ConnectionConfigurationEditor)
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(700.0)
    End Function
    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(490.0)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      GeneralPage_ConnectionConfigurationEditor.SetEntity(Entity.ConnectionConfiguration)
    End Sub
    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      Entity.ConnectionConfiguration = GeneralPage_ConnectionConfigurationEditor.GetEntity
    End Sub
  End Class
End Namespace
