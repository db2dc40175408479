' Hosts the designer's main window: a toolbar, a content explorer, a content editor and a
' collapsible validation/information panel, all arranged by splitters. Window bounds and panel
' sizes go through UiLayout. Defaults are set first, then overridden by saved settings, and
' written back on every unsuppressed PerformLayouting pass. Toolbar actions all follow one
' pattern. The explorer commits work in progress with SaveReport, local validation runs, and only
' then does the form talk to the server to persist, validate, check the license or preview.
' Closing is routed through one path that checks for unsaved changes and ends the process in
' Shutdown.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Ui
Imports QuabeTor.Designer.Io
Imports QuabeTor.Designer.Connectors
Imports System.Windows.Forms

Namespace Ui
  Friend Class MainForm

    ' Members
    Private Enum UiView As Byte
      ''' <summary>
      ''' Normal arrangement: splitters are enabled and panel sizes come from the saved layout
      ''' settings.
      ''' </summary>
      UiLayout
      ''' <summary>
      ''' Left and bottom panels are shrunk to 5 scaled pixels so the content editor gets nearly the
      ''' whole client area, and splitters are disabled.
      ''' </summary>
      ExpandedContentEditor
    End Enum

    ''' <summary>
    ''' Read by SetUiLayoutFromForm: panel sizes are only saved while this is UiLayout, so the
    ''' shrunken sizes of the expanded view never overwrite the user's saved ones.
    ''' </summary>
    Private Property CurrentView As UiView = UiView.UiLayout
    ''' <summary>
    ''' While True, PerformLayouting does nothing. No layouting pass can then save the layout while
    ''' saved bounds are only partly applied.
    ''' </summary>
    Private Property SuppressLayouting As Boolean = False
    ''' <summary>
    ''' Shared by the status strip and the drop-down items on every layout pass.
    ''' </summary>
    Private ReadOnly LayoutFont As New System.Drawing.Font("Segoe UI", 9.0F, System.Drawing.FontStyle.Regular)
    ''' <summary>
    ''' Holds the layout settings in unscaled units; values are converted with DpiContext.Scale on
    ''' read and Unscale on write.
    ''' </summary>
    Private ReadOnly Property UiLayout As New UiLayout

    ' Constructors/destructors
    Public Sub New()
      ' The order below matters: defaults are written first, so every key has a value even when
      ' nothing has been stored yet, and LoadFromRegistry then overrides whichever keys were
      ' saved.
      MyBase.New()

      ' Make sure that static properties are initialized.
      RuntimeContext.MainForm = Me

      ' This call is required by the designer.
      Me.InitializeComponent()
      ' On a working area 1920 pixels wide, the default width is 1728 pixels and the left edge 96,
      ' both before unscaling.
      Me.SetUiLayoutDefaults()
      Me.UiLayout.LoadFromRegistry()
      ' Applying the window state and bounds may change the form's size; layouting is suppressed
      ' so that no pass saves the bounds until both steps are done.
      Me.SuppressLayouting = True
      Me.ActivateUiLayoutFormLayout()
      Me.ActivateUiLayoutFormContentLayout()
      Me.SuppressLayouting = False
    End Sub

    ' Methods
    Friend Overrides Sub Initialize()
      ' The whole initialization runs under the data lock, so the report is not changed elsewhere
      ' while texts, components and toolbar visibility are derived from it.
      Using DataContext.CreateLock()

        ' Initialize UI texts and property settings.
        Me.Icon = UiSupporter.ThemeIcon
        Me.Text = UiSupporter.Theme.Settings("Theme.General.ProductName") + " Designer"
        Me.MinimumSize = New System.Drawing.Size(Me.DpiContext.Scale(1200.0F), Me.DpiContext.Scale(750.0F))
        Me.MainTsp_SaveItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.Save.Tooltip@]")
        Me.MainTsp_OkayItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.Okay.Tooltip@]")
        Me.MainTsp_CloseItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.Close.Tooltip@]")
        Me.MainTsp_CreateMicrosoftExcelPreviewItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.CreateMicrosoftExcelPreview.Tooltip@]")
        Me.MainTsp_CreateMicrosoftExcelWithMacrosPreviewItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.CreateMicrosoftExcelWithMacrosPreview.Tooltip@]")
        Me.MainTsp_CreateMicrosoftPowerPointPreviewItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.CreateMicrosoftPowerPointPreview.Tooltip@]")
        Me.MainTsp_CreateMicrosoftWordPreviewItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.CreateMicrosoftWordPreview.Tooltip@]")
        Me.MainTsp_CreateHtmlPreviewItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.CreateHtmlPreview.Tooltip@]")
        Me.MainTsp_CreateAdobePdfPreviewItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.CreateAdobePdfPreview.Tooltip@]")
        Me.MainTsp_CreateCsvPreviewItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.CreateCsvPreview.Tooltip@]")
        Me.MainTsp_CreateXmlPreviewItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.CreateXmlPreview.Tooltip@]")
        Me.MainTsp_CreateImagePreviewItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.CreateImagePreview.Tooltip@]")
        Me.MainTsp_CreateImagePreviewItm_CreatePngPreviewItm.Text = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.CreateImagePreview.Png.Title@]")
        Me.MainTsp_CreateImagePreviewItm_CreateBmpPreviewItm.Text = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.CreateImagePreview.Bmp.Title@]")
        Me.MainTsp_CreateImagePreviewItm_CreateJpegPreviewItm.Text = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.CreateImagePreview.Jpeg.Title@]")
        Me.MainTsp_RefreshItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.Refresh.Tooltip@]")
        Me.MainTsp_GlobalVariablesItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.GlobalVariables.Tooltip@]")
        Me.MainTsp_GlobalStylesItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.GlobalStyles.Tooltip@]")
        Me.MainTsp_GlobalModulesItm.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.GlobalModules.Tooltip@]")
        Me.MainTsp_ToggleContentEditorExpansionItm.Text = RuntimeContext.Localize("[@Designer.Ui.MainForm.MainTsp.ToggleContentEditorExpansion.Tooltip@]")

        ' Initialize the various components of the form.
        DataContext.Initialize()
        ' DataContext must be initialized before the explorer and editors, which are handed the
        ' editor host and presumably read report data during their own setup.
        Me.ContentCxp.Initialize(Me.ContentEditorHst)
        Me.ContentEditorHst.Initialize()
        Me.AdditionalInformationHst.Initialize()

        ' Finally, initialize the form itself.
        Me.SuppressLayouting = True
        ' Layouting is suppressed around the base initialization so no intermediate pass runs and
        ' saves the layout before the form is fully set up.
        MyBase.Initialize()
        Me.SuppressLayouting = False

        ' Customize the MainTsp based on the current report file format.
        Me.MainTsp_CreateMicrosoftExcelPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes.Contains(QuabeTor.Interop.FileType.MicrosoftExcelWorkbook)
        Me.MainTsp_CreateMicrosoftExcelWithMacrosPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes.Contains(QuabeTor.Interop.FileType.MicrosoftExcelMacroEnabledWorkbook)
        Me.MainTsp_CreateMicrosoftPowerPointPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes.Contains(QuabeTor.Interop.FileType.MicrosoftPowerPointPresentation)
        Me.MainTsp_CreateMicrosoftWordPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes.Contains(QuabeTor.Interop.FileType.MicrosoftWordDocument)
        Me.MainTsp_CreateHtmlPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes.Contains(QuabeTor.Interop.FileType.HtmlDocument)
        Me.MainTsp_CreateAdobePdfPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes.Contains(QuabeTor.Interop.FileType.AdobePdfDocument)
        Me.MainTsp_CreateCsvPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes.Contains(QuabeTor.Interop.FileType.CsvFile)
        Me.MainTsp_CreateXmlPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes.Contains(QuabeTor.Interop.FileType.XmlFile)
        ' The image drop-down and its three entries all start hidden. Each supported image type
        ' below then shows its entry plus the parent, so the parent appears if at least one image
        ' format is supported. For example, a report supporting only PNG shows the parent with
        ' just the PNG entry.
        Me.MainTsp_CreateImagePreviewItm.Visible = False
        Me.MainTsp_CreateImagePreviewItm_CreatePngPreviewItm.Visible = False
        Me.MainTsp_CreateImagePreviewItm_CreateBmpPreviewItm.Visible = False
        Me.MainTsp_CreateImagePreviewItm_CreateJpegPreviewItm.Visible = False

        If DataContext.Report.GetSupportedFileTypes.Contains(QuabeTor.Interop.FileType.PngImage) Then
          Me.MainTsp_CreateImagePreviewItm.Visible = True
          Me.MainTsp_CreateImagePreviewItm_CreatePngPreviewItm.Visible = True
        End If

        If DataContext.Report.GetSupportedFileTypes.Contains(QuabeTor.Interop.FileType.BmpImage) Then
          Me.MainTsp_CreateImagePreviewItm.Visible = True
          Me.MainTsp_CreateImagePreviewItm_CreateBmpPreviewItm.Visible = True
        End If

        If DataContext.Report.GetSupportedFileTypes.Contains(QuabeTor.Interop.FileType.JpegImage) Then
          Me.MainTsp_CreateImagePreviewItm.Visible = True
          Me.MainTsp_CreateImagePreviewItm_CreateJpegPreviewItm.Visible = True
        End If

        ' Customize the StatusStp.
        Me.Status_StpVersionLbl.Text = RuntimeContext.VersionCaption

        ' Finally, set the title, for the form as well as for the content explorer.
        Me.RefreshTitle()

        ' Start validating.
        Me.AdditionalInformationHst.StartPerformingValidations()

      End Using
    End Sub
    ''' <summary>
    ''' Order: validations are stopped first so they no longer run while the editor host shuts down.
    ''' Then the temporary directory is removed, and finally the process ends.
    ''' </summary>
    Friend Sub Shutdown()

      ' Do the shutdown process.
      Me.AdditionalInformationHst.StopPerformingValidations()
      Me.ContentEditorHst.Shutdown()

      ' Try to remove the temporary directory.
      Try
        ' Deletes the directory and everything in it; any exception is ignored so that a missing
        ' or locked directory never stops the exit below.
        System.IO.Directory.Delete(IoSupporter.GetTemporaryDirectoryPath, True)
      Catch ex As Exception
      End Try

      ' Exit the application.
      Environment.Exit(0)

    End Sub
    ''' <summary>
    ''' The caption combines the theme's product name with the current report's name, read under the
    ''' data lock.
    ''' </summary>
    Friend Sub RefreshTitle()
      Using DataContext.CreateLock()
        Me.Text = UiSupporter.Theme.Settings("Theme.General.ProductName") + " Designer: " + DataContext.Report.Name
      End Using
    End Sub

    ''' <summary>
    ''' Sizes and positions are given in unscaled units and passed through DpiContext.Scale. The
    ''' pass ends by saving the layout, so every splitter move or view switch that triggers it is
    ''' persisted.
    ''' </summary>
    Friend Overrides Sub PerformLayouting()
      If Not Me.SuppressLayouting Then

        ' Perform common layouting.
        MyBase.PerformLayouting()

        ' Customize the StatusStp.
        With Me.StatusStp
          .Height = Me.DpiContext.Scale(30.0F)
          .Font = Me.LayoutFont
        End With

        ' Set the heights of grid elements.
        Me.GridTopPnl.Height = Me.DpiContext.Scale(50.0F)

        ' Customize the TopPnl.
        With Me.MainTspContainerPnl
          ' The container is inset 10 units from the top panel's left and right. For example, a
          ' 1000-pixel-wide top panel with Scale(10) as 10 leaves a 980-pixel container.
          .Top = Me.DpiContext.Scale(10.0F)
          .Left = Me.DpiContext.Scale(10.0F)
          .Width = Me.GridTopPnl.Width - 2 * .Left
          .Height = Me.DpiContext.Scale(32.0F)
        End With

        ' Customize the MainTspBackgroundPnl.
        With Me.MainTspBackgroundPnl
          ' The background panel sits one unit inside the container on every side: a 980 by 32
          ' container gives a 978 by 30 background.
          .Top = Me.DpiContext.Scale(1.0F)
          .Left = Me.DpiContext.Scale(1.0F)
          .Width = Me.MainTspContainerPnl.Width - 2 * .Left
          .Height = Me.MainTspContainerPnl.Height - 2 * .Top
        End With

        ' Customize the MainTsp.
        With Me.MainTsp
          .Top = Me.DpiContext.Scale(3.0F) ' This has to be 3, otherwise the ToolStripButtons don't show up correctly. It seems to be related to the Form.Font property being set to 9.0F.
          ' The strip is shifted 32 units left while its left padding is 35 units, so its first
          ' item starts 35 - 32 = 3 units inside the background panel. The width is doubled so the
          ' strip never ends before the panel's right edge.
          .Left = Me.DpiContext.Scale(-32.0F)
          .Width = Me.MainTspBackgroundPnl.Width * 2
          .Height = Me.DpiContext.Scale(25.0F)
          .Padding = New System.Windows.Forms.Padding(Me.DpiContext.Scale(35.0F), 0, Me.DpiContext.Scale(5.0F), 0)
          .ImageScalingSize = New System.Drawing.Size(Me.DpiContext.Scale(16.0F), Me.DpiContext.Scale(16.0F))
          ' Every item's ImageScaling is set to None and then to SizeToFit. The second assignment
          ' is therefore an actual change of value, not a repeat of the current one, so the new
          ' ImageScalingSize is picked up.
          For Each lItem In Me.MainTsp.Items
            If TypeOf lItem Is ToolStripButton Then
              With DirectCast(lItem, ToolStripButton)
                .ImageScaling = ToolStripItemImageScaling.None
                .ImageScaling = ToolStripItemImageScaling.SizeToFit
              End With
            End If
            If TypeOf lItem Is ToolStripDropDownButton Then
              With DirectCast(lItem, ToolStripDropDownButton)
                .ImageScaling = ToolStripItemImageScaling.None
                .ImageScaling = ToolStripItemImageScaling.SizeToFit
                ' Drop-down entries also get the shared layout font so their text matches the
                ' status strip after each pass.
                For Each lDropDownItem In .DropDownItems
                  lDropDownItem.Font = Me.LayoutFont
                  lDropDownItem.ImageScaling = ToolStripItemImageScaling.None
                  lDropDownItem.ImageScaling = ToolStripItemImageScaling.SizeToFit
                Next
              End With
            End If
          Next
        End With

        ' Customize the GridLeftPnl.
        With Me.GridLeftPnl
          .Padding = New System.Windows.Forms.Padding(Me.DpiContext.Scale(10.0F), 0, 0, Me.DpiContext.Scale(10.0F))
        End With

        ' Customize the ContentCxp control.
        Me.ContentCxp.PerformLayouting()

        ' Customize the GridRightPnl.
        With Me.GridRightPnl
          .Padding = New System.Windows.Forms.Padding(0, 0, Me.DpiContext.Scale(10.0F), 0)
        End With

        ' Customize the GridBottomPnl.
        With Me.GridBottomPnl
          .Padding = New System.Windows.Forms.Padding(0, 0, Me.DpiContext.Scale(10.0F), Me.DpiContext.Scale(10.0F))
        End With

        ' Customize the HorizontalSpt.
        Me.HorizontalSpt.MinSize = Me.AdditionalInformationHst.GetCollapsedHeight * 5

        ' Customize the ContentEditorHst control.
        Me.ContentEditorHst.PerformLayouting()

        ' Customize the AdditionalInformationHst control.
        Me.AdditionalInformationHst.PerformLayouting()

        ' Ensure that the Splitter controls don't show up.
        With Me.VerticalSpt
          .Width = Me.DpiContext.Scale(5.0F)
        End With
        With Me.HorizontalSpt
          .Height = Me.DpiContext.Scale(5.0F)
        End With

        ' Updated client bounds.
        Me.UpdateAndSaveLayout()

      End If
    End Sub
    ''' <summary>
    ''' CurrentView is set before the panels change so that the next save through
    ''' SetUiLayoutFromForm already knows whether panel sizes may be stored.
    ''' </summary>
    Private Sub ActivateView(ByVal pView As UiView)
      Me.CurrentView = pView
      Select Case pView
        Case UiView.UiLayout
          Me.ActivateUiLayoutFormLayout()
          Me.ActivateUiLayoutFormContentLayout()

        Case UiView.ExpandedContentEditor
          ' In the expanded view the splitters are disabled, and the shrunken panels are not
          ' recorded. Switching back restores the sizes from the saved settings.
          Me.VerticalSpt.Enabled = False
          Me.HorizontalSpt.Enabled = False
          Me.GridLeftPnl.Width = Me.DpiContext.Scale(5.0F)
          Me.GridBottomPnl.Height = Me.DpiContext.Scale(5.0F)

      End Select
    End Sub
    ''' <summary>
    ''' SetUiLayoutDefaults fills all of these keys before any call here, so the 0 fallbacks only
    ''' apply if a key has no value at all.
    ''' </summary>
    Private Sub ActivateUiLayoutFormLayout()
      If Me.UiLayout.GetSetting(Of FormWindowState)("MainForm.WindowState", FormWindowState.Normal) = Windows.Forms.FormWindowState.Normal Then
        ' For a normal window, the state is switched first so the bounds assigned next apply to
        ' the visible, non-maximized window.
        If Me.WindowState <> FormWindowState.Normal Then
          Me.WindowState = FormWindowState.Normal
        End If
        Me.Top = Me.DpiContext.Scale(Me.UiLayout.GetSetting(Of Integer)("MainForm.Top", 0))
        Me.Left = Me.DpiContext.Scale(Me.UiLayout.GetSetting(Of Integer)("MainForm.Left", 0))
        Me.Width = Me.DpiContext.Scale(Me.UiLayout.GetSetting(Of Integer)("MainForm.Width", 0))
        Me.Height = Me.DpiContext.Scale(Me.UiLayout.GetSetting(Of Integer)("MainForm.Height", 0))
      Else
        ' For a maximized window, the bounds are assigned before maximizing, so they become the
        ' size and position the window returns to when restored.
        Me.Top = Me.DpiContext.Scale(Me.UiLayout.GetSetting(Of Integer)("MainForm.Top", 0))
        Me.Left = Me.DpiContext.Scale(Me.UiLayout.GetSetting(Of Integer)("MainForm.Left", 0))
        Me.Width = Me.DpiContext.Scale(Me.UiLayout.GetSetting(Of Integer)("MainForm.Width", 0))
        Me.Height = Me.DpiContext.Scale(Me.UiLayout.GetSetting(Of Integer)("MainForm.Height", 0))
        If Me.WindowState <> FormWindowState.Maximized Then
          Me.WindowState = FormWindowState.Maximized
        End If
      End If
    End Sub
    ''' <summary>
    ''' The bottom panel's Tag always keeps the expanded height in scaled pixels, even while the
    ''' information host is collapsed. That lets SetUiLayoutFromForm save the expanded height rather
    ''' than the collapsed one.
    ''' </summary>
    Private Sub ActivateUiLayoutFormContentLayout()
      Me.VerticalSpt.Enabled = True
      Me.HorizontalSpt.Enabled = True
      Me.GridLeftPnl.Width = Me.DpiContext.Scale(Me.UiLayout.GetSetting(Of Integer)("MainForm.GridLeftWidth", 0))
      If Not Me.UiLayout.GetSetting(Of Boolean)("MainForm.AdditionalInformationCollapsed", False) Then
        Me.GridBottomPnl.Height = Me.DpiContext.Scale(Me.UiLayout.GetSetting(Of Integer)("MainForm.GridBottomHeight", 0))
      Else
        ' When collapsed, the panel takes the host's collapsed height, while Tag below still keeps
        ' the saved expanded height.
        Me.GridBottomPnl.Height = Me.AdditionalInformationHst.GetCollapsedHeight
      End If
      Me.GridBottomPnl.Tag = Me.DpiContext.Scale(Me.UiLayout.GetSetting(Of Integer)("MainForm.GridBottomHeight", 0))
      Me.AdditionalInformationHst.Collapsed = Me.UiLayout.GetSetting(Of Boolean)("MainForm.AdditionalInformationCollapsed", False)
    End Sub
    ''' <summary>
    ''' Settings are first copied from the form and then written out, so what is stored always
    ''' reflects the current window.
    ''' </summary>
    Private Sub UpdateAndSaveLayout()
      Me.SetUiLayoutFromForm()
      Me.UiLayout.SaveToRegistry()
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order, and any failure returns before later steps: commit the
    ''' explorer's edits, validate locally, validate on the server, check the server license, and
    ''' only then open the preview dialog.
    ''' </summary>
    Friend Sub CreatePreview(ByVal pFileType As QuabeTor.Interop.FileType, ByVal pApplySingleTemplateName As Boolean, ByVal pSingleTemplateName As String)

      ' Save the report.
      Using New UiProcessingStatusContext()
        ' If the explorer cannot save its work in progress, nothing else happens and no message is
        ' shown here.
        If Not Me.ContentCxp.SaveReport Then
          Return
        End If
      End Using

      ' Perform validation.
      If Not Me.AdditionalInformationHst.PerformValidation Then
        MessageBox.Show(RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.PreviewValidationFailed.Text@]"), RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.PreviewValidationFailed.Title@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return
      End If

      ' Validate it on the server.
      Try
        ' The report is sent to the server under the data lock so it cannot change during
        ' validation. A ServerNotificationException is shown to the user and ends the preview
        ' attempt.
        Using DataContext.CreateLock()
          RuntimeContext.ServerConnector.ValidateReport(DataContext.Report)
        End Using
      Catch ex As ServerNotificationException
        NotificationForm.Show(ex.Notification)
        Return
      End Try

      ' Check the license.
      Try
        If Not RuntimeContext.ServerConnector.HasValidLicense Then
          MessageBox.Show(RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.ServerHasNoValidLicense.Text@]"), RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.ServerHasNoValidLicense.Title@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
          Return
        End If
      Catch ex As ServerNotificationException
        NotificationForm.Show(ex.Notification)
        Return
      End Try

      ' If we're ready to open the ReportPreviewForm: Do it :-)
      Dim lForm As New ReportPreviewForm
      ' The toolbar handlers in this form always pass False and an empty name, so only the file
      ' type varies between them.
      lForm.ShowDialog(pFileType, pApplySingleTemplateName, pSingleTemplateName)

    End Sub

    ''' <summary>
    ''' Defaults are expressed as fractions of the working area of the screen showing the form: 90%
    ''' of its width and height in size, offset 5% from its left and top. They are unscaled so they
    ''' are stored in the same units as saved values.
    ''' </summary>
    Private Sub SetUiLayoutDefaults()
      Dim lScreen As Screen = Screen.FromControl(Me)
      Me.UiLayout.SetSetting("MainForm.WindowState", FormWindowState.Normal)
      Me.UiLayout.SetSetting("MainForm.Width", Convert.ToInt32(Me.DpiContext.Unscale(lScreen.WorkingArea.Width * 0.9D)))
      Me.UiLayout.SetSetting("MainForm.Height", Convert.ToInt32(Me.DpiContext.Unscale(lScreen.WorkingArea.Height * 0.9D)))
      Me.UiLayout.SetSetting("MainForm.Left", Convert.ToInt32(Me.DpiContext.Unscale(lScreen.WorkingArea.Width * 0.05D)))
      Me.UiLayout.SetSetting("MainForm.Top", Convert.ToInt32(Me.DpiContext.Unscale(lScreen.WorkingArea.Height * 0.05D)))
      ' Panel defaults are already in unscaled units and are scaled when applied.
      Me.UiLayout.SetSetting("MainForm.GridLeftWidth", 470)
      Me.UiLayout.SetSetting("MainForm.GridBottomHeight", 250)
      Me.UiLayout.SetSetting("MainForm.AdditionalInformationCollapsed", False)
    End Sub
    ''' <summary>
    ''' A minimized window keeps its last saved settings, so restoring from minimized does not bring
    ''' back a tiny or off-screen layout.
    ''' </summary>
    Private Sub SetUiLayoutFromForm()

      ' Determine and save the Form's appearance.
      If Me.WindowState <> FormWindowState.Minimized Then

        ' Only save the form's positional and Splitter control information when the form is not in minimized state.
        Me.UiLayout.SetSetting("MainForm.WindowState", Me.WindowState)
        Me.UiLayout.SetSetting("MainForm.Width", Convert.ToInt32(Me.DpiContext.Unscale(Me.Width)))
        Me.UiLayout.SetSetting("MainForm.Height", Convert.ToInt32(Me.DpiContext.Unscale(Me.Height)))
        Me.UiLayout.SetSetting("MainForm.Left", Convert.ToInt32(Me.DpiContext.Unscale(Me.Left)))
        Me.UiLayout.SetSetting("MainForm.Top", Convert.ToInt32(Me.DpiContext.Unscale(Me.Top)))

        Select Case Me.CurrentView
          Case UiView.UiLayout
            Me.UiLayout.SetSetting("MainForm.GridLeftWidth", Convert.ToInt32(Me.DpiContext.Unscale(Me.GridLeftPnl.Width)))
            ' The bottom height comes from the panel's Tag rather than its Height, so a collapsed
            ' information panel still saves its expanded height.
            Me.UiLayout.SetSetting("MainForm.GridBottomHeight", Convert.ToInt32(Me.DpiContext.Unscale(CSng(Me.GridBottomPnl.Tag))))
            Me.UiLayout.SetSetting("MainForm.AdditionalInformationCollapsed", Me.AdditionalInformationHst.Collapsed)
        End Select

      End If

    End Sub

    ' Management of Form.
#Region "Form.Load"
    ''' <summary>
    ''' The defaults, saved settings and view activation from the constructor are repeated here with
    ''' layouting suppressed. One full layouting pass then runs, which also saves the resulting
    ''' layout.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
      Me.SetUiLayoutDefaults()
      Me.UiLayout.LoadFromRegistry()
      Me.SuppressLayouting = True
      Me.ActivateView(UiView.UiLayout)
      Me.SuppressLayouting = False
      Me.PerformLayouting()
    End Sub
#End Region
#Region "Form.FormClosing"
    ''' <summary>
    ''' Only a close by the user is intercepted. The layout is saved, the close is cancelled, and
    ''' the Close button's path decides; if it does not shut down, the window stays open.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
      If e.CloseReason = CloseReason.UserClosing Then
        Me.UpdateAndSaveLayout()
        e.Cancel = True
        Me.MainTsp_CloseItm_Click(Nothing, Nothing)
      End If
    End Sub
