' Base for property grid rows, using a two-phase layout. CalculateLayout, which every subclass
' must override, fills the Calculated fields, and ApplyLayout later copies them onto the control.
' The shadowed Visible is the logical flag that triggers a relayout. The control's real visibility
' comes from the combined calculated flags. Initialize must set Grid before Visible changes,
' because the setter calls into the grid.
Imports System.ComponentModel

Namespace Ui
Friend Class PropertyGridComponent
  Inherits BaseControl

#Region " Class Members "

  Private m_Visible As Boolean = True

#End Region
#Region " Class Properties "

  Protected Property Grid As PropertyGrid = Nothing
  Protected Property CalculatedVisibility As Boolean = False
  Friend Property CalculatedVisibilityByParent As Boolean = True
  Protected ReadOnly Property CalculatedEffectiveVisibility As Boolean
    Get
      If Not CalculatedVisibility Then Return False
      If Not CalculatedVisibilityByParent Then Return False

      ' An editor is also hidden when its owning category is hidden, which is looked up through
      ' the grid.
      If TypeOf Me Is PropertyGridEditor AndAlso Not Grid.GetCategory(CType(Me, PropertyGridEditor)).Visible Then
        Return False
      End If

      Return True
    End Get
  End Property
  Protected Property CalculatedX As Integer = Integer.MinValue
  Protected Property CalculatedY As Integer = Integer.MinValue
  Protected Property CalculatedHeight As Integer = Integer.MinValue
  Protected Property CalculatedWidth As Integer = Integer.MinValue

  <Browsable(True)>
  Friend Shadows Property Visible As Boolean
    Get
      Return m_Visible
    End Get
    Set
      If m_Visible = Value Then Return

      m_Visible = Value

      Grid.NotifyRequiresLayouting()
    End Set
  End Property

#End Region

  Friend Overridable Sub Initialize(pGrid As PropertyGrid)
    Grid = pGrid
  End Sub

  Friend Overridable Function CalculateLayout(pCurrentY As Integer, pWidth As Integer) As Integer
    Throw New Exception("Calculate layout cannot be called on a property grid component and needs to be overridden.")
  End Function

  Friend Overridable Sub ApplyLayout()
    If MyBase.Visible <> CalculatedEffectiveVisibility Then MyBase.Visible = CalculatedEffectiveVisibility

    ' Bounds are applied only to shown controls; the Calculated values start at Integer.MinValue
    ' until the first layout.
    If MyBase.Visible Then
      Location = New Point(CalculatedX, CalculatedY)
      Size = New Size(CalculatedWidth, CalculatedHeight)
    End If
  End Sub
End Class
End Namespace
