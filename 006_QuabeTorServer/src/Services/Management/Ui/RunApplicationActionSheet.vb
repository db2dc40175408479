' Edits a run-application action. Its fields cover path and arguments expressions, a checkbox for
' running as a specific user, a Windows-only credentials editor and a retry count bounded to 0 to
' 100. The credentials editor starts disabled, and the checkbox's CheckedChanged handler turns it
' on and off. On write, credentials are stored only while the checkbox is checked; otherwise they
' are set to Nothing. The retry count is narrowed to Short. The appearance page is added last.
Imports QuabeTor.Server.Extensions
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Management.Ui
  Friend Class RunApplicationActionSheet
    Inherits ActionSheet(Of RunApplicationAction)

#Region "GeneralPage"

    Private ReadOnly Property GeneralPage_ApplicationPathField As New ExpressionField("[@ManagementService.Ui.RunApplicationActionSheet.GeneralPage.ApplicationPathField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)

    Private ReadOnly Property GeneralPage_ArgumentsField As New ExpressionField("[@ManagementService.Ui.RunApplicationActionSheet.GeneralPage.ArgumentsField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)

    Private ReadOnly Property GeneralPage_RunAsSpecificUserField As New CheckboxField("[@ManagementService.Ui.RunApplicationActionSheet.GeneralPage.RunAsSpecificUserField.Title@]")

    ''' <summary>
    ''' Only the Windows credentials type is offered, so other credential kinds cannot be chosen
    ''' here.
    ''' </summary>
    Private ReadOnly Property GeneralPage_RunAsCredentialsField As New CredentialsEditor({Credentials.CredentialsType.Windows})

    ''' <summary>
    ''' Bounds 0 and 100 are passed to the field. Values in that range fit in Short for the CShort
    ''' on write.
    ''' </summary>
    Private ReadOnly Property GeneralPage_MaximumNumberOfRetriesField As New NumberField("[@ManagementService.Ui.RunApplicationActionSheet.GeneralPage.MaximumNumberOfRetriesField.Title@]", 0, 100)

#End Region

#Region "Constructor"

    Friend Sub New(pRunApplicationAction As RunApplicationAction)
      MyBase.New(Symbol.Shell, pRunApplicationAction)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region

#Region "Sheet Members"

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Dim lGeneralComponents = Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.RunApplicationActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)().Components

      lGeneralComponents.Add(Me.GeneralPage_ApplicationPathField)
      lGeneralComponents.Add(Me.GeneralPage_ArgumentsField)

      lGeneralComponents.Add(Me.GeneralPage_RunAsSpecificUserField)
      AddHandler Me.GeneralPage_RunAsSpecificUserField.CheckedChanged, AddressOf Me.OnGeneralPage_RunAsSpecificUserField_CheckedChanged

      ' Disabled when built; after that only OnGeneralPage_RunAsSpecificUserField_CheckedChanged
      ' changes Enabled.
      Me.GeneralPage_RunAsCredentialsField.Enabled = False
      lGeneralComponents.Add(Me.GeneralPage_RunAsCredentialsField)

      lGeneralComponents.Add(Me.GeneralPage_MaximumNumberOfRetriesField)

      Me.InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(750)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(390)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      Me.GeneralPage_ApplicationPathField.Expression = Me.Entity.ApplicationPath
      Me.GeneralPage_ArgumentsField.Expression = Me.Entity.Arguments

      Me.GeneralPage_RunAsSpecificUserField.Checked = Me.Entity.RunAsSpecificUser
      ' Credentials are loaded into the editor whatever the checkbox state.
      Me.GeneralPage_RunAsCredentialsField.SetEntity(Me.Entity.RunAsCredentials)

      Me.GeneralPage_MaximumNumberOfRetriesField.Value = Me.Entity.MaximumNumberOfRetries
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      Me.Entity.ApplicationPath = Me.GeneralPage_ApplicationPathField.Expression
      Me.Entity.Arguments = Me.GeneralPage_ArgumentsField.Expression

      Me.Entity.RunAsSpecificUser = Me.GeneralPage_RunAsSpecificUserField.Checked
      ' For example, an unchecked box stores Nothing and discards whatever the credentials editor
      ' still holds.
      If (Me.Entity.RunAsSpecificUser) Then
        Me.Entity.RunAsCredentials = Me.GeneralPage_RunAsCredentialsField.GetEntity()
      Else
        Me.Entity.RunAsCredentials = Nothing
      End If

      ' CShort throws OverflowException outside Short's range, and the field's 0 to 100 bounds
      ' stay inside it.
      Me.Entity.MaximumNumberOfRetries = CShort(Me.GeneralPage_MaximumNumberOfRetriesField.Value)
    End Sub

#Region "Event Handlers"

    ''' <summary>
    ''' Copies the checkbox state straight to Enabled, so the credentials can be edited only while
    ''' running as a specific user is chosen.
    ''' </summary>
    Private Sub OnGeneralPage_RunAsSpecificUserField_CheckedChanged()
      Me.GeneralPage_RunAsCredentialsField.Enabled = Me.GeneralPage_RunAsSpecificUserField.Checked
    End Sub

#End Region

#End Region

  End Class
End Namespace
