' Edits a local QlikView document datasource in the management UI by adding nine fields to the
' last group on the first page that the base sheet builds, then copying the entity into those
' fields and back. Three checkboxes each control dependent fields: custom section access
' credentials control username and password, the pre-rebuild filter controls the field name and
' value expression, and the pre-rebuild button click controls the button id. Dependent fields
' start disabled, and the shown code enables them only through CheckedChanged handlers. When the
' entity is written, any group whose checkbox is unchecked is stored as cleared values instead of
' what the fields hold.
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Data

Namespace Services.Management.Ui
Friend Class QlikViewLocalDocumentDatasourceSheet
    Inherits DatasourceSheet(Of QlikViewLocalDocumentDatasource)

#Region "Components"

#Region "Pages"

#Region "GeneralPage"
    ''' <summary>
    ''' Each field is created once per sheet instance by its property initializer, which runs right
    ''' after MyBase.New and so before Initialize is called.
    ''' </summary>
    Private ReadOnly Property GeneralPage_QvwPathField As New TextField("[@ManagementService.Ui.QlikViewLocalDocumentDatasourceSheet.GeneralPage.QvwPathField.Title@]")
    Private ReadOnly Property GeneralPage_UseCustomSectionAccessCredentialsField As New CheckboxField("[@ManagementService.Ui.QlikViewLocalDocumentDatasourceSheet.GeneralPage.UseCustomSectionAccessCredentialsField.Title@]")
    Private ReadOnly Property GeneralPage_SectionAccessUsernameField As New TextField("[@ManagementService.Ui.QlikViewLocalDocumentDatasourceSheet.GeneralPage.SectionAccessUsernameField.Title@]")
    Private ReadOnly Property GeneralPage_SectionAccessPasswordField As New TextField("[@ManagementService.Ui.QlikViewLocalDocumentDatasourceSheet.GeneralPage.SectionAccessPasswordField.Title@]")
    Private ReadOnly Property GeneralPage_SetFilterBeforeRebuildingCacheField As New CheckboxField("[@ManagementService.Ui.QlikViewLocalDocumentDatasourceSheet.GeneralPage.SetFilterBeforeRebuildingCacheField.Title@]")
    Private ReadOnly Property GeneralPage_FilterFieldNameField As New TextField("[@ManagementService.Ui.QlikViewLocalDocumentDatasourceSheet.GeneralPage.FilterFieldNameField.Title@]")
    ''' <summary>
    ''' The expression type tells the field which kind of expression it edits, here the value
    ''' applied as a filter before the cache rebuild.
    ''' </summary>
    Private ReadOnly Property GeneralPage_FilterValueField As New ExpressionField("[@ManagementService.Ui.QlikViewLocalDocumentDatasourceSheet.GeneralPage.FilterValueField.Title@]", ExpressionField.ExpressionType.DatasourcePreCacheRebuildFilterValue)
    Private ReadOnly Property GeneralPage_ClickButtonBeforeRebuildingCacheField As New CheckboxField("[@ManagementService.Ui.QlikViewLocalDocumentDatasourceSheet.GeneralPage.ClickButtonBeforeRebuildingCacheField.Title@]")
    Private ReadOnly Property GeneralPage_ButtonIdField As New TextField("[@ManagementService.Ui.QlikViewLocalDocumentDatasourceSheet.GeneralPage.ButtonIdField.Title@]")
#End Region

#End Region

#End Region

#Region "Lifecycle"

    ''' <summary>
    ''' Initialize is called only after the base constructor and the field initializers have
    ''' finished, so every field already exists when it runs.
    ''' </summary>
    Friend Sub New(pDatasource As QlikViewLocalDocumentDatasource)
        MyBase.New(pDatasource)
        Initialize()
    End Sub
    ''' <summary>
    ''' Chains to the other constructor with Nothing, so both ways of building the sheet run
    ''' Initialize exactly once.
    ''' </summary>
    Friend Sub New()
        Me.New(Nothing)
    End Sub

#End Region

