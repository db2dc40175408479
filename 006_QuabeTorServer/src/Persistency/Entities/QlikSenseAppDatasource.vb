Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Connectors.QlikSense
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents a datasource which is part of a QlikSense application in either a QEAR file or 
  ''' synchronized with QlikSense Server directly.
  ''' </summary>
  Friend MustInherit Class QlikSenseAppDatasource
    Inherits Datasource

#Region "Public Properties"

    ''' <summary>
    ''' Identifies the theme that may be applied to change colors etc.
    ''' </summary>
    ''' <returns>A value that can be used to find the theme to be applied to the app.</returns>
    <EntityProperty()>
    Friend Property DefaultThemeId As String = String.Empty

    ''' <summary>
    ''' Indicates whether the app should be opened on creation of the datasource connector, to
    ''' ensure better performance later on.
    ''' </summary>
    <EntityProperty()>
    Friend Property PreloadApp As Boolean = False

    ''' <summary>
    ''' Indicates whether the app has a dynamic culture format.
    ''' </summary>
    ''' <returns>True if the app has a dynamic culture format, False otherwise.</returns>
    <EntityProperty()>
    Friend Property HasDynamicCulture As Boolean = False

    ''' <summary>
    ''' Specifies the thousands separator supported by the app.
    ''' </summary>
    ''' <returns>The used thousands separator in the app.</returns>
    <EntityProperty()>
    Friend Property DynamicThousandsSeparator As String = String.Empty

    ''' <summary>
    ''' Specifies the Decimal separator supported by the app.
    ''' </summary>
    ''' <returns>The used decimal separator in the app.</returns>
    <EntityProperty()>
    Friend Property DynamicDecimalSeparator As String = String.Empty

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Validates the current Entity and stores the validation messages in the given result.
    ''' </summary>
    ''' <param name="pResult">The result to which all validation messages should be added.</param>
    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)

      ' Base validation runs first, so its messages come before the separator messages.
      MyBase.CollectValidationMessages(pResult)

      ' The separators are only required when the app has a dynamic culture. The check is Is
      ' Nothing, so String.Empty, the default, is not reported.
      If HasDynamicCulture Then
        If DynamicThousandsSeparator Is Nothing Then
          pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(DynamicThousandsSeparator)))
        End If
        If DynamicDecimalSeparator Is Nothing Then
          pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(DynamicDecimalSeparator)))
        End If
      End If

    End Sub

    ''' <summary>
    ''' Every Qlik Sense app datasource reports the same fixed feature set. A new array is built on
    ''' each call, so changing it does not affect other callers.
    ''' </summary>
    Friend Overrides Function GetFeatures() As DatasourceFeature()

      Return New DatasourceFeature() {DatasourceFeature.Expressions, DatasourceFeature.Themes, DatasourceFeature.Reloading,
        DatasourceFeature.Saving, DatasourceFeature.FieldFilterRestrictions, DatasourceFeature.Filterable}

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Provides the Id of the app the datasource handles.
    ''' </summary>
    ''' <returns>The app Id.</returns>
    Friend MustOverride Function GetAppId() As String

    ''' <summary>
    ''' Creates a QlikSense connection object to connect to the Server or file.
    ''' </summary>
    ''' <param name="pIdentity">The identity to use for connecting to the server.</param>
    ''' <returns>An instance of the QlikSense connection object.</returns>
    Friend MustOverride Function CreateQsConnection(pIdentity As UserIdentity) As QsConnector

    ''' <summary>
    ''' Sealed so that subclasses only supply the connection. The connection must be created before
    ''' the app can be opened on it. The same identity is used for both steps.
    ''' </summary>
    Friend NotOverridable Overrides Function CreateConnector(pIdentity As UserIdentity) As DatasourceConnector

      Dim lConnection As QsConnector = CreateQsConnection(pIdentity)
      Return lConnection.OpenApp(Me, pIdentity)

    End Function


#End Region

  End Class
End Namespace
