' Implements an integer spin field: a text box holding the number, with up and down labels beside
' it that step the value by one. Every write through Value is clamped to the
' MinimumValue..MaximumValue range, and changing either bound pulls an out-of-range value back
' inside. When the text box gains focus the current value is cached. On losing focus, unparsable
' text is replaced by that cached value, and a valid number is passed through the clamping setter.
' PerformLayouting positions the children from the current client size using DpiContext scaling.
Namespace Ui
Partial Friend Class NumberField

#Region " Construstor "
    Public Sub New()
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        Me.InitializeComponent()

    End Sub
#End Region

#Region " Properties "
    ''' <summary>
    ''' Gets or sets the value
    ''' </summary>
    ''' 
    ''' <value>Value of the number field</value>
    ''' <returns>Value of the number field</returns>
    ''' 
    Public Property Value() As Integer
        Get
            ' If the text is not a whole number, the cached value is returned.
            Dim parsed As Integer
            ' Typed text is returned as parsed, without clamping, so while editing the value can
            ' lie outside the range until focus leaves.
            If Int32.TryParse(Me.ValueFld.Text, parsed) Then
                Return parsed
            End If
            Return Me.CachedValue
        End Get
        Set(value As Integer)
            ' The maximum is checked first, so with MinimumValue 0 and MaximumValue 100, writing
            ' 250 shows "100" and writing -5 shows "0".
            If value > Me.MaximumValue Then
                Me.ValueFld.Text = Me.MaximumValue.ToString()
            ElseIf value < Me.MinimumValue Then
                Me.ValueFld.Text = Me.MinimumValue.ToString()
            Else
                ' Set value
                Me.ValueFld.Text = value.ToString()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Filled on GotFocus and used as the fallback both by the Value getter and by LostFocus when
    ''' the text is not a whole number.
    ''' </summary>
    Private Property CachedValue As Integer = 0

#Region " Value increase/decrease range "
    ''' <summary>
    ''' Gets or sets the minimum value
    ''' </summary>
    ''' 
    ''' <value>Minimum value of the number field</value>
    ''' <returns>Minimum value of the number field</returns>
    ''' 
    Friend Property MinimumValue As Integer
        Get
            Return Me.m_MinimumValue
        End Get
        Set(value As Integer)
            Me.m_MinimumValue = value
            ' Raising the minimum re-clamps at once: with value 3, setting MinimumValue to 10
            ' writes 10 into the field.
            If Me.Value < Me.MinimumValue Then
                Me.Value = Me.MinimumValue
            End If
        End Set
    End Property
    Private m_MinimumValue As Integer = 0


    ''' <summary>
    ''' Gets or sets the maximum value
    ''' </summary>
    ''' 
    ''' <value>Maximum value of the number field</value>
    ''' <returns>Maximum value of the number field</returns>
    ''' 
    Friend Property MaximumValue As Integer
        Get
            Return Me.m_MaximumValue
        End Get
        Set(value As Integer)
            Me.m_MaximumValue = value
            ' Lowering the maximum re-clamps at once: with value 95, setting MaximumValue to 90
            ' writes 90 into the field.
            If Me.Value > Me.MaximumValue Then
                Me.Value = Me.MaximumValue
            End If
        End Set
    End Property
    Private m_MaximumValue As Integer = 100

#End Region
#End Region

#Region " Layout "
    Friend Sub PerformLayouting()
        ' background
        With Me.BackgroundPnl
            ' The scaled one-pixel inset on each side leaves a frame of the control visible around
            ' the panel.
            .Left = Me.DpiContext.Scale(1)
            .Top = Me.DpiContext.Scale(1)
            .Width = Me.ClientRectangle.Width - (2 * .Left)
            .Height = Me.ClientRectangle.Height - (2 * .Top)
        End With

        ' Increase button
        With Me.IncreaseLbl
            .Image = Me.DpiContext.Scale(My.Resources.Image_ArrowUp_CCC)
            .Width = Me.DpiContext.Scale(16)
            ' Three pixels are reserved for the gaps above, between and below the two buttons: a
            ' panel height of 29 gives buttons of 13, the up button spanning 1–14 and the down
            ' button 15–28.
            .Height = Convert.ToInt32((Me.BackgroundPnl.Height - 3) / 2D)
            .Left = Me.BackgroundPnl.Width - .Width - 1
            .Top = 1
        End With

        ' Decrease button
        With Me.DecreaseLbl
            .Image = Me.DpiContext.Scale(My.Resources.Image_ArrowDown_CCC)
            .Width = Me.DpiContext.Scale(16)
            .Height = Me.IncreaseLbl.Height
            .Left = Me.IncreaseLbl.Left
            .Top = Me.IncreaseLbl.Bottom + 1
        End With

        ' Value
        With Me.ValueFld
            .Font = Me.DpiContext.Scale(New Font("Segoe UI", 10, FontStyle.Regular))
            .Left = Me.DpiContext.Scale(5)
            ' Centres the text box vertically in the panel using its current height.
            .Top = Convert.ToInt32(Me.BackgroundPnl.Height / 2D - .Height / 2D)
            ' Keeps the gap to the right of the text box equal to its left margin, so it never
            ' runs under the buttons.
            .Width = Me.IncreaseLbl.Left - (2 * .Left)
        End With
    End Sub
#End Region

#Region " Value In-/Decrease "
    Private Sub IncreaseLbl_MouseEnter(sender As Object, e As EventArgs) Handles IncreaseLbl.MouseEnter
        Me.IncreaseLbl.BackColor = (New ProfessionalColorTable).ButtonCheckedHighlight
    End Sub

    Private Sub IncreaseLbl_MouseLeave(sender As Object, e As EventArgs) Handles IncreaseLbl.MouseLeave
        Me.IncreaseLbl.BackColor = Color.FromKnownColor(KnownColor.Control)
    End Sub

    Private Sub IncreaseLbl_Click(sender As Object, e As EventArgs) Handles IncreaseLbl.Click
        ' At the maximum, the stepped value is clamped by the setter, so the display does not
        ' change.
        Me.Value += 1
    End Sub

    Private Sub IncreaseLbl_DoubleClick(sender As Object, e As EventArgs) Handles IncreaseLbl.DoubleClick
        ' Also handling DoubleClick makes a quick second press step again instead of being lost as
        ' a double-click.
        Me.Value += 1
    End Sub

    Private Sub DecreaseLbl_MouseEnter(sender As Object, e As EventArgs) Handles DecreaseLbl.MouseEnter
        Me.DecreaseLbl.BackColor = (New ProfessionalColorTable).ButtonCheckedHighlight
    End Sub

    Private Sub DecreaseLbl_MouseLeave(sender As Object, e As EventArgs) Handles DecreaseLbl.MouseLeave
        Me.DecreaseLbl.BackColor = Color.FromKnownColor(KnownColor.Control)
    End Sub

    Private Sub DecreaseLbl_Click(sender As Object, e As EventArgs) Handles DecreaseLbl.Click
        Me.Value -= 1
    End Sub

    Private Sub DecreaseLbl_DoubleClick(sender As Object, e As EventArgs) Handles DecreaseLbl.DoubleClick
        Me.Value -= 1
    End Sub
#End Region

    Private Sub ValueFld_GotFocus(sender As Object, e As EventArgs) Handles ValueFld.GotFocus
        ' Cache value
        Me.CachedValue = Me.Value
    End Sub

    Private Sub ValueFld_LostFocus(sender As Object, e As EventArgs) Handles ValueFld.LostFocus
        ' If parsing fails, the text is restored from CachedValue and the parsed variable is
        ' ignored.
        Dim Value As Integer = Int32.MinValue
        If Not Int32.TryParse(Me.ValueFld.Text, Value) Then
            ' Reset value
            Me.ValueFld.Text = Me.CachedValue.ToString()
            Exit Sub
        End If

        ' Routing through the setter clamps typed numbers, so "250" with a maximum of 100 becomes
        ' "100".
        Me.Value = Value
    End Sub
End Class
End Namespace
