' Exception with only a parameterless constructor, identified by its type alone.
Namespace Interop.MsPowerPoint

    Friend Class MsPowerPointTemplateOpenException : Inherits Exception

#Region "constructors"

        Public Sub New()

            MyBase.New()
        End Sub

#End Region

    End Class

End Namespace
