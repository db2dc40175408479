' Renders a component as a div that takes its id from the component and whose inline style comes
' from visibility, height and width, with the stored HTML string placed inside. Width and Height
' default to automatic length and HtmlCode to an empty string, and each is held in a property
' object owned by this component. AppendOuterHtmlCode writes the wrapper and calls
' AppendInnerHtmlCode for the content.
Imports System.Text
Imports QuabeTor.Server.Web

Namespace Ui
Friend Class HtmlViewer
    Inherits Component

    Private ReadOnly m_Width As New ComponentScalarProperty(Of ComponentLength)(Me, ComponentLength.FromAutomatic())
    Friend Property Width As ComponentLength
        Get
            Return m_Width.Value
        End Get
        Set(value As ComponentLength)
            m_Width.Value = value
        End Set
    End Property

    Private ReadOnly m_Height As New ComponentScalarProperty(Of ComponentLength)(Me, ComponentLength.FromAutomatic())
    Friend Property Height As ComponentLength
        Get
            Return m_Height.Value
        End Get
        Set(value As ComponentLength)
            m_Height.Value = value
        End Set
    End Property

    Private ReadOnly m_HtmlCode As New ComponentScalarProperty(Of String)(Me, String.Empty)
    Friend Property HtmlCode As String
        Get
            Return m_HtmlCode.Value
        End Get
        Set(value As String)
            m_HtmlCode.Value = value
        End Set
    End Property

    Friend Overrides Sub AppendOuterHtmlCode(pCodeBuilder As StringBuilder)
        Dim styleProperties As New CssStylePropertyCollection

        With styleProperties
            ' A hidden viewer is still written out, only with display set to none.
            If Me.Visible Then
                .Add(CssStyleDisplayProperty.FromInlineBlock())
            Else
                .Add(CssStyleDisplayProperty.FromNone())
            End If

            ' The shared helper builds the height and width declarations from both the component
            ' and the given length.
            .AddRange(UiSupporter.GetComponentHeightCssStyleProperties(Me, Me.Height))
            .AddRange(UiSupporter.GetComponentWidthCssStyleProperties(Me, Me.Width))
        End With

        With pCodeBuilder
            pCodeBuilder.Append("<div id='" & Me.Id.ToString & "'")
            .Append("     style='" & styleProperties.ToCssDeclaration & "'>")
            AppendInnerHtmlCode(pCodeBuilder)
            .Append("</div>")
        End With
    End Sub

    Friend Overrides Sub AppendInnerHtmlCode(pCodeBuilder As StringBuilder)
        ' The stored string is appended exactly as given, with no escaping, so it must already be
        ' HTML markup.
        pCodeBuilder.Append(Me.HtmlCode)
    End Sub

End Class
End Namespace
