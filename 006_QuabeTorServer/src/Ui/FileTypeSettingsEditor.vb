' An entity editor for file type settings whose visible controls and entity class depend on
' FileType. For PDF documents it shows a user-password and an owner-password checkbox, each paired
' with a masked text box; for any other type it shows only a "no settings" label. Loading copies
' the entity's fields into the controls, and writing creates a fresh entity and copies the
' controls back, storing a password only when its checkbox is ticked. Changing FileType re-runs
' the visibility switch in UpdateUserInterface.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Services


Namespace Ui

  Friend Class FileTypeSettingsEditor
    Inherits EntityEditor(Of FileTypeSettings)

    ''' <summary>
    ''' Defaults to PDF, so a newly built editor shows the password controls.
    ''' </summary>
    Private m_FileType As Io.FileType = Io.FileType.AdobePdfDocument

    'Component fields
    Private ReadOnly Property AdobePdfDocumentContainer As New Container(ComponentLength.FromPercentage(100),
                                                                         ComponentLength.FromAbsolute(165),
                                                                         ControlStackDirection.Vertical,
                                                                         10,
                                                                         ControlHorizontalAlignment.Left,
                                                                         ControlVerticalAlignment.Top)
    Private ReadOnly Property AdobePdfDocumentContainer_HasUserPasswordField As New CheckboxField("[@Core.Ui.FileTypeSettingsField.AdobePdfDocumentContainer.HasUserPasswordField.Title@]")
    Private ReadOnly Property AdobePdfDocumentContainer_UserPasswordField As New TextField("[@Core.Ui.FileTypeSettingsField.AdobePdfDocumentContainer.UserPasswordField.Title@]")
    Private ReadOnly Property AdobePdfDocumentContainer_HasOwnerPasswordField As New CheckboxField("[@Core.Ui.FileTypeSettingsField.AdobePdfDocumentContainer.HasOwnerPasswordField.Title@]")
    Private ReadOnly Property AdobePdfDocumentContainer_OwnerPasswordField As New TextField("[@Core.Ui.FileTypeSettingsField.AdobePdfDocumentContainer.OwnerPasswordField.Title@]")

    Private ReadOnly Property NoSettingsLabel As New Label()


    ''' <summary>
    ''' The setter only updates visibility and does not reload the entity, so FileType should match
    ''' the entity's class before loading; the load cast depends on it.
    ''' </summary>
    Friend Property FileType As Io.FileType
      Get
        Return Me.m_FileType
      End Get

      Set(pValue As Io.FileType)
        Me.m_FileType = pValue
        Me.UpdateUserInterface()
      End Set
    End Property

    Friend Sub New()
      MyBase.New()

      'Note: This line is required by the UI Designer

      Me.Initialize()
    End Sub

    Protected Overrides Sub Initialize()
      'Note: Required by the UI Designer

      With Me
        ' Vertical scrolling is turned off for the whole editor.
        .VerticalScrollingType = ControlScrollingType.Never
        .Width = ComponentLength.FromPercentage(100)

        With .ChildComponents
          .Add(Me.AdobePdfDocumentContainer)
          With Me.AdobePdfDocumentContainer.Components
            .Add(Me.AdobePdfDocumentContainer_HasUserPasswordField)
            ' Keeps the user password box enabled exactly while its checkbox is ticked; the box
            ' starts disabled below to match the unticked checkbox.
            AddHandler Me.AdobePdfDocumentContainer_HasUserPasswordField.CheckedChanged, Sub()
                                                                                           Me.AdobePdfDocumentContainer_UserPasswordField.Enabled = Me.AdobePdfDocumentContainer_HasUserPasswordField.Checked
                                                                                         End Sub
            With Me.AdobePdfDocumentContainer_UserPasswordField
              .Enabled = False
              ' ObscureText masks the typed password.
              .ObscureText = True
            End With
            .Add(Me.AdobePdfDocumentContainer_UserPasswordField)

            .Add(Me.AdobePdfDocumentContainer_HasOwnerPasswordField)
            ' Same pairing for the owner password checkbox and text box.
            AddHandler Me.AdobePdfDocumentContainer_HasOwnerPasswordField.CheckedChanged, Sub()
                                                                                            Me.AdobePdfDocumentContainer_OwnerPasswordField.Enabled = Me.AdobePdfDocumentContainer_HasOwnerPasswordField.Checked
                                                                                          End Sub
            With Me.AdobePdfDocumentContainer_OwnerPasswordField
              .Enabled = False
              .ObscureText = True
            End With
            .Add(Me.AdobePdfDocumentContainer_OwnerPasswordField)
          End With

          ' This text is localized right away through the request's language dictionary, while the
          ' other captions are given as placeholder keys.
          Me.NoSettingsLabel.Text = ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.FileTypeSettingsField.NoSettingsLabel.Text@]")
          .Add(Me.NoSettingsLabel)

        End With
      End With
      ' The base initialization runs only after all child components are in place.
      MyBase.Initialize()

    End Sub

    ''' <summary>
    ''' Only PDF has a settings class; every other file type yields Nothing.
    ''' </summary>
    Protected Overrides Function GetEntityType() As Type
      Select Case Me.FileType        'Main switch
        Case Io.FileType.AdobePdfDocument
          Return GetType(AdobePdfDocumentFileTypeSettings)

        Case Else
          Return Nothing
      End Select
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      ' With no entity the controls keep their current values, but visibility is still refreshed
      ' below.
      If Me.Entity IsNot Nothing Then
        Select Case Me.FileType        'Main switch
          Case Io.FileType.AdobePdfDocument
            With Me.Entity.CastAs(Of AdobePdfDocumentFileTypeSettings)()
              Me.AdobePdfDocumentContainer_HasUserPasswordField.Checked = .HasUserPassword
              Me.AdobePdfDocumentContainer_UserPasswordField.Text = .UserPassword
              Me.AdobePdfDocumentContainer_HasOwnerPasswordField.Checked = .HasOwnerPassword
              Me.AdobePdfDocumentContainer_OwnerPasswordField.Text = .OwnerPassword
            End With
        End Select
      End If

      Me.UpdateUserInterface()
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      ' CreateEntity runs before the cast, which expects an AdobePdfDocumentFileTypeSettings
      ' instance whenever FileType is PDF.
      Me.CreateEntity()

      Select Case Me.FileType        'Main switch
        Case Io.FileType.AdobePdfDocument
          With Me.Entity.CastAs(Of AdobePdfDocumentFileTypeSettings)()
            .HasUserPassword = Me.AdobePdfDocumentContainer_HasUserPasswordField.Checked
            ' An unticked checkbox stores an empty password even if text remains in the box, so
            ' hidden input is never saved.
            If .HasUserPassword Then
              .UserPassword = Me.AdobePdfDocumentContainer_UserPasswordField.Text
            Else
              .UserPassword = String.Empty
            End If

            .HasOwnerPassword = Me.AdobePdfDocumentContainer_HasOwnerPasswordField.Checked
            If .HasOwnerPassword Then
              .OwnerPassword = Me.AdobePdfDocumentContainer_OwnerPasswordField.Text
            Else
              .OwnerPassword = String.Empty
            End If
          End With
      End Select
    End Sub

    Private Sub UpdateUserInterface()
      ' The PDF container is hidden first so that only the PDF case turns it back on.
      Me.AdobePdfDocumentContainer.Visible = False

      Select Case Me.FileType        'Main switch
        Case Io.FileType.AdobePdfDocument
          Me.AdobePdfDocumentContainer.Visible = True
          Me.NoSettingsLabel.Visible = False

        Case Else
          Me.NoSettingsLabel.Visible = True
      End Select
    End Sub

  End Class
End Namespace
