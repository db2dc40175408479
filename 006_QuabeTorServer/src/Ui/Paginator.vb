' A pager control made of three horizontal containers: a previous button, a page label and a next
' button. SetData is the one place that clamps the page, shows or hides the buttons and rewrites
' the label. Both button handlers call back into SetData with the page moved by one. Because the
' page is stored through the CurrentPageNumber setter, CurrentPageChanged fires for clicks as well
' as for outside SetData calls.
Namespace Ui
    Friend Class Paginator
        Inherits Control

        Friend Event CurrentPageChanged(pCurrentPage As Integer)

#Region "Properties"

        Private Property TotalPageCount As Integer
        Private Property CurrentPageNumber As Integer
            Get
                Return m_CurrentPageNumber
            End Get
            Set(pValue As Integer)
                Dim oPreviousValue = m_CurrentPageNumber
                m_CurrentPageNumber = pValue
                ' The event fires only on a real change, so calling SetData again with the same
                ' page, such as after a new total, raises nothing.
                If oPreviousValue <> pValue Then
                    RaiseEvent CurrentPageChanged(pValue)
                End If
            End Set
        End Property
        Private m_CurrentPageNumber As Integer
        Private ReadOnly Property GoToPreviousPageButton As Button
            Get
                ' The child getters rely on the add order in New, with containers 0, 1 and 2 each
                ' holding one item.
                Return ChildComponents(0).CastAs(Of Container).Components(0).CastAs(Of Button)
            End Get
        End Property
        Private ReadOnly Property CurrentPageLabel As Label
            Get
                Return ChildComponents(1).CastAs(Of Container).Components(0).CastAs(Of Label)
            End Get
        End Property
        Private ReadOnly Property GoToNextPageButton As Button
            Get
                Return ChildComponents(2).CastAs(Of Container).Components(0).CastAs(Of Button)
            End Get
        End Property

#End Region

        Friend Sub New()
            ' This writes the backing field directly, so building the control raises no
            ' CurrentPageChanged.
            Me.m_CurrentPageNumber = 1

            TotalPageCount = 0

            For i As Integer = 1 To 3
                ' The middle container (i = 2, index 1) is 100 wide for the label, and the outer
                ' two are 50 wide for the buttons.
                Me.ChildComponents.Add(New Container(If(i = 2, ComponentLength.FromAbsolute(100), ComponentLength.FromAbsolute(50)), ComponentLength.FromAutomatic, ControlStackDirection.Horizontal, 0, ControlHorizontalAlignment.Center, ControlVerticalAlignment.Center))
            Next

            'GoToPreviousPageButton
            Me.ChildComponents(0).CastAs(Of Container).Components.AddItem(New Button(Symbol.GoToPrevious, "Click this button to navigate to the previous page."))

            'CurrentPageLabel
            Dim CurrentPageLabel = Me.ChildComponents(1).CastAs(Of Container).Components.AddItem(New Label()).CastAs(Of Label)
            CurrentPageLabel.CustomCssClassName = "Base_Paginator_PageCounter"
            CurrentPageLabel.Text = String.Empty

            'GoToNextPageButton
            Me.ChildComponents(2).CastAs(Of Container).Components.AddItem(New Button(Symbol.GoToNext, "Click this button to navigate to the next page."))

            ' The handlers are attached only after the buttons exist, because these getters read
            ' them out of the containers.
            AddHandler GoToPreviousPageButton.Clicked, AddressOf GoToPreviousPageButton_Clicked
            AddHandler GoToNextPageButton.Clicked, AddressOf GoToNextPageButton_Clicked
        End Sub
        Friend Overrides Function GetBoxWidth() As ComponentLength
            Return ComponentLength.FromPercentage(100)
        End Function
        Friend Overrides Function GetBoxHeight() As ComponentLength
            Return ComponentLength.FromAutomatic
        End Function
        Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
            Return ControlStackDirection.Horizontal
        End Function
        Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
            Return ControlHorizontalAlignment.Center
        End Function

        Friend Sub SetData(pTotalPageCount As Integer)
            ' This keeps the current page but checks it again against the new total.
            SetData(pTotalPageCount, CurrentPageNumber)
        End Sub
        Friend Sub SetData(pTotalPageCount As Integer, pCurrentPageNumber As Integer)
            Me.TotalPageCount = pTotalPageCount
            ' Min runs first, then Max. With a total of 5, a request for 7 gives 5 and a request
            ' for 0 gives 1. With a total of 0, Min gives 0 and Max raises it to 1, so the page is
            ' never below 1.
            Me.CurrentPageNumber = Math.Max(1, Math.Min(pTotalPageCount, pCurrentPageNumber))

            GoToPreviousPageButton.Visible = Not CurrentPageNumber = 1
            ' With a total of 0 and page 1, the test 1 < 0 is false, so both buttons end up
            ' hidden.
            GoToNextPageButton.Visible = CurrentPageNumber < pTotalPageCount
            CurrentPageLabel.Text = QuabeTor.Server.Services.ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.Paginator.CurrentPageLabel.Title@]", CurrentPageNumber.ToString, TotalPageCount.ToString)
        End Sub

        Private Sub GoToPreviousPageButton_Clicked(pSender As String)
            ' No bounds check is needed here because SetData clamps the result.
            SetData(TotalPageCount, CurrentPageNumber - 1)
        End Sub
        Private Sub GoToNextPageButton_Clicked(pSender As String)
            SetData(TotalPageCount, CurrentPageNumber + 1)
        End Sub
    End Class
End Namespace
