' Adds a settable width and height to a control, both starting as automatic, and returns them from
' the GetBoxWidth and GetBoxHeight overrides.
Namespace Ui
    Friend MustInherit Class SizableControl
        Inherits Control

        Protected Sub New()
            MyBase.New()

            ' Both lengths are held in component properties bound to this control and stay
            ' automatic until a caller sets them.
            Me.m_Width = New ComponentScalarProperty(Of ComponentLength)(Me, ComponentLength.FromAutomatic)
            Me.m_Height = New ComponentScalarProperty(Of ComponentLength)(Me, ComponentLength.FromAutomatic)
        End Sub

#Region "Product"

        Friend Property Width As ComponentLength
            Get
                Return m_Width.Value
            End Get
            Set(Value As ComponentLength)
                m_Width.Value = Value
            End Set
        End Property
        Private ReadOnly m_Width As ComponentScalarProperty(Of ComponentLength)

        ''' <summary>
        ''' Height is Overridable, so a subclass can change how it is read or stored. GetBoxHeight
        ''' reads through this property and therefore follows such an override.
        ''' </summary>
        Friend Overridable Property Height As ComponentLength
            Get
                Return m_Height.Value
            End Get
            Set(Value As ComponentLength)
                m_Height.Value = Value
            End Set
        End Property
        Private ReadOnly m_Height As ComponentScalarProperty(Of ComponentLength)

#End Region

#Region "Serialization"

        Friend Overrides Function GetBoxWidth() As ComponentLength
            Return Me.Width
        End Function
        Friend Overrides Function GetBoxHeight() As ComponentLength
            Return Me.Height
        End Function

#End Region

    End Class
End Namespace
