Imports System.ComponentModel
Imports QuabeTor.Designer.Data


Namespace Ui
  ''' <summary>
  ''' Colour field with a swatch and a browse label that opens ColorDlg. Value is the swatch's
  ''' BackColor.
  ''' </summary>
  Friend Class ColorField
    Inherits BaseControl


#Region "Constructor"
    Public Sub New()
      MyBase.New()

      ' This call is required by the Component Designer.
      InitializeComponent()

    End Sub
#End Region


#Region "PerformLayouting"
    ''' <summary>
    ''' Definisce il layouting del controllo.
    ''' </summary>
    Friend Sub PerformLayouting()
      ' Imposta la posizione della label di visualizzazione e di editing del valore.
      With BackgroundPnl
        .Left = DpiContext.Scale(1)
        .Top = DpiContext.Scale(1)
        ' Insets the panel by one scaled unit on each side: at a scale of 1, a width of 332 gives
        ' 330.
        .Width = ClientRectangle.Width - (2 * .Left)
        .Height = ClientRectangle.Height - (2 * .Top)

      End With

      ' Imposta la posizione dell'etichetta di editing.
      With EditLbl
        ' A scaled copy of the image is made on every layout pass.
        Dim oldImage As Image = .Image
        Dim sourceImage As Bitmap = My.Resources.Resources.Image_Browse_CCC
        .Image = DpiContext.Scale(sourceImage)
        If sourceImage IsNot .Image Then sourceImage.Dispose()
        If oldImage IsNot Nothing AndAlso oldImage IsNot .Image Then oldImage.Dispose()
        .Width = DpiContext.Scale(16)
        .Height = BackgroundPnl.Height - 2
        ' Right-aligns the label with a 1 px gap: with a panel width of 330 and a label width of
        ' 16, Left is 313.
        .Left = BackgroundPnl.Width - .Width - 1
        .Top = 1

      End With

      ' Regola la posizione del pannello che visualizza il colore.
      With ValuePnl
        .Left = 0
        .Top = 0
        ' The swatch fills the space up to 1 px before the label: 312 in the example above.
        .Width = EditLbl.Left - 1
        .Height = BackgroundPnl.Height

      End With

    End Sub
#End Region


    Public Property Value() As Color
      Get
        ' There is no separate field. Setting Value raises no event and does not change
        ' ColorDlg.Color.
        Return ValuePnl.BackColor

      End Get
      Set(ByVal pValue As Color)
        ' Assegna il colore alla visualizzazione.
        ValuePnl.BackColor = pValue

      End Set
    End Property


#Region "Event handler"
    ''' <summary>
    ''' Gestisce l'entrata del mouse all' interno dell'etichetta.
    ''' </summary>
    ''' <param name="sender">Riferimento all'etichetta.</param>
    ''' <param name="e">Informazioni riguardo l'evento.</param>
    Private Sub EditLbl_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles EditLbl.MouseEnter
      ' Assegna uno sfondo differente.
      EditLbl.BackColor = New System.Windows.Forms.ProfessionalColorTable().ButtonCheckedHighlight

    End Sub


    ''' <summary>
    ''' Gestisce lo spostamento del mouse al di fuori dell'etichetta.
    ''' </summary>
    ''' <param name="sender">Riferimento all'etichetta.</param>
    ''' <param name="e">Informazioni riguardo l'evento.</param>
    Private Sub EditLbl_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles EditLbl.MouseLeave
      ' Assegna uno sfondo differente.
      EditLbl.BackColor = Color.FromKnownColor(KnownColor.Control)

    End Sub


    ''' <summary>
    ''' Gestisce un click all'interno dell'etichetta.
    ''' </summary>
    ''' <param name="sender">Riferimento all'etichetta.</param>
    ''' <param name="e">Informazioni riguardo l'evento.</param>
    Private Sub EditLbl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles EditLbl.Click
      ' Gestisce la richiesta di modifica del colore.
      If (ColorDlg.ShowDialog() = DialogResult.OK) Then
        ' Aggiorna il colore in visualizzazione.
        ValuePnl.BackColor = ColorDlg.Color
      End If

    End Sub
#End Region

  End Class
End Namespace
