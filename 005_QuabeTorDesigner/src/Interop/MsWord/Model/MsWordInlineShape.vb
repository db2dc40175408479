' Wraps one Word inline shape and exposes its type, its size and its link settings. EmbedPictures
' uses these to capture a linked picture's size, embed the picture and restore the size.
Namespace Interop.MsWord.Model

    Friend Class MsWordInlineShape : Inherits ComObject

#Region "fields and properties"

        Private m_LinkFormat As MsWordLinkFormat = Nothing

        Friend ReadOnly Property Type As MsWordInlineShapeType
            Get
                ' The COM Type value is read as a Byte and then cast to the inline-shape type
                ' enum.
                Return CType(GetComProperty(Of Byte)("Type"), MsWordInlineShapeType)
            End Get
        End Property

        Friend Property Width As Long
            Get
                Return GetComProperty(Of Long)("Width")
            End Get
            Set(value As Long)
                SetComProperty("Width", value)
            End Set
        End Property

        Friend Property Height As Long
            Get
                Return GetComProperty(Of Long)("Height")
            End Get
            Set(value As Long)
                SetComProperty("Height", value)
            End Set
        End Property
        Friend ReadOnly Property LinkFormat As MsWordLinkFormat
            Get
                ' The LinkFormat wrapper is created on first access and reused. Setting
                ' SavePictureWithDocument, Update and BreakLink on one shape therefore all go
                ' through the same wrapper.
                If Me.m_LinkFormat Is Nothing Then
                    Me.m_LinkFormat = New MsWordLinkFormat(GetComProperty(Of Object)("LinkFormat"))
                    RegisterChildObject(Me.m_LinkFormat)
                End If

                Return Me.m_LinkFormat
            End Get
        End Property

#End Region

#Region "constructors"

        Friend Sub New(pProxyObject As Object)

            MyBase.New(pProxyObject, Nothing)
        End Sub

#End Region

    End Class

End Namespace
