' Gives an input a settable width and height and emits them as inline CSS style properties after
' the base input's own ones.
Namespace Ui
    Friend MustInherit Class SizableInput
        Inherits Input

        Protected Sub New()
            MyBase.New()

            ' Inputs default to a width of 100 percent, while the height stays automatic.
            Me.m_Width = New ComponentScalarProperty(Of ComponentLength)(Me, ComponentLength.FromPercentage(100))
            Me.m_Height = New ComponentScalarProperty(Of ComponentLength)(Me, ComponentLength.FromAutomatic)
        End Sub

#Region "Properties"

        Friend Property Width As ComponentLength
            Get
                Return m_Width.Value
            End Get
            Set(Value As ComponentLength)
                m_Width.Value = Value
            End Set
        End Property
        Private m_Width As ComponentScalarProperty(Of ComponentLength)
        Friend Property Height As ComponentLength
            Get
                Return m_Height.Value
            End Get
            Set(Value As ComponentLength)
                m_Height.Value = Value
            End Set
        End Property
        Private m_Height As ComponentScalarProperty(Of ComponentLength)

#End Region

#region "Design"

        Protected Overrides Function GetCssStyleProperties() As QuabeTor.Server.Web.CssStylePropertyCollection
            ' Copies the base style properties first and then appends the width and height
            ' entries, so the base entries come before the size entries in the collection.
            Dim oCssStyleProperties = New QuabeTor.Server.Web.CssStylePropertyCollection(MyBase.GetCssStyleProperties)

            oCssStyleProperties.AddRange(UiSupporter.GetComponentWidthCssStyleProperties(Me, Me.Width))
            oCssStyleProperties.AddRange(UiSupporter.GetComponentHeightCssStyleProperties(Me, Me.Height))

            Return oCssStyleProperties
        End Function

#End Region

    End Class
End Namespace
