' A checkbox field made of a CheckboxInput followed by a Label that shows the caption. Checked
' reads and writes the input directly. The field re-raises the input's CheckedChanged event and
' swaps the label's CSS class whenever its Enabled state changes.
Namespace Ui
Class CheckboxField
  Inherits InputField

#Region "Events"

  Friend Event CheckedChanged()

#End Region

#Region "Properties"

  ''' <summary>
  ''' FieldComponents holds the checkbox first and the label last, the order passed to the base
  ''' constructor.
  ''' </summary>
  Private ReadOnly Property Input As CheckboxInput
    Get
      Return FieldComponents.First
    End Get
  End Property

  Private ReadOnly Property CaptionLabel As Label
    Get
      Return FieldComponents.Last.CastAs(Of Label)
    End Get
  End Property

  Friend Property Caption As String
    Get
      Return CaptionLabel.Text
    End Get
    Set(ByVal pCaption As String)
      CaptionLabel.Text = pCaption
    End Set
  End Property

  Friend Property Checked As Boolean
    Get
      Return Input.Checked
    End Get
    Set(ByVal pChecked As Boolean)
      Input.Checked = pChecked
    End Set
  End Property

#End Region

#Region "Methods"

#Region "Construction and Destruction"

  ''' <summary>
  ''' The title is empty because the label beside the box carries the caption; the 3-pixel left
  ''' margin separates the label from the box.
  ''' </summary>
  Friend Sub New(ByVal pCaption As String)
    MyBase.New(String.Empty, {New CheckboxInput, New Label})

    CaptionLabel.CustomCssClassName = "Base_Field_NormalCaption"
    CaptionLabel.CustomCssStyleProperties.Add(Web.CssStyleMarginLeftProperty.FromPixels(3))

    Caption = pCaption

    AddHandler EnabledChanged, AddressOf CheckboxField_EnabledChanged
    AddHandler Input.CheckedChanged, AddressOf Input_CheckedChanged
  End Sub

#End Region

#Region "Event Handlers"

  ''' <summary>
  ''' Switches the caption class so the label looks disabled or normal along with the field.
  ''' </summary>
  Private Sub CheckboxField_EnabledChanged()
    Select Case Enabled
      Case False
        CaptionLabel.CustomCssClassName = "Base_Field_DisabledCaption"

      Case True
        CaptionLabel.CustomCssClassName = "Base_Field_NormalCaption"
    End Select
  End Sub

  Private Sub Input_CheckedChanged()
    RaiseEvent CheckedChanged()
  End Sub

#End Region

#End Region

End Class
End Namespace
