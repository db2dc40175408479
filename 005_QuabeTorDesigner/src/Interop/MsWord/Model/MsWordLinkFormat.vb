' Wraps a Word LinkFormat. EmbedPictures uses it in a fixed order: set SavePictureWithDocument,
' call Update, then call BreakLink.
Namespace Interop.MsWord.Model

    Friend Class MsWordLinkFormat : Inherits ComObject

#Region "fields and properties"

        Friend Property SavePictureWithDocument As Boolean
            Get
                Return GetComProperty(Of Boolean)("SavePictureWithDocument")
            End Get
            Set(value As Boolean)
                SetComProperty("SavePictureWithDocument", value)
            End Set
        End Property

#End Region

#Region "constructors"

        Friend Sub New(pProxyObject As Object)

            MyBase.New(pProxyObject, Nothing)
        End Sub

#End Region

#Region "internal functions"

        Friend Sub Update()

            InvokeComMethod("Update")
        End Sub

        Friend Sub BreakLink()

            ' After this call the shape no longer refers to its source file.
            InvokeComMethod("BreakLink")
        End Sub

#End Region

    End Class

End Namespace
