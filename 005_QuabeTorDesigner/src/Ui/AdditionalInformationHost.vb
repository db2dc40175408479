Imports HtmlAgilityPack
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Utilities

Namespace Ui
Friend Class AdditionalInformationHost
    Inherits BaseControl

    '****************************************************************************************************
    ''' <summary>
    ''' Raised when the host is collapsed
    ''' </summary>
    Friend Event Collapse()
    '****************************************************************************************************
    ''' <summary>
    ''' Raised when the host is expanded
    ''' </summary>
    Friend Event Expand()
    Private m_Collapsed As Boolean = False
    '****************************************************************************************************
    ''' <summary>
    ''' Gets or sets the flag telling wether the host is collapsed
    ''' </summary>
    Friend Property Collapsed As Boolean
        Get
            Return m_Collapsed
        End Get
        Set(Value As Boolean)
            ' Comparing through the property means Collapse or Expand is raised only on a real
            ' change, so setting the same value again raises nothing.
            If Collapsed <> Value Then
                m_Collapsed = Value
                If Value Then
                    RaiseEvent Collapse()
                Else
                    RaiseEvent Expand()
                End If
            End If
        End Set
    End Property
    '****************************************************************************************************
    ''' <summary>
    ''' Flag telling wether the notifications are revalidated
    ''' </summary>
    Private Property IsValidating As Boolean = False
    '****************************************************************************************************
    ''' <summary>
    ''' Lock object used to synchronize data
    ''' </summary>
    Private Property ValidationLock As New Threading.ReaderWriterLockSlim
    '****************************************************************************************************
    ''' <summary>
    ''' Initializes the control
    ''' </summary>
    Friend Sub Initialize()
        Me.TitleLbl.Text = RuntimeContext.Localize("[@Designer.Ui.AdditionalInformationHost.Title@]")
    End Sub
    '****************************************************************************************************
    ''' <summary>
    ''' Performs the layouting of the control
    ''' </summary>
    Friend Sub PerformLayouting()
        With Me.ContainerPnl
            .Top = Me.DpiContext.Scale(1)
            .Left = Me.DpiContext.Scale(1)
            ' The container is inset by Left on both sides; with an inset of 1 and a client width
            ' of 1146, the width is 1144.
            .Width = Me.ClientRectangle.Width - (2 * .Left)
            .Height = Me.ClientRectangle.Height - (2 * .Top)
        End With

        With Me.TitleLbl
            .Top = 0
            .Left = 0
            ' Left is 0, so the title spans the full container width.
            .Width = Me.ContainerPnl.Width - (2 * .Left)
            .Height = Me.DpiContext.Scale(25)
            .Font = FontManager.GetNormalUiFont(9.75!, FontStyle.Bold)
            .ForeColor = UiSupporter.ThemeAreaTextColor
            .BackColor = UiSupporter.ThemeAreaBackgroundColor
        End With

        With Me.ImagesIlt
            ' Clearing first keeps repeated layouting from adding the same key twice. The image is
            ' added after ImageSize is set so it is stored at the scaled size.
            .Images.Clear()
            .ImageSize = New Size(Me.DpiContext.Scale(16), Me.DpiContext.Scale(16))
            .Images.Add("Image.Notification.016", My.Resources.Image_Notification_016)
        End With

        With Me.ViewsTab
            .Left = 0
            .Top = Me.TitleLbl.Bottom
            .Width = Me.ClientRectangle.Width
            .Height = Me.ClientRectangle.Height - .Top
            .Font = Me.DpiContext.Scale(FontManager.GetNormalUiFont(9, FontStyle.Regular))
            .ItemSize = New Size(DpiContext.Scale(70), DpiContext.Scale(25))
            .ImageList = ImagesIlt
        End With
        ' The key must match the one added to ImagesIlt above. It is set again after the list is
        ' rebuilt.
        Me.ViewsTab_NotificationsTpg.ImageKey = "Image.Notification.016"
    End Sub
    '****************************************************************************************************
    ''' <summary>
    ''' Gets the height of the control when collapsed
    ''' </summary>
    Friend Function GetCollapsedHeight() As Integer
        ' The title's Scale(25) height plus the container's top and bottom inset (2) plus
        ' Scale(10); with no scaling this is 25 + 2 + 10 = 37.
        Return DpiContext.Scale(25) + 2 + DpiContext.Scale(10)
    End Function
    '****************************************************************************************************
    ''' <summary>
    ''' Starts performing validations
    ''' </summary>
    Friend Sub StartPerformingValidations()
        '   Here we need to reevaluate if the schema has some problems
        Me.ValidatorTmr.Enabled = True
    End Sub
    '****************************************************************************************************
    ''' <summary>
    ''' Stops performing validations
    ''' </summary>
    Friend Sub StopPerformingValidations()
        Me.ValidatorTmr.Enabled = False
    End Sub
    '****************************************************************************************************
    ''' <summary>
    ''' Performs the validation everything is ok then true will be returned
    ''' </summary>
    Friend Function PerformValidation() As Boolean
        ' Validate
        Dim ValidationResults As IEnumerable(Of ValidationMessage) = Nothing
        ' The write lock is held across validation and the viewer update. ReaderWriterLockSlim is
        ' non-recursive by default, so entering it again on a thread that already holds it throws.
        Me.ValidationLock.EnterWriteLock()

        ValidationResults = DataValidator.PerformValidation()
        Me.ViewsTab_NotificationsTpg_ValidationMessageVwr.Value = ValidationResults
        Me.ValidationLock.ExitWriteLock()

        ' Invoke validation
        Return ValidationResults.Count = 0
    End Function
    '****************************************************************************************************
    ''' <summary>
    ''' Fired when the user clicks on the title
    ''' </summary>
    Private Sub TitleLbl_Click(sender As Object, e As EventArgs) Handles TitleLbl.Click
        ' The Collapsed setter raises Collapse or Expand.
        Collapsed = Not Collapsed
    End Sub
    '****************************************************************************************************
    ''' <summary>
    ''' Fired when the validator tick
    ''' </summary>
    Private Sub ValidatorTmr_Tick(sender As Object, e As EventArgs) Handles ValidatorTmr.Tick
        ' A tick is skipped while a previous validation is still marked as running.
        If Not IsValidating Then
            Me.ValidationLock.EnterWriteLock()
            IsValidating = True
            Me.ViewsTab_NotificationsTpg_ValidationMessageVwr.Value = DataValidator.PerformValidation()
            IsValidating = False
            Me.ValidationLock.ExitWriteLock()
        End If
    End Sub
End Class
End Namespace