#End Region

    ' Management of Form Controls.
#Region "GridTopPnl events."
    Private Sub GridTopPnl_MouseEnter(sender As Object, e As EventArgs) Handles GridTopPnl.MouseEnter
      ' Moves keyboard focus to the form itself whenever the pointer enters the toolbar area.
      Me.Focus()
    End Sub
#End Region
#Region "VerticalSpt events."
    Private Sub VerticalSpt_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles VerticalSpt.SplitterMoved
      ' Relayout after a drag; the pass also saves the new left panel width.
      Me.PerformLayouting()
    End Sub
#End Region
#Region "HorizontalSpt events."
    Private Sub HorizontalSpt_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles HorizontalSpt.SplitterMoved
      ' The new height is recorded in Tag before layouting, because the save at the end of
      ' PerformLayouting reads the bottom height from Tag.
      Me.GridBottomPnl.Tag = Me.GridBottomPnl.Height
      Me.PerformLayouting()
    End Sub
#End Region
#Region "Active form events."
#Region "MainTsp Save, Okay and Cancel events."
    ''' <summary>
    ''' Same commit and local validation as the other save paths. After the server persists the
    ''' report, a clone is kept as the baseline the Close button compares against for unsaved
    ''' changes.
    ''' </summary>
    Private Sub MainTsp_SaveItm_Click(sender As Object, e As EventArgs) Handles MainTsp_SaveItm.Click

      ' Save the report.
      Using New UiProcessingStatusContext()
        If Not Me.ContentCxp.SaveReport Then
          Return
        End If
      End Using

      ' Perform validation.
      If Not Me.AdditionalInformationHst.PerformValidation Then
        MessageBox.Show(RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.SaveValidation.Text@]"), RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.SaveValidation.Title@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return
      End If

      ' Persist it.
      Try
        Using New UiProcessingStatusContext()
          Using DataContext.CreateLock()
            ' If the server rejects the report with a ServerNotificationException, the baseline
            ' clone is not updated, so a later close still warns about unsaved changes.
            RuntimeContext.ServerConnector.Persist(DataContext.Report)
            RuntimeContext.PreviouslySavedReport = DataContext.Report.GetClone
          End Using
        End Using
      Catch ex As ServerNotificationException
        NotificationForm.Show(ex.Notification)
      End Try

    End Sub
    ''' <summary>
    ''' Like Save, but the application shuts down right after a successful persist. No baseline
    ''' clone is kept, since the process ends.
    ''' </summary>
    Private Sub TopPnl_MainTsp_OkayItm_Click(sender As Object, e As EventArgs) Handles MainTsp_OkayItm.Click

      ' Save the report.
      Using New UiProcessingStatusContext()
        If Not Me.ContentCxp.SaveReport Then
          Return
        End If
      End Using

      ' Perform validation.
      If Not Me.AdditionalInformationHst.PerformValidation Then
        MessageBox.Show(RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.SaveValidation.Text@]"), RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.SaveValidation.Title@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return
      End If

      ' Persist it.
      Try
        Using New UiProcessingStatusContext()
          Using DataContext.CreateLock()
            RuntimeContext.ServerConnector.Persist(DataContext.Report)
          End Using
          ' Shutdown runs only if Persist returned without an exception; on a server notification
          ' the window stays open.
          Me.Shutdown()
        End Using
      Catch ex As ServerNotificationException
        NotificationForm.Show(ex.Notification)
      End Try

    End Sub
    ''' <summary>
    ''' The explorer's edits are committed first so the comparison below sees them. If saving them
    ''' fails, the close is abandoned.
    ''' </summary>
    Private Sub MainTsp_CloseItm_Click(sender As Object, e As EventArgs) Handles MainTsp_CloseItm.Click
      Using DataContext.CreateLock()

        ' Save the report.
        Using New UiProcessingStatusContext()
          If Not Me.ContentCxp.SaveReport Then
            Return
          End If
        End Using

        ' Check if the in-memory representation of the report equals the previously saved version. If not, we need to warn the user 
        ' that there are unsaved changes.
        If RuntimeContext.PreviouslySavedReport IsNot Nothing AndAlso Not DataContext.Report.IsEqualTo(RuntimeContext.PreviouslySavedReport) Then
          ' Shown only when a baseline exists and differs from the current report; with no
          ' baseline the application closes without asking. Any answer other than Yes keeps the
          ' window open.
          If MessageBox.Show(RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.UnsavedChanges.Text@]"), RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.UnsavedChanges.Title@]"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> Windows.Forms.DialogResult.Yes Then
            Return
          End If
        End If

      End Using

      ' Do the shutdown process.
      Me.Shutdown()

    End Sub
#End Region
#Region "MainTsp preview creation events."
#Region "Document formats"
    ''' <summary>
    ''' Each preview button passes its own file type to CreatePreview; which buttons are visible was
    ''' decided in Initialize.
    ''' </summary>
    Private Sub MainTsp_CreateMicrosoftExcelPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTsp_CreateMicrosoftExcelPreviewItm.Click
      Me.CreatePreview(QuabeTor.Interop.FileType.MicrosoftExcelWorkbook, False, String.Empty)
    End Sub
    Private Sub MainTsp_CreateMicrosoftExcelWithMacrosPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTsp_CreateMicrosoftExcelWithMacrosPreviewItm.Click
      Me.CreatePreview(QuabeTor.Interop.FileType.MicrosoftExcelMacroEnabledWorkbook, False, String.Empty)
    End Sub
    Private Sub MainTsp_CreateMicrosoftPowerPointPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTsp_CreateMicrosoftPowerPointPreviewItm.Click
      Me.CreatePreview(QuabeTor.Interop.FileType.MicrosoftPowerPointPresentation, False, String.Empty)
    End Sub
    Private Sub MainTsp_CreateMicrosoftWordPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTsp_CreateMicrosoftWordPreviewItm.Click
      Me.CreatePreview(QuabeTor.Interop.FileType.MicrosoftWordDocument, False, String.Empty)
    End Sub
    Private Sub MainTsp_CreateHtmlPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTsp_CreateHtmlPreviewItm.Click
      Me.CreatePreview(QuabeTor.Interop.FileType.HtmlDocument, False, String.Empty)
    End Sub
    Private Sub MainTsp_CreateAdobePdfPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTsp_CreateAdobePdfPreviewItm.Click
      Me.CreatePreview(QuabeTor.Interop.FileType.AdobePdfDocument, False, String.Empty)
    End Sub
    Private Sub MainTsp_CreateCsvPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTsp_CreateCsvPreviewItm.Click
      Me.CreatePreview(QuabeTor.Interop.FileType.CsvFile, False, String.Empty)
    End Sub
    Private Sub MainTsp_CreateXmlPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTsp_CreateXmlPreviewItm.Click
      Me.CreatePreview(QuabeTor.Interop.FileType.XmlFile, False, String.Empty)
    End Sub
#End Region
#Region "Image formats"
    ''' <summary>
    ''' The image entries live in the image drop-down and follow the same pattern as the document
    ''' formats.
    ''' </summary>
    Private Sub MainTsp_CreateImagePreviewItm_CreatePngPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTsp_CreateImagePreviewItm_CreatePngPreviewItm.Click
      Me.CreatePreview(QuabeTor.Interop.FileType.PngImage, False, String.Empty)
    End Sub
    Private Sub MainTsp_CreateImagePreviewItm_CreateBmpPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTsp_CreateImagePreviewItm_CreateBmpPreviewItm.Click
      Me.CreatePreview(QuabeTor.Interop.FileType.BmpImage, False, String.Empty)
    End Sub
    Private Sub MainTsp_CreateImagePreviewItm_CreateJpegPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTsp_CreateImagePreviewItm_CreateJpegPreviewItm.Click
      Me.CreatePreview(QuabeTor.Interop.FileType.JpegImage, False, String.Empty)
    End Sub
#End Region
#End Region
#Region "MainTsp refresh events."
    ''' <summary>
    ''' Supporting data is reloaded before the explorer's work in progress is saved. If the save
    ''' fails, the explorer keeps its current data and ReloadData is skipped.
    ''' </summary>
    Private Sub MainTsp_RefreshItm_Click(sender As Object, e As EventArgs) Handles MainTsp_RefreshItm.Click

      ' Whenever this button is hit, we'll need to save any unsaved (work-in-progress) changes.
      Using New UiProcessingStatusContext()
        Using DataContext.CreateLock()
          DataContext.ReloadSupportingData()
          If Not Me.ContentCxp.SaveReport Then
            Return
          End If
          Me.ContentCxp.ReloadData()
        End Using
      End Using

    End Sub
#End Region
#Region "MainTsp variables, styles and modules manager events."
    Private Sub MainTsp_GlobalVariablesItm_Click(sender As Object, e As EventArgs) Handles MainTsp_GlobalVariablesItm.Click
      ' Each global manager opens as a modal dialog; the main form is blocked until it closes.
      Call New ManageGlobalVariablesForm().ShowDialog
    End Sub
    Private Sub MainTsp_GlobalStylesItm_Click(sender As Object, e As EventArgs) Handles MainTsp_GlobalStylesItm.Click
      Call New ManageGlobalStylesForm().ShowDialog
    End Sub
    Private Sub MainTsp_GlobalModulesItm_Click(sender As Object, e As EventArgs) Handles MainTsp_GlobalModulesItm.Click
      Call New ManageGlobalModulesForm().ShowDialog
    End Sub
#End Region
#Region "MainTsp Expand content editor event"
    ''' <summary>
    ''' The item's Checked state after the click chooses the view: checked means expanded, unchecked
    ''' means the normal layout. A layouting pass then applies and saves it.
    ''' </summary>
    Private Sub MainTsp_ToggleContentEditorExpansionItm_Click(sender As Object, e As EventArgs) Handles MainTsp_ToggleContentEditorExpansionItm.Click
      If Not Me.MainTsp_ToggleContentEditorExpansionItm.Checked Then
        Me.ActivateView(UiView.UiLayout)
      Else
        Me.ActivateView(UiView.ExpandedContentEditor)
      End If
      Me.PerformLayouting()
    End Sub
#End Region
#Region "AdditionalInformationHst events."
    Private Sub AdditionalInformationHst_Collapse() Handles AdditionalInformationHst.Collapse
      ' Tag is left alone, so the expanded height survives the collapse. The splitter is disabled
      ' after layouting so the collapsed panel cannot be dragged open.
      Me.GridBottomPnl.Height = Me.AdditionalInformationHst.GetCollapsedHeight
      Me.PerformLayouting()
      Me.HorizontalSpt.Enabled = False
    End Sub
    Private Sub AdditionalInformationHst_Expand() Handles AdditionalInformationHst.Expand
      ' The expanded height is read from the saved settings rather than from Tag. The two agree
      ' because every splitter move writes Tag, and the layouting pass that follows saves it.
      Me.GridBottomPnl.Height = Me.DpiContext.Scale(Me.UiLayout.GetSetting(Of Integer)("MainForm.GridBottomHeight", 0))
      Me.PerformLayouting()
      Me.HorizontalSpt.Enabled = True
    End Sub
#End Region
#End Region

  End Class
End Namespace
