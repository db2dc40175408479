' Edits a user directory group query through six fields in a single group on a general page: a
' name, a name matching method, the user type of members, and a default language, time zone and
' culture. LoadSupportingData fills the drop-downs and preselects defaults: the first language,
' the local time zone and the current culture. LoadEntityIntoUserInterface then selects items by
' the entity's values, and WriteEntityFromUserInterface reads the selected tags back. The two enum
' fields fall back to fixed values when nothing is selected. Unlike the reload action sheet, the
' entity load and write overrides do not call their base implementations.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.DropDownInput
Imports QuabeTor.Server.Ui.Sheet

Namespace Services.Management.Ui
Friend Class UserDirectoryUserGroupQuerySheet
    Inherits EntitySheet(Of UserDirectoryUserGroupQuery)

#Region "Constructors"

    Friend Sub New(pUserDirectoryUserGroupQuery As UserDirectoryUserGroupQuery)
        MyBase.New(Symbol.UserDirectory, pUserDirectoryUserGroupQuery)

        Initialize()
    End Sub

    Friend Sub New()
        Me.New(Nothing)
    End Sub

#End Region

#Region "User Interface"

    ''' <summary>
    ''' Its text is copied to Entity.Name unchanged in both directions.
    ''' </summary>
    Private ReadOnly Property GeneralPage_NameField As TextField = New TextField("[@ManagementService.Ui.UserDirectoryUserGroupQuerySheet.GeneralPage.NameField.Title@]")
    Private ReadOnly Property GeneralPage_NameMatchingMethodField As DropDownField = New DropDownField("[@ManagementService.Ui.UserDirectoryUserGroupQuerySheet.GeneralPage.NameMatchingMethodField.Title@]")
    Private ReadOnly Property GeneralPage_MembersTypeField As DropDownField = New DropDownField("[@ManagementService.Ui.UserDirectoryUserGroupQuerySheet.GeneralPage.MembersTypeField.Title@]")
    Private ReadOnly Property GeneralPage_DefaultLanguageField As DropDownField = New DropDownField("[@ManagementService.Ui.UserDirectoryUserGroupQuerySheet.GeneralPage.DefaultLanguageField.Title@]")
    Private ReadOnly Property GeneralPage_TimeZoneField As DropDownField = New DropDownField("[@ManagementService.Ui.UserDirectoryUserGroupQuerySheet.GeneralPage.TimeZoneField.Title@]")
    Private ReadOnly Property GeneralPage_CultureField As DropDownField = New DropDownField("[@ManagementService.Ui.UserDirectoryUserGroupQuerySheet.GeneralPage.CultureField.Title@]")

    Protected Overrides Sub InitializeUi()
        MyBase.InitializeUi()

        'GENERAL PAGE
        With Pages.AddItem(New SheetPage("[@ManagementService.Ui.UserDirectoryUserGroupQuerySheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
            .Add(GeneralPage_NameField)
            .Add(GeneralPage_NameMatchingMethodField)
            .Add(GeneralPage_MembersTypeField)
            .Add(GeneralPage_DefaultLanguageField)
            .Add(GeneralPage_TimeZoneField)
            .Add(GeneralPage_CultureField)
        End With
    End Sub

    Protected Overrides Sub LoadSupportingData()
        MyBase.LoadSupportingData()

        'Populate drop-down fields.
        GeneralPage_NameMatchingMethodField.PopulateEnumValues(Of UserDirectoryUserGroupQuery.UserDirectoryUserGroupQueryNameMatchingMethod)()
        GeneralPage_MembersTypeField.PopulateEnumValues(Of Security.UserType)()

        'Load languages.
        With GeneralPage_DefaultLanguageField.Items
            ' Items are cleared before each refill, and the same is done for the time zone and
            ' culture lists.
            .Clear()

            ' Languages come from the repository sorted by name; the value is the Id as text and
            ' the tag is the Language entity.
            For Each lLanguage In Runtime.RuntimeContext.Repository.QueryEntities(Of Language).OrderBy(Function(qLanguage) qLanguage.Name)
                .Add(New DropDownItem(lLanguage.Id.ToString, lLanguage.Name, lLanguage))
            Next
        End With

        ' If the repository holds no languages, the field is left with no selection.
        GeneralPage_DefaultLanguageField.SelectFirstOrNone()

        'Load timezones.
        With GeneralPage_TimeZoneField.Items
            .Clear()

            ' Time zone items use the zone Id as their value and the TimeZoneInfo as their tag, so
            ' a default can be chosen by Id.
            For Each lTimeZone In Runtime.RuntimeContext.GetTimezones()
                .Add(New DropDownItem(lTimeZone.Id, lTimeZone.DisplayName, lTimeZone))
            Next
        End With

        ' This selects by value, the local zone's Id, whereas the entity's own time zone is later
        ' selected by tag.
        GeneralPage_TimeZoneField.SelectItemByValue(Runtime.RuntimeContext.GetLocalTimezone().Id)

        'Load cultures.
        With GeneralPage_CultureField.Items
            .Clear()

            For Each lCulture In Runtime.RuntimeContext.GetCultures()
                ' For cultures the value is the numeric LCID rather than a string, and the tag is
                ' the CultureInfo.
                .Add(New DropDownItem(lCulture.LCID, lCulture.DisplayName, lCulture))
            Next
        End With

        ' The current culture is preselected by matching its LCID against the item values.
        GeneralPage_CultureField.SelectItemByValue(Runtime.RuntimeContext.GetCurrentCulture().LCID)
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
        Return ComponentLength.FromAbsolute(800)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
        Return ComponentLength.FromAbsolute(365)
    End Function

    ''' <summary>
    ''' No base call is made here, so this sheet handles all of the entity's shown fields itself.
    ''' </summary>
    Protected Overrides Sub LoadEntityIntoUserInterface()
        'General page.
        GeneralPage_NameField.Text = Entity.Name
        GeneralPage_NameMatchingMethodField.SelectItemByTag(Entity.NameMatchingMethod)
        GeneralPage_MembersTypeField.SelectItemByTag(Entity.MembersType)
        GeneralPage_DefaultLanguageField.SelectItemByTag(Entity.DefaultLanguage)
        GeneralPage_TimeZoneField.SelectItemByTag(Entity.TimeZone)
        GeneralPage_CultureField.SelectItemByTag(Entity.Culture)
    End Sub

	Protected Overrides Sub WriteEntityFromUserInterface()
		'General page.
		Entity.Name = GeneralPage_NameField.Text
		' When no matching method is selected, ExactMatch is stored.
		Entity.NameMatchingMethod = GeneralPage_NameMatchingMethodField.GetSelectedTag(Of UserDirectoryUserGroupQuery.UserDirectoryUserGroupQueryNameMatchingMethod)(UserDirectoryUserGroupQuery.UserDirectoryUserGroupQueryNameMatchingMethod.ExactMatch)
        ' When no member type is selected, StandardUser is stored.
        Entity.MembersType = GeneralPage_MembersTypeField.GetSelectedTag(Of Security.UserType)(Security.UserType.StandardUser)
		' These last three reads pass no fallback argument to GetSelectedTag.
		Entity.DefaultLanguage = GeneralPage_DefaultLanguageField.GetSelectedTag(Of Language)
		Entity.TimeZone = GeneralPage_TimeZoneField.GetSelectedTag(Of TimeZoneInfo)
		Entity.Culture = GeneralPage_CultureField.GetSelectedTag(Of Globalization.CultureInfo)
	End Sub

#End Region

End Class
End Namespace
