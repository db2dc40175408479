' Wraps one open PowerPoint presentation together with its owning application and the top-level
' window that shows it. The constructor finds that window by title and fails if none matches.
' Close marks the presentation saved before closing it, so closing does not wait on a save.
Namespace Interop.MsPowerPoint.Model

    Friend Class MsPowerPointPresentation : Inherits ComObject

#Region "fields and properties"

        Private _Application As MsPowerPointApplication = Nothing
        Private ReadOnly Property Application As MsPowerPointApplication
            Get
                Return Me._Application
            End Get
        End Property

        Friend ReadOnly Property HasUnsavedChanges As Boolean
            Get
                ' Inverts PowerPoint's Saved flag, so a successful SaveAs, which marks the
                ' presentation saved, makes this False.
                Return Not GetComProperty(Of Boolean)("Saved")
            End Get
        End Property

        Private _Window As Platform.Windows.Win32Window = Nothing
        Friend ReadOnly Property Window As Platform.Windows.Win32Window
            Get
                Return Me._Window
            End Get
        End Property

#End Region

#Region "constructors"

        Friend Sub New(pProxyObject As Object, pApplication As MsPowerPointApplication, pFileName As String)

            MyBase.New(pProxyObject, Nothing)

            Me._Application = pApplication

            'find the corresponding window
            For Each window As Platform.Windows.Win32Window In Platform.Windows.Win32Window.GetAllWindows
                ' The first window whose title contains the name wins. For a file
                ' ...\tmp1A2B.tmp.pptx the collection passes tmp1A2B.tmp, and any window title
                ' holding that text matches.
                If window.Title.Contains(pFileName) Then
                    Me._Window = window
                    Exit For
                End If
            Next

            ' Construction fails here rather than leaving Window as Nothing for the callers that
            ' read it.
            If Me.Window Is Nothing Then
                Throw New Exception("The window of the Microsoft PowerPoint presentation could not be found.")
            End If
        End Sub

#End Region

#Region "internal functions"

        ''' <summary>
        ''' Setting Saved to True first keeps PowerPoint from treating the presentation as changed,
        ''' so Close does not stop for a save prompt.
        ''' </summary>
        Friend Sub Close()

            'disable saved check
            SetComProperty("Saved", True)

            'close presentation
            InvokeComMethod("Close")

            'release presentation
            [Release]()
        End Sub

        Friend Sub SaveAs(pFilePath As String)

            InvokeComMethod("SaveAs", pFilePath)
        End Sub

#End Region

    End Class

End Namespace
