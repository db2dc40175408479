' Wraps the PowerPoint Presentations collection. It counts open presentations and opens files into
' presentation wrappers bound to the shared application.
Namespace Interop.MsPowerPoint.Model

    Friend Class MsPowerPointPresentationCollection : Inherits ComObject

#Region "fields and properties"

        Private _Application As MsPowerPointApplication = Nothing
        Private ReadOnly Property Application As MsPowerPointApplication
            Get
                Return Me._Application
            End Get
        End Property

        ''' <summary>
        ''' Counts every presentation open in the application, not only the ones opened here. The
        ''' content class compares it with 0 to decide whether to quit.
        ''' </summary>
        Friend ReadOnly Property Count As Long
            Get
                Return GetComProperty(Of Long)("Count")
            End Get
        End Property

#End Region

#Region "constructors"

        Friend Sub New(pProxyObject As Object, pApplication As MsPowerPointApplication)

            MyBase.New(pProxyObject, Nothing)

            Me._Application = pApplication
        End Sub

#End Region

#Region "internal functions"

        Friend Function Open(pFilePath As String) As MsPowerPointPresentation

            ' The file name without its extension is passed on so the presentation can find its
            ' window by title.
            Dim presentation = New MsPowerPointPresentation(InvokeComMethod("Open", pFilePath), Me.Application, System.IO.Path.GetFileNameWithoutExtension(pFilePath))
            RegisterChildObject(presentation)

            Return presentation
        End Function

#End Region

    End Class

End Namespace
