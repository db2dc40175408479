Imports QuabeTor.Designer.Platform
Imports System.Runtime.InteropServices

Namespace Interop.MsWord.Model

    ''' <summary>
    ''' Starts its own Word instance and finds its main window by the position set below.
    ''' </summary>
    Friend Class MsWordApplication : Inherits ComObject

#Region "fields and properties"

        ' ReSharper disable once InconsistentNaming
        Private m_DocumentCollection As MsWordDocumentCollection = Nothing

        Friend ReadOnly Property Documents As MsWordDocumentCollection
            Get
                If Me.m_DocumentCollection Is Nothing Then
                    Me.m_DocumentCollection = New MsWordDocumentCollection(GetComProperty(Of Object)("Documents"))
                    RegisterChildObject(Me.m_DocumentCollection)
                End If

                Return Me.m_DocumentCollection
            End Get
        End Property

        Private _Window As Windows.Win32Window = Nothing
        Friend ReadOnly Property Window As Windows.Win32Window
            Get
                Return Me._Window
            End Get
        End Property

#End Region

#Region "constructors"

        Friend Sub New()

            MyBase.New(GetTypeFromProgID("Word.Application"), "Quit")

            'position ms word document in the top left hand corner (out of the screen)
            Dim rnd As New Random
            ' A random offset in points makes this window's position unlikely to match another
            ' Word window.
            SetComProperty("Left", -1 * rnd.Next(9000, 10000))
            rnd = Nothing

            'make the MS Word document visible
            SetComProperty("Visible", True)

            '(re)find the Word window
            Dim processes As Process() = Process.GetProcessesByName("WINWORD")

            For Each process As Process In processes

                ' Processes with no main window, such as hidden instances, cannot be matched.
                If process.MainWindowHandle = IntPtr.Zero Then
                    Continue For
                End If

                ' Left is in points, and at 96 DPI one pixel is 0.75 point. Example: Left -9500 at
                ' 144 DPI gives -9500 * 1.5 / 0.75 = -19000 pixels. A gap under 5 pixels counts as
                ' a match.
                If Math.Abs(Windows.Win32Window.GetPosition(CInt(process.MainWindowHandle)).Left - CType(Windows.Win32Window.GetDpiForWindow(process.MainWindowHandle), Decimal) / 96 * GetComProperty(Of Integer)("Left") / 0.75D) < 5 Then

                    Me._Window = New Windows.Win32Window(process.MainWindowHandle)
                    Exit For
                End If
            Next

            ' No Word process runs where Word is a stand-in in this process (Mono): its window is
            ' the one titled for Word.
            If processes.Length = 0 Then Me._Window = Windows.Win32Window.GetAllWindows.FirstOrDefault(Function(q) q.Title.EndsWith("Word"))

            If Me.Window Is Nothing Then
                Close()
                Throw New Exception("The window of the Microsoft Word Application could not be determined.")
            End If
        End Sub

#End Region

#Region "internal functions"

        ''' <summary>
        ''' Quit with 0 closes Word without saving changes.
        ''' </summary>
        Friend Sub Close()

            'quit application
            InvokeComMethod("Quit", 0)

            'release instance
            [Release]()
        End Sub

#End Region

    End Class

End Namespace
