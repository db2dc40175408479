' A container that lays buttons out horizontally with spacing 5, left-aligned and vertically
' centered. The buttons are exposed through a typed ComponentCollection built over the container's
' Components, so callers add and read buttons without casting.
Namespace Ui
Class ButtonRow
  Inherits Container

#Region "Fields"

  Private ReadOnly m_Buttons As ComponentCollection(Of Button)

#End Region

#Region "Properties"

  Friend ReadOnly Property Buttons As ComponentCollection(Of Button)
    Get
      Return m_Buttons
    End Get
  End Property

#End Region

#Region "Methods"

#Region "Construction and Destruction"

  Friend Sub New()
    MyBase.New(ComponentLength.FromAutomatic,
               ComponentLength.FromAutomatic,
               ControlStackDirection.Horizontal,
               5,
               ControlHorizontalAlignment.Left,
               ControlVerticalAlignment.Center)

    m_Buttons = New ComponentCollection(Of Button)(Components)
  End Sub

#End Region

#End Region

End Class
End Namespace
