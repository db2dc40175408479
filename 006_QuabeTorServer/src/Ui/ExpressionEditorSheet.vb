' Opens a window with one page whose only field edits an expression in multiline form. Two header
' buttons, keyed "SaveAndClose" and "Close", both close the window through one handler.
' SaveAndClose returns the edited expression in the window result, and Close returns Nothing.
Namespace Ui
  Friend Class ExpressionEditorSheet
        Inherits WindowSheet

#Region "Interface"

#Region "Constructor"

    Friend Sub New(pExpression As Server.Persistency.Entities.Expression, pType As ExpressionField.ExpressionType)
            MyBase.New(Ui.Symbol.Expression, "[@Core.Ui.ExpressionEditorSheet.Title@]")

            'Components
      With Me.Pages.AddItem(New Sheet.SheetPage("[@Core.Ui.ExpressionEditorSheet.EditorPage.Title@]")).Components.AddItem(New Ui.Group).CastAs(Of Ui.Group)
        ' The ExpressionField below is the page's only component, so it fills the group.
        .StackSpacing = 5

        With .Components
          ' The field already exists here because the property initializer runs right after the
          ' base constructor. Its placeholder expression and type are then overwritten with the
          ' ones passed in. AllowOpenEditor is off because this sheet is the editor, while syntax
          ' checking stays available.
          With Me.EditorPage_ExpressionField
            .Expression = pExpression
            .Type = pType
            .Multiline = True
            .Height = ComponentLength.FromPercentage(100)
            .DisplayTitle = False
            .AllowOpenEditor = False
            .AllowValidateSyntax = True
          End With
          .Add(Me.EditorPage_ExpressionField)
        End With
      End With
      Me.SelectedPage = Me.Pages.First

            'Buttons
            Me.HeaderButtons.Add(New Ui.Button(Ui.Symbol.SaveAndClose,
                                                                  "[@Core.Ui.ExpressionEditorSheet.HeaderButton.SaveAndClose.Tooltip@]"))
            ' Last is the button just added. The key set here is the value the handler receives as
            ' pSender.
            Me.HeaderButtons.Last.Key = "SaveAndClose"
            AddHandler Me.HeaderButtons.Last.Clicked, AddressOf Me.ExpressionEditorSheet_HeaderButtonClicked

            Me.HeaderButtons.Add(New Ui.Button(Ui.Symbol.Cancel,
                                                                  "[@Core.Ui.ExpressionEditorSheet.HeaderButton.Close.Tooltip@]"))
            Me.HeaderButtons.Last.Key = "Close"
            AddHandler Me.HeaderButtons.Last.Clicked, AddressOf Me.ExpressionEditorSheet_HeaderButtonClicked
    End Sub

#End Region

#End Region
#Region "Implementation"

#Region "Styles"

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(950)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(500)
    End Function

#End Region
#Region "Page"
#Region "EditorPage"

    ''' <summary>
    ''' Sends the chosen expression back through the window result on save. Close passes Nothing in
    ''' its place and sets the final flag to True instead of False.
    ''' </summary>
    Private Sub ExpressionEditorSheet_HeaderButtonClicked(ByVal pSender As String)
      Select Case pSender
        Case "SaveAndClose"
          Me.Window.Close(New Window.WindowResult(Me.Window,
                                                  Me.EditorPage_ExpressionField.Expression,
                                                  Nothing,
                                                  False,
                                                  False))
        Case "Close"
          Me.Window.Close(New Window.WindowResult(Me.Window,
                                                  Nothing,
                                                  Nothing,
                                                  False,
                                                  True))
      End Select
    End Sub

#End Region
#End Region
#End Region

#Region "Components"

#Region "EditorPage"

#End Region

#End Region

#Region "Properties"

#Region "Controls"

    ''' <summary>
    ''' Placeholder instance, replaced in the constructor by the caller's expression and type before
    ''' it is added to the page.
    ''' </summary>
    Private Property EditorPage_ExpressionField As ExpressionField = New ExpressionField(String.Empty, ExpressionField.ExpressionType.DefaultDynamic)

#End Region

    Private ReadOnly Property Expression As Server.Persistency.Entities.Expression
      Get
        Return Me.EditorPage_ExpressionField.Expression
      End Get
    End Property

#End Region

  End Class
End Namespace
