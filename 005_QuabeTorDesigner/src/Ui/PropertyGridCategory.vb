' A collapsible header row in the property grid that owns a group of editors and stacks them below
' itself. Clicking the title flips Collapsed, which asks the grid for a new layout pass, as
' changing Visible does. CalculateLayout gives the header a DPI-scaled 25-pixel row only when at
' least one editor is visible. It then passes the running Y position through each editor in order,
' so the value it returns is where the next grid component starts.
Imports System.ComponentModel
Imports QuabeTor.Designer.Runtime

Namespace Ui
Friend Class PropertyGridCategory
  Inherits PropertyGridComponent

#Region " Class Members "

  Private m_Collapsed As Boolean = False

#End Region
#Region " Class Properties "

  Friend ReadOnly Property Editors As New List(Of PropertyGridEditor)

  <Browsable(True)>
  Public Property Title As String
    Get
      Return TitleLbl.Text
    End Get
    Set
      ' The setter stores the localized text, so the getter returns that localized text rather
      ' than the raw value that was assigned.
      TitleLbl.Text = RuntimeContext.Localize(Value)
    End Set
  End Property

  Friend Property Collapsed As Boolean
    Get
      Return m_Collapsed
    End Get
    Set
      ' Returning early on an unchanged value avoids asking the grid for a redundant layout pass.
      If Value = m_Collapsed Then Return

      m_Collapsed = Value

      Grid.NotifyRequiresLayouting()
    End Set
  End Property

  Friend ReadOnly Property HideEditors As Boolean
    Get
      If Not Visible Then Return True
      If Collapsed Then Return True

      Return False
    End Get
  End Property

#End Region

  Friend Overloads Sub Initialize(pGrid As PropertyGrid, pEditors As IEnumerable(Of PropertyGridEditor))
    MyBase.Initialize(pGrid)

    Editors.AddRange(pEditors)

    For Each mEditor In pEditors
      mEditor.Initialize(pGrid)
    Next
  End Sub

  Friend Overrides Function CalculateLayout(pCurrentY As Integer, pWidth As Integer) As Integer
    Dim mNextY As Integer = Integer.MinValue
    Dim mVisible As Boolean = False

    If Not Visible Then
      CalculatedVisibility = False
      ' A hidden category takes no space and skips its editors entirely, so the next component
      ' starts at the same Y.
      Return pCurrentY
    End If

    For Each mEditor In Editors
      If mEditor.Visible Then
        mVisible = True
        Exit For
      End If
    Next

    If mVisible Then
      CalculatedX = 0
      CalculatedY = pCurrentY
      CalculatedHeight = DpiContext.Scale(25)
      CalculatedWidth = pWidth
      CalculatedVisibility = True
    Else
      CalculatedX = 0
      CalculatedY = pCurrentY
      CalculatedHeight = DpiContext.Scale(0)
      CalculatedWidth = pWidth
      CalculatedVisibility = False
    End If

    ' For example, with pCurrentY 100 at 100% scaling, the header covers 100 to 125 and the first
    ' editor starts at 125.
    mNextY = pCurrentY + CalculatedHeight

    For Each mEditor In Editors
      ' Collapsed editors still compute positions; they are only flagged hidden by their parent.
      mEditor.CalculatedVisibilityByParent = Not Collapsed

      mNextY = mEditor.CalculateLayout(mNextY, pWidth)
    Next

    Return mNextY
  End Function

  Private Sub TitleLbl_Click(sender As Object, e As EventArgs) Handles TitleLbl.Click
    Collapsed = Not Collapsed
  End Sub
End Class
End Namespace
