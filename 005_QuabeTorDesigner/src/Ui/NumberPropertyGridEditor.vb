' Edits a whole number in a property grid, held as text in ValueFld, with up and down arrow labels
' beside it. The Value property is the one gate that clamps to MinimumNumber..MaximumNumber and
' raises ValueCommitted; the arrows, the bound setters and leaving the field all write through it.
' Focus handling caches the value on entry so that text which cannot be parsed is rolled back when
' the field is left.
Imports System.ComponentModel
Imports QuabeTor.Designer.Windows.Forms
Imports QuabeTor.Designer.Ui.DpiHelper

Namespace Ui
Partial Class NumberPropertyGridEditor
    Inherits InputFieldPropertyGridEditor

    ''' <summary>
    ''' Default range is 0 to 100.
    ''' </summary>
    Private m_MinimumNumber As Integer = 0
    Private m_MaximumNumber As Integer = 100

    Public Property Value() As Integer
        Get
            ' Nothing for an Integer is 0.
            Dim qResult As Integer = Nothing

            ' Text that is empty or not a whole number reads as MinimumNumber, so callers always
            ' get a number.
            If Integer.TryParse(Me.ValueFld.Text, qResult) = False Then
                Return Me.MinimumNumber
            Else
                Return qResult
            End If
        End Get
        Set(value As Integer)
            Dim qValue As Integer = value

            ' The maximum is checked before the minimum, so if MinimumNumber exceeds MaximumNumber
            ' the minimum wins. With the range 0..100, 150 is stored as "100" and -5 as "0".
            If qValue > Me.MaximumNumber Then qValue = Me.MaximumNumber
            If qValue < Me.MinimumNumber Then qValue = Me.MinimumNumber
            Me.ValueFld.Text = qValue.ToString()
            ' Changing the text also raises ValueCommitted through ValueFld_TextChanged.
            MyBase.RaiseValueCommitted()
        End Set
    End Property

    ''' <summary>
    ''' Holds the value read when ValueFld gains focus. ValueFld_LostFocus restores it when the
    ''' typed text does not parse.
    ''' </summary>
    Private Property CachedValue As Integer = Integer.MinValue


    <Browsable(True)>
    Public Property MinimumNumber As Integer
        Get
            Return m_MinimumNumber
        End Get
        Set(ByVal value As Integer)
            m_MinimumNumber = value

            ' Assigning through Value pulls an existing number into the new range and commits it.
            ' Unparsable text already reads as the minimum, so it is left untouched.
            If Me.Value < Me.MinimumNumber Then
                Me.Value = Me.MinimumNumber
            End If
        End Set
    End Property

    <Browsable(True)>
    Public Property MaximumNumber As Integer
        Get
            Return m_MaximumNumber
        End Get
        Set(ByVal value As Integer)
            m_MaximumNumber = value

            If Me.Value > Me.MaximumNumber Then
                Me.Value = Me.MaximumNumber
            End If
        End Set
    End Property


    Friend Overrides Sub ApplyLayout()
        MyBase.ApplyLayout()
        With Me.IncreaseLbl
            ' The two arrows are stacked at the right edge, each about half the control's height.
            .Width = Me.DpiContext.Scale(16.67F)
            .Height = Me.Height / 2 - 2
            .Left = Me.ClientRectangle.Width - .Width - 1
            .Top = 1
            .Image = Me.DpiContext.Scale(My.Resources.Image_ArrowUp_CCC)
        End With

        With Me.DecreaseLbl
            .Width = Me.IncreaseLbl.Width
            .Height = Me.IncreaseLbl.Height
            .Left = Me.IncreaseLbl.Left
            .Top = Me.IncreaseLbl.Bottom + 1
            .Image = Me.DpiContext.Scale(My.Resources.Image_ArrowDown_CCC)
        End With

        With Me.ValueFld
            .Font = Me.DpiContext.Scale(New Font("Segoe UI", 9, FontStyle.Regular))
            ' Centres the field vertically and uses the same gap as the left margin. With a
            ' 30-pixel panel and a 20-pixel field, Top is 5 and Left is the panel's left plus 5.
            ' Width then loses 10 pixels and the arrow width.
            .Top = Me.FieldContainerPnl.Height / 2 - Me.ValueFld.Height / 2
            .Left = Me.FieldContainerPnl.Left + .Top
            .Width = Me.FieldContainerPnl.Width - 2 * .Top - Me.IncreaseLbl.Width
        End With
    End Sub

#Region "IncreaseLbl"
    Private Sub IncreaseLbl_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles IncreaseLbl.MouseEnter
        Me.IncreaseLbl.BackColor = New ProfessionalColorTable().ButtonCheckedHighlight
    End Sub

    Private Sub IncreaseLbl_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles IncreaseLbl.MouseLeave
        Me.IncreaseLbl.BackColor = Color.FromKnownColor(KnownColor.Control)
    End Sub

    Private Sub IncreaseLbl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles IncreaseLbl.Click
        ' Reads the current number and adds one; the Value setter then clamps the result to the
        ' range.
        Me.Value += 1
    End Sub

    Private Sub IncreaseLbl_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles IncreaseLbl.DoubleClick
        ' DoubleClick is handled as well, so the second click of a quick pair still counts as a
        ' step.
        Me.Value += 1
    End Sub
#End Region

#Region "DecreaseLbl"
    Private Sub DecreaseLbl_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles DecreaseLbl.MouseEnter
        Me.DecreaseLbl.BackColor = New ProfessionalColorTable().ButtonCheckedHighlight
    End Sub

    Private Sub DecreaseLbl_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles DecreaseLbl.MouseLeave
        Me.DecreaseLbl.BackColor = Color.FromKnownColor(KnownColor.Control)
    End Sub

    Private Sub DecreaseLbl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DecreaseLbl.Click
        Me.Value -= 1
    End Sub

    Private Sub DecreaseLbl_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles DecreaseLbl.DoubleClick
        Me.Value -= 1
    End Sub
#End Region

#Region "ValueFld"
    Private Sub ValueFld_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ValueFld.TextChanged
        MyBase.RaiseValueCommitted()
    End Sub

    Private Sub ValueFld_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles ValueFld.GotFocus
        Me.CachedValue = Me.Value
    End Sub

    Private Sub ValueFld_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles ValueFld.LostFocus
        Dim qCachedValue As Integer = Integer.MinValue

        ' Text that does not parse is replaced by the cached value. Text that parses goes through
        ' Value, so typing 250 in a 0..100 editor leaves 100.
        If Integer.TryParse(Me.ValueFld.Text, qCachedValue) = False Then
            Me.ValueFld.Text = Me.CachedValue.ToString()
        Else
            Me.Value = qCachedValue
        End If
    End Sub
#End Region
End Class
End Namespace
