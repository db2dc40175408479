Imports QuabeTor.Server.Ui
Imports Xunit

''' <summary>The inputs of the pages as the browser's view state and the sheets set them.</summary>
Partial Public Class PagesTests

  <Fact>
  Public Sub ANumberFieldTakesADecimalFromTheBrowser()
    ' The minutes of a date and time field: a number field sends what is typed, decimals too.
    Dim lInput As New NumberInput(0, 59)
    DirectCast(lInput, IViewStateComponent).SetViewStateValue("30.4")
    Assert.Equal(30, lInput.Value)
  End Sub

  <Fact>
  Public Sub ATextInputTellsOfAChangedText()
    ' The hub's library searches again on every change of its search text.
    Dim lChanges = 0
    Dim lInput As New TextInput
    AddHandler lInput.OnChange, Sub() lChanges += 1
    lInput.Text = "Sales"
    lInput.Text = "Sales"
    Assert.Equal(1, lChanges)
  End Sub

End Class
