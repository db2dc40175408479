Namespace Ui
''' <summary> Represents an item of a dropdown field with a caption and a tag assigned to it. </summary>
Friend Class DropDownItem

#Region "Instance Properties"
	Friend Property Caption As String = String.Empty
	Friend Property Tag As Object = Nothing
#End Region

#Region "Construction"
	Friend Sub New(
	 pCaption As String,
	 pTag As Object
	)
		Me.Caption = pCaption
		Me.Tag = pTag
	End Sub
#End Region

#Region "Overrides"
	''' <summary>
	''' The ComboBox shows ToString, so Caption is the visible text while Tag carries the value.
	''' </summary>
	Public Overrides Function ToString() As String
		Return Me.Caption
	End Function
#End Region

End Class
End Namespace
