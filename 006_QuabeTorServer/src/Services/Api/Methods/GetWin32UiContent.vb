Imports System.Text
Imports QuabeTor.Server.Platform.Windows
Imports QuabeTor.Server.Runtime.RuntimeContext
Imports QuabeTor.Interop
Imports QuabeTor.Server.Http

Namespace Services.Api.Methods

    ''' <summary>
    ''' Represents the "GetWin32UiContent" API method. This method is used to get native Win32 UI (user interface) elements.
    ''' </summary>
    Friend Class GetWin32UiContent

        Inherits ApiMethod

        '*************************************************************************************************************************
        '* Main
        '*************************************************************************************************************************

#Region "Main"

        ''' <see cref="ApiMethod.RequiredHttpRequestMethod" />
        Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        ''' <param name="pRequest">HTTP request.</param>
        Friend Sub New(pRequest As HttpRequest)

            MyBase.New(pRequest)

        End Sub

#End Region

        '*************************************************************************************************************************
        '* API Method members
        '*************************************************************************************************************************

#Region "API Method members"

        ''' <see cref="ApiMethod.Execute" />
        Friend Overrides Function Execute() As IInteropObject

            Dim Output As New StringBuilder

            ' ProcessId goes through Convert.ToInt32. Non-numeric text throws FormatException, and
            ' values outside the Int32 range throw OverflowException.
            Me.ValidateParameters(ApiMethod.ParameterValidationType.All, "ProcessId")

            ' Each top-level window starts at depth 0. A process without windows yields an empty
            ' string.
            For Each Win32Window As Win32Window In Win32Supporter.GetProcessWindows(Convert.ToInt32(Request.Parameters("ProcessId")))

                AppendWindow(Output, Win32Window, 0)

            Next

            Return New StringStructure(Output.ToString)

        End Function

        ''' <summary>
        ''' Appends a window to a <see cref="StringBuilder" /> object.
        ''' </summary>
        ''' <param name="pWriter">Target writer.</param>
        ''' <param name="pWindow">Window to append.</param>
        ''' <param name="pIndent">Indent.</param>
        Private Sub AppendWindow(pWriter As StringBuilder, pWindow As Win32Window, pIndent As Integer)

            With pWriter

                .AppendLine($"{New String(Chr(9), pIndent)}BEGIN WINDOW '{pWindow.GetTitle()}'")

                ' Children are written recursively between the parent's BEGIN and END lines, one
                ' tab deeper per level. For example: "BEGIN WINDOW 'Main'", then tab "BEGIN WINDOW
                ' 'OK'", tab "END WINDOW", then "END WINDOW". Recursion depth equals the window
                ' nesting depth.
                For Each ChildWindow In pWindow.GetChildWindows()

                    AppendWindow(pWriter, ChildWindow, pIndent + 1)

                Next

                .AppendLine($"{New String(Chr(9), pIndent)}END WINDOW")

            End With

        End Sub

#End Region

    End Class

End Namespace