#Region "Protected"

    Protected Overrides Sub InitializeUi()
        ' The base call must come first, because the code below reaches into the pages and groups
        ' that the base creates.
        MyBase.InitializeUi()

    #Region "Pages"

    #Region "GeneralPage"
        ' Precondition: the first page must exist and its last component must cast to a Group, or
        ' adding the fields fails.
        With Pages.First.Components.Last.CastAs(Of Group).Components
            .Add(GeneralPage_QvwPathField)
            .Add(GeneralPage_UseCustomSectionAccessCredentialsField)
            ' The handler mirrors the checkbox into both credential fields, so checking it enables
            ' them and unchecking disables them.
            AddHandler GeneralPage_UseCustomSectionAccessCredentialsField.CheckedChanged, Sub()
                                                                                              GeneralPage_SectionAccessUsernameField.Enabled = GeneralPage_UseCustomSectionAccessCredentialsField.Checked
                                                                                              GeneralPage_SectionAccessPasswordField.Enabled = GeneralPage_UseCustomSectionAccessCredentialsField.Checked
                                                                                          End Sub
            ' The field starts disabled to match an unchecked box, because the handler only reacts
            ' to later changes.
            GeneralPage_SectionAccessUsernameField.Enabled = False
            .Add(GeneralPage_SectionAccessUsernameField)
            With GeneralPage_SectionAccessPasswordField
                .Enabled = False
                ' ObscureText hides the typed password characters on screen; the password field
                ' also starts disabled like the username.
                .ObscureText = True
            End With
            .Add(GeneralPage_SectionAccessPasswordField)
            .Add(GeneralPage_SetFilterBeforeRebuildingCacheField)
            ' Same pattern for the filter: the checkbox drives both the field-name field and the
            ' value-expression field.
            AddHandler GeneralPage_SetFilterBeforeRebuildingCacheField.CheckedChanged, Sub()
                                                                                           GeneralPage_FilterFieldNameField.Enabled = GeneralPage_SetFilterBeforeRebuildingCacheField.Checked
                                                                                           GeneralPage_FilterValueField.Enabled = GeneralPage_SetFilterBeforeRebuildingCacheField.Checked
                                                                                       End Sub
            GeneralPage_FilterFieldNameField.Enabled = False
            .Add(GeneralPage_FilterFieldNameField)
            GeneralPage_FilterValueField.Enabled = False
            .Add(GeneralPage_FilterValueField)
            .Add(GeneralPage_ClickButtonBeforeRebuildingCacheField)
            ' Only the button id depends on this checkbox.
            AddHandler GeneralPage_ClickButtonBeforeRebuildingCacheField.CheckedChanged, Sub()
                                                                                             GeneralPage_ButtonIdField.Enabled = GeneralPage_ClickButtonBeforeRebuildingCacheField.Checked
                                                                                         End Sub
            GeneralPage_ButtonIdField.Enabled = False
            .Add(GeneralPage_ButtonIdField)
        End With
    #End Region

    #End Region

    End Sub

    ''' <summary>
    ''' The window has a fixed absolute size of 700 by 490, independent of the content.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As ComponentLength
        Return ComponentLength.FromAbsolute(700)
    End Function
    Friend Overrides Function GetWindowHeight() As ComponentLength
        Return ComponentLength.FromAbsolute(490)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
        ' The base fields load first, and then this sheet's general-page fields.
        MyBase.LoadEntityIntoUserInterface()

    #Region "Pages"

    #Region "GeneralPage"
        GeneralPage_QvwPathField.Text = Entity.QvwPath
        ' The dependent fields become enabled only if this assignment raises CheckedChanged,
        ' because nothing else here sets their Enabled state.
        GeneralPage_UseCustomSectionAccessCredentialsField.Checked = Entity.UseCustomSectionAccessCredentials
        GeneralPage_SectionAccessUsernameField.Text = Entity.SectionAccessUsername
        ' The stored EncryptedString is shown as plain text, so the password can be edited in the
        ' obscured field.
        GeneralPage_SectionAccessPasswordField.Text = Entity.SectionAccessPassword.PlainText
        GeneralPage_SetFilterBeforeRebuildingCacheField.Checked = Entity.SetFilterBeforeRebuildingCache
        GeneralPage_FilterFieldNameField.Text = Entity.FilterFieldName
        GeneralPage_FilterValueField.Expression = Entity.FilterValue
        GeneralPage_ClickButtonBeforeRebuildingCacheField.Checked = Entity.ClickButtonBeforeRebuildingCache
        GeneralPage_ButtonIdField.Text = Entity.ButtonId
    #End Region

    #End Region

    End Sub
    Protected Overrides Sub WriteEntityFromUserInterface()
        MyBase.WriteEntityFromUserInterface()

    #Region "Pages"

    #Region "GeneralPage"
        Entity.QvwPath = GeneralPage_QvwPathField.Text
        Entity.UseCustomSectionAccessCredentials = GeneralPage_UseCustomSectionAccessCredentialsField.Checked
        ' Credentials are kept only while the box is checked. For example, if it is unchecked with
        ' username "u" entered, the saved username is String.Empty and the password is the
        ' encryption of an empty string.
        If Entity.UseCustomSectionAccessCredentials Then
            Entity.SectionAccessUsername = GeneralPage_SectionAccessUsernameField.Text
            ' The password is re-encrypted from the field text on every save, even when it was not
            ' changed.
            Entity.SectionAccessPassword = EncryptedString.FromPlainText(GeneralPage_SectionAccessPasswordField.Text)
        Else
            Entity.SectionAccessUsername = String.Empty
            Entity.SectionAccessPassword = EncryptedString.FromPlainText(String.Empty)
        End If
        Entity.SetFilterBeforeRebuildingCache = GeneralPage_SetFilterBeforeRebuildingCacheField.Checked
        If Entity.SetFilterBeforeRebuildingCache Then
            Entity.FilterFieldName = GeneralPage_FilterFieldNameField.Text
            Entity.FilterValue = GeneralPage_FilterValueField.Expression
        Else
            Entity.FilterFieldName = String.Empty
            ' A disabled filter stores Nothing for the expression, not an empty expression, so
            ' later code has to handle a null FilterValue.
            Entity.FilterValue = Nothing
        End If
        Entity.ClickButtonBeforeRebuildingCache = GeneralPage_ClickButtonBeforeRebuildingCacheField.Checked
        If Entity.ClickButtonBeforeRebuildingCache Then
            Entity.ButtonId = GeneralPage_ButtonIdField.Text
        Else
            ' As with the other groups, an unchecked button option clears the id so that no stale
            ' value is saved.
            Entity.ButtonId = String.Empty
        End If
    #End Region

    #End Region

    End Sub

#End Region

#Region "Private"

#Region "Event handlers"
    'Nothing
#End Region

#End Region

End Class
End Namespace
