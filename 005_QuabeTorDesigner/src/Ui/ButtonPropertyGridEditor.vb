Imports System.ComponentModel
Imports QuabeTor.Designer.Data


Namespace Ui
  ''' <summary>
  ''' Property grid row that shows one button and raises ButtonClicked when it is pressed.
  ''' </summary>
  Friend Class ButtonPropertyGridEditor
    Inherits PropertyGridEditor


#Region "Constructor"
    Public Sub New()
      MyBase.New()

      ' This call is required by the Component Designer.
      InitializeComponent()

    End Sub
#End Region


#Region "Public context"
#Region "ButtonClicked"
    ''' <summary>
    ''' Carries no arguments.
    ''' </summary>
    Friend Event ButtonClicked()
#End Region


#Region "Value"
    ''' <summary>
    ''' Assigning a value equal to the current one returns early, so RaiseValueCommitted fires only
    ''' on a real change.
    ''' </summary>
    Friend Property Value() As Object
      Get
        Return m_Value

      End Get
      Set(ByVal pValue As Object)
        ' Valida il valore.
        If DataSupporter.AreValuesEqual(Value, pValue) Then Exit Property

        ' Memorizza il valore.
        m_Value = pValue

        ' Ci tiene ad informare che il valore è stato cambiato.
        RaiseValueCommitted()

      End Set
    End Property

    Private m_Value As Object = Nothing
#End Region


#Region "Image"
    Friend Property Image() As System.Drawing.Image
      Get
        Return ButtonBtn.Image

      End Get
      Set(pValue As System.Drawing.Image)
        ButtonBtn.Image = pValue

      End Set
    End Property
#End Region


    ''' <summary>
    ''' Calcola il layout interno.
    ''' </summary>
    ''' <param name="pCurrentY">La posizione corrente verticale.</param>
    ''' <param name="pWidth">L'ampiezza massima.</param>
    ''' <returns>La posizione verticale.</returns>
    Friend Overrides Function CalculateLayout(ByVal pCurrentY As Integer, ByVal pWidth As Integer) As Integer
      ' Effettua il calcolo.
      CalculatedVisibility = Visible
      CalculatedWidth = pWidth
      ' The row has a fixed height of 24 scaled units, whatever pWidth is.
      CalculatedHeight = DpiContext.Scale(24)
      CalculatedX = 0
      CalculatedY = pCurrentY

      ' Restituisce la nuova posizione.
      If Not CalculatedEffectiveVisibility Then
        ' A hidden row takes no vertical space.
        Return pCurrentY

      Else
        ' Moves down by one row: Y 48 with a height of 24 returns 72.
        Return pCurrentY + CalculatedHeight

      End If

    End Function
#End Region


#Region "ApplyLayout"
    Friend Overrides Sub ApplyLayout()
      ' Chiama il layout ereditato.
      MyBase.ApplyLayout()

      ' Applica il layout al pannello.
      With BackgroundPnl
        .Width = ClientRectangle.Width
        ' Leaves the bottom pixel row uncovered, so the control's own BackColor shows there.
        .Height = ClientRectangle.Height - 1
        .Top = 0
        .Left = 0

      End With

      ' Applica il layout al pulsante.
      With ButtonBtn
        .Width = DpiContext.Scale(24)
        .Height = DpiContext.Scale(24)
        .Top = -1
        ' A square button aligned to the right edge: with a client width of 502 and a button width
        ' of 24, Left is 478.
        .Left = ClientRectangle.Width - .Width

      End With

    End Sub
#End Region


#Region "Event handler"
    Private Sub ButtonBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonBtn.Click
      ' Ci informa che il pulsante è stato premuto.
      RaiseEvent ButtonClicked()

    End Sub
#End Region


  End Class
End Namespace
