Imports System.ComponentModel
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Data
Imports QuabeTor.Interop


Namespace Ui
	''' <summary>
	''' Dialog that edits one GlobalDataTableCellStyleStructure through StyleEdt; it asks for
	''' persistence only when built with pManageGlobalStyle set to True.
	''' </summary>
	Friend Class DataTableCellStyleForm
		Inherits EntityForm


#Region "Constructor"
		''' <summary>
		''' Leaves ManageGlobalStyle False, so the edited entity is not persisted.
		''' </summary>
		Friend Sub New()
			MyBase.new()

			' Chiamata richiesta da Progettazione Windows Form.
			InitializeComponent()

			' Inizializza il form.
			Initialize()
			
    End Sub


		''' <summary>
		''' The flag is stored before Initialize runs, because Initialize copies it into StyleEdt.
		''' </summary>
		Friend Sub new(ByVal pManageGlobalStyle As Boolean)
      MyBase.New()

      ' Memorizza i valori dichiarati dal chiamante in campi privati.
      _ManageGlobalStyle = pManageGlobalStyle

      ' Chiamata richiesta da Progettazione Windows Form.
      InitializeComponent()

      ' Inizializza il form.
      Initialize()
			
		End Sub
#End Region


#Region "Initialize"
		''' <summary>
		''' Inizializza il form.
		''' </summary>
		Friend Overrides Sub Initialize()
			' Imposta l'ampiezza e l'altezza di default del form.
      Width = DpiContext.Scale(1100)
			' Size is set before CenterToParent so centering uses the final dimensions.
			Height = DpiContext.Scale(555)
			
			' Centra la finestra di dialogo rispetto alla finestra principale dell’applicazione.
			CenterToParent()

      ' Imposta la modalità di gestione degli stili globali.
      StyleEdt.ManageGlobalStyle = ManageGlobalStyle

      ' Inizializza il controllo di editing.
      StyleEdt.Initialize()

      ' Imposta il titolo della finestra di dialogo.
      Text = RuntimeContext.Localize("[@Designer.Ui.DataTableCellStyleForm.Title@]")
			
			' Effettua l'inizializzazione predefinita.
			MyBase.Initialize()

		End Sub
#End Region


#Region "PerformLayouting"
		''' <summary>
		''' Definisce il layouting del form.
		''' </summary>
		Friend Overrides Sub PerformLayouting()
			' Effettua il layouting predefinito.
			MyBase.PerformLayouting()

			' Regola la dimensione e la posizione del controllo che gestisce lo stile di
			' una cella delle tabelle all'interno del layout template.
      With  StyleEdt
        .Left = DpiContext.Scale(10)
        .Top = DpiContext.Scale(10)
        ' Keeps the same margin on both sides: with Left 10 and a client width of 939, the width
        ' is 919.
        .Width = Convert.ToInt32(ClientRectangle.Width - (2D * .Left))
        ' Stops a margin above the OK button: with Top 10 and OkayBtn.Top 480, the height is 460.
        .Height = Convert.ToInt32(OkayBtn.Top - (2D * .Top))
        .PerformLayouting()
      End With

    End Sub
#End Region


#Region "ValidateFormData"
    ''' <summary>
    ''' Convalida i dati all'interno del form.
    ''' </summary>
    ''' <returns>True se l'operazione è stata eseguita, false in caso contrario.</returns>
    Protected Overrides Function ValidateFormData() As Boolean
      ' Restituisce l'esito della convalida.
      Return StyleEdt.PerformValidation()

    End Function
#End Region


#Region "LoadEntityStructure"
    ''' <summary>
    ''' Copia le proprietà dall'entità agli elementi a form.
    ''' </summary>
    Protected Overrides Sub LoadEntityStructure()
      ' Copia le proprietà dall'entità agli elementi a form.
      StyleEdt.NameContent = CType(Entity, GlobalStyleStructure).Name
      ' Entity must hold a GlobalStyleStructure here, or the cast above throws.
      StyleEdt.Value = Entity.Style

    End Sub
#End Region


#Region "SaveEntityStructure"
    ''' <summary>
    ''' Copia le proprietà dagli elementi a form all'entità.
    ''' </summary>
    Protected Overrides Sub SaveEntityStructure()
      ' Copia le proprietà dagli elementi a form all'entità.
      CType(Entity, GlobalStyleStructure).Name = StyleEdt.NameContent
      ' Writes back the same two values that LoadEntityStructure reads.
      Entity.Style = StyleEdt.Value

    End Sub
#End Region


#Region "Private context"
#Region "EntityStructureType"
    Protected Overrides ReadOnly Property EntityStructureType() As Type
      Get
        ' Must agree with the type cast in Entity, or reading Entity throws.
        Return GetType(GlobalDataTableCellStyleStructure)

      End Get
    End Property
#End Region


#Region "Entity"
    ''' <summary>L'entità che deve essere gestita.</summary>
    Protected Shadows Property Entity() As GlobalDataTableCellStyleStructure
      Get
        ' Throws InvalidCastException if the base holds an entity of another type.
        Return CType(MyBase.Entity, GlobalDataTableCellStyleStructure)

      End Get
      Set(ByVal pValue As GlobalDataTableCellStyleStructure)
        ' Gestisce il valore.
        MyBase.Entity = pValue

      End Set
    End Property
#End Region

    Protected Overrides ReadOnly Property PersistEntity() As Boolean
      Get
        ' True only when the dialog was opened in global style mode.
        Return ManageGlobalStyle

      End Get
    End Property

    Private ReadOnly Property ManageGlobalStyle() As Boolean
      Get
        Return _ManageGlobalStyle

      End Get
    End Property

    Private _ManageGlobalStyle As Boolean = False
#End Region

  End Class
End Namespace
