' Lays out one property-grid row with a painted, localized title on the left and a field container
' on the right. CalculateLayout fixes the row's position and height, and ApplyLayout must run
' after it because it reads CalculatedHeight to size both parts. The title text is drawn by hand
' with GdiPlusRenderer and turns gray when the control is disabled. The Tooltip text is localized
' and attached to the title area.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Rendering.GdiPlus
Imports QuabeTor.Designer.Ui.Desktop

Namespace Ui
Friend Class InputFieldPropertyGridEditor
    Private m_Tooltip As String = String.Empty

    <System.ComponentModel.Browsable(True)> _
    Public Property Title() As String
        Get
            Return TitleCvs.Text
        End Get
        Set(ByVal value As String)
            ' Stores the localized text, so the getter returns that text and not the key that was
            ' passed in.
            TitleCvs.Text = RuntimeContext.Localize(value)
        End Set
    End Property
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    Public Property Tooltip() As String
        Get
            Return m_Tooltip
        End Get
        Set(ByVal value As String)
            ' The field is assigned before SetToolTip because the Tooltip getter reads it back.
            m_Tooltip = RuntimeContext.Localize(value)
            TitleTtp.SetToolTip(TitleCvs, Tooltip)
        End Set
    End Property

    Public Sub New()
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Returns the Y at which the next row starts: at pCurrentY 100 and a scaled height of 24 it
    ''' returns 124, but a row that is not effectively visible returns 100 so the next row takes its
    ''' place.
    ''' </summary>
    Friend Overrides Function CalculateLayout(ByVal pCurrentY As Integer, ByVal pWidth As Integer) As Integer
        CalculatedVisibility = Visible
        CalculatedWidth = pWidth
        CalculatedHeight = DpiContext.Scale(24.0!)
        CalculatedX = 0
        CalculatedY = pCurrentY

        If Me.CalculatedEffectiveVisibility = False Then
            Return pCurrentY
        End If

        Return pCurrentY + CalculatedHeight
    End Function
    Friend Overrides Sub ApplyLayout()
        Call MyBase.ApplyLayout()

        ' Hidden rows keep their old child bounds.
        If Me.CalculatedEffectiveVisibility = False Then
            Exit Sub
        End If

        With TitleCvs
            .Left = 0
            .Top = 0
            ' One scaled unit less than the row height leaves a gap line below each row.
            .Height = CalculatedHeight - DpiContext.Scale(1.0!)
            .Width = DpiContext.Scale(150.0!)
        End With

        With FieldContainerPnl
            ' The container starts one scaled unit after the fixed 150-unit title and fills the
            ' rest of the width.
            .Left = TitleCvs.Right + DpiContext.Scale(1.0!)
            .Top = 0
            .Width = Me.ClientRectangle.Width - .Left
            .Height = TitleCvs.Height
        End With
    End Sub


    Private Sub InputFieldPropertyGridEditor_EnabledChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.EnabledChanged

    End Sub

    Private Sub TitleCvs_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles TitleCvs.Paint
        Dim pForeColor As Color

        ' Set forecolor
        pForeColor = Color.Black

        If Me.Enabled = False Then
            pForeColor = Color.DarkGray
        End If

        ' Painting is skipped until a DpiContext exists, because the text rectangle is computed
        ' from scaled insets of 10 on the left and 3 on the right.
        If DpiContext Is Nothing Then
            Exit Sub
        End If

        ' Draw
        Call GdiPlusRenderer.RenderText(e.Graphics, New Rectangle(DpiContext.Scale(10.0!), 0, TitleCvs.ClientRectangle.Width - DpiContext.Scale(13.0!), TitleCvs.ClientRectangle.Height), GdiPlusText.Parse(TitleCvs.Text), New Font("Segoe UI", 9.0!, FontStyle.Regular), pForeColor, HorizontalContentAlignment.Left, VerticalContentAlignment.Middle, False)
    End Sub
End Class
End Namespace
