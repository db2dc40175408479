' Extends a sizable control with a custom CSS class name and a list of extra CSS style properties,
' and reports them as the box class and the box's custom style properties.
Namespace Ui
    Friend MustInherit Class StyleableControl
        Inherits SizableControl

        Protected Sub New()
            ' Defaults are an empty class name and an empty style list. The implicit base
            ' constructor runs first, so width and height are already set up.
            Me.m_CustomCssClassName = New ComponentScalarProperty(Of String)(Me, String.Empty)
            Me.m_CustomCssStyleProperties = New ComponentListProperty(Of QuabeTor.Server.Web.CssStyleProperty)(Me)
        End Sub

#Region "Properties"

        Friend Property CustomCssClassName As String
            Get
                Return Me.m_CustomCssClassName.Value
            End Get
            Set(pValue As String)
                Me.m_CustomCssClassName.Value = pValue
            End Set
        End Property
        Private ReadOnly m_CustomCssClassName As ComponentScalarProperty(Of String)

        Friend ReadOnly Property CustomCssStyleProperties As QuabeTor.Server.Collections.ObservableList(Of QuabeTor.Server.Web.CssStyleProperty)
            Get
                Return Me.m_CustomCssStyleProperties
            End Get
        End Property
        Private ReadOnly m_CustomCssStyleProperties As ComponentListProperty(Of QuabeTor.Server.Web.CssStyleProperty)

#End Region

#region "Design"

        ''' <summary>
        ''' Replaces the base class name outright rather than combining with it.
        ''' </summary>
        Protected Overrides Function GetBoxCssClassName() As String
            Return CustomCssClassName
        End Function
        Protected Overrides Function GetBoxCustomCssStyleProperties() As QuabeTor.Server.Web.CssStylePropertyCollection
            ' Keeps the base's custom style properties and adds this control's list after them in
            ' one new collection.
            Return New QuabeTor.Server.Web.CssStylePropertyCollection(MyBase.GetBoxCustomCssStyleProperties, Me.CustomCssStyleProperties)
        End Function

#End Region

    End Class
End Namespace
