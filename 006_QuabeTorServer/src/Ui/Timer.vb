' Provides a server-side timer with no visible output. It renders a hidden div and, while Enabled,
' queues a script that registers the interval with a client function whose callback sends an
' Elapsed event request. A new timer defaults to a one-second interval and is disabled, so it does
' nothing until Enabled is set to True.
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Web

Namespace Ui
Friend Class Timer
  Inherits Component

#Region "Properties"
  Private ReadOnly m_Interval As New ComponentScalarProperty(Of TimeSpan)(Me, TimeSpan.FromSeconds(1))
  Private ReadOnly m_Enabled As New ComponentScalarProperty(Of Boolean)(Me, False)
#End Region
#Region "Public Properties"
  ''' <summary>
  ''' Any assignment stores False, so the timer never becomes visible.
  ''' </summary>
  Friend Overrides Property Visible() As Boolean
    Get
      Return MyBase.Visible
    End Get
    Set(value As Boolean)
      MyBase.Visible = False
    End Set
  End Property
  Friend Property Interval As TimeSpan
    Get
      Return m_Interval.Value
    End Get
    Set(value As TimeSpan)
      m_Interval.Value = value
    End Set
  End Property
  Friend Property Enabled As Boolean
    Get
      Return m_Enabled.Value
    End Get
    Set(value As Boolean)
      m_Enabled.Value = value
    End Set
  End Property
#End Region
#Region "Events"
  Friend Event Elapsed()
#End Region
#Region "Constructors"
  Friend Sub New()
    Me.New(TimeSpan.FromSeconds(1))
  End Sub
  Friend Sub New(pInterval As TimeSpan)
    Interval = pInterval
    Visible = False
  End Sub
#End Region
#Region "Workers"
  ''' <summary>
  ''' The div carries the Id and the runtime type name as data-controltype, and is styled display
  ''' none.
  ''' </summary>
  Friend Overrides Sub AppendOuterHtmlCode(pCodeBuilder As System.Text.StringBuilder)
    With pCodeBuilder
      .Append("<div id='" & Id.ToString & "'")
      .Append("     data-controltype='" & Me.GetType.Name & "'")
      .Append("     style='" & CssStyleDisplayProperty.FromNone.ToCssDeclaration & "'>")
      AppendInnerHtmlCode(pCodeBuilder)
      .Append("</div>")
    End With
  End Sub
  Friend Overrides Sub AppendInnerHtmlCode(pCodeBuilder As System.Text.StringBuilder)
    If Enabled Then
      ' The interval is formatted as whole milliseconds; for example, 1.5 seconds becomes "1500".
      ' When Enabled is False, no script is queued.
      UiServiceRequestContext.JavaScriptCodeBlocks.Add("Base_Timer_Function_Register('" & Id.ToString & "'," & Interval.TotalMilliseconds.ToString("0") & ",function() {" & Page.CreateEventHandlingRequestCall(Me, "Elapsed", String.Empty, String.Empty, False) & "});")
    End If
  End Sub
  ''' <summary>
  ''' Has no timer logic of its own and only calls ForceUpdate.
  ''' </summary>
  Friend Sub Restart()
    ForceUpdate()
  End Sub
#End Region

End Class
End Namespace
