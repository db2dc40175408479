' Wraps one PowerPoint application shared by all callers through a static instance.
' GetOrCreateInstance creates it on first use and reuses it afterwards. Close quits it and clears
' the shared reference, so the next request starts a fresh application. The Presentations
' collection is created on first access and registered as a child only once.
Namespace Interop.MsPowerPoint.Model

    Friend Class MsPowerPointApplication : Inherits ComObject

#Region "fields and properties"

        ' ReSharper disable once InconsistentNaming
        Private m_Presentations As MsPowerPointPresentationCollection

        Friend ReadOnly Property Presentations As MsPowerPointPresentationCollection
            Get
                If Me.m_Presentations Is Nothing Then
                    Me.m_Presentations = New MsPowerPointPresentationCollection(GetComProperty(Of Object)("Presentations"), Me)
                    RegisterChildObject(Me.m_Presentations)
                End If

                Return Me.m_Presentations
            End Get
        End Property

        ''' <summary>
        ''' Shared slot that GetOrCreateInstance fills and Close resets to Nothing.
        ''' </summary>
        Private Shared Property Instance As MsPowerPointApplication = Nothing

#End Region

#Region "constructors"

        Friend Sub New()
            MyBase.New(CreateProxyObject())
        End Sub

        ''' <summary>
        ''' PowerPoint serves all callers from one process, so a PowerPoint that is already running
        ''' is refused before the instance is created.
        ''' </summary>
        Private Shared Function CreateProxyObject() As Object
            ' This check runs only when no shared instance exists yet. A later caller reuses the
            ' running instance instead of being refused because of PowerPoint's own POWERPNT
            ' process.
            If Process.GetProcessesByName("POWERPNT").Length > 0 Then Throw New MsPowerPointInstanceRunningException()

            Return Activator.CreateInstance(GetTypeFromProgID("PowerPoint.Application"))
        End Function

#End Region

#Region "internal functions"

        Friend Sub Close()

            'quit application
            InvokeComMethod("Quit")

            'release instance
            [Release]()
            Instance = Nothing
        End Sub

        ''' <summary>
        ''' Declared without a return type, so it returns Object and callers cast the result to
        ''' MsPowerPointApplication.
        ''' </summary>
        Friend Shared Function GetOrCreateInstance()

            If Instance Is Nothing Then
                Instance = New MsPowerPointApplication
            End If

            Return Instance
        End Function

#End Region

    End Class

End Namespace
