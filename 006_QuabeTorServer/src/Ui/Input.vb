' Base for input components that write no wrapper of their own: the outer HTML is just the inner
' HTML that a subclass produces. It holds an observable list of extra CSS properties and an
' Enabled flag that defaults to true, and this component owns both.
Namespace Ui
Friend MustInherit Class Input
    Inherits Component

    Private ReadOnly m_CustomCssStyleProperties As New ComponentListProperty(Of Web.CssStyleProperty)(Me)
    Friend ReadOnly Property CustomCssStyleProperties As Collections.ObservableList(Of Web.CssStyleProperty)
        Get
            Return m_CustomCssStyleProperties
        End Get
    End Property

    Private ReadOnly m_Enabled As New ComponentScalarProperty(Of Boolean)(Me, True)
    Friend Property Enabled As Boolean
        Get
            Return m_Enabled.Value
        End Get
        Set(value As Boolean)
            m_Enabled.Value = value
        End Set
    End Property

    Friend Overrides Sub AppendOuterHtmlCode(pCodeBuilder As System.Text.StringBuilder)
        Me.AppendInnerHtmlCode(pCodeBuilder)
    End Sub

    Protected Overridable Function GetCssStyleProperties() As Web.CssStylePropertyCollection
        Dim styleProperties As New Web.CssStylePropertyCollection(Me.CustomCssStyleProperties.ToArray())

        ' The display property is added after the custom properties, so it comes last in the
        ' collection.
        styleProperties.Add(If(Me.Visible, Web.CssStyleDisplayProperty.FromInlineBlock(), Web.CssStyleDisplayProperty.FromNone()))

        Return styleProperties
    End Function

End Class
End Namespace
