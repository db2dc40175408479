Namespace Platform.Windows

    ''' <summary>
    ''' Builds clipboard HTML data from a text template holding placeholders.
    ''' </summary>
    Friend Class ClipboardSupporter

#Region "Methods"

        ''' <summary>
        ''' Converts a given code into a code representing the html clipboard data.
        ''' </summary>
        ''' <param name="pCode"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function ConvertToHtmlData(pCode As String) As String

            ' Initialize the base template and add the source code.
            Dim returnValue As String = My.Resources.File_HtmlClipboardDataTemplate_txt
            ' The code is inserted before the offsets are computed, since they must count its
            ' UTF-8 bytes. The offset placeholders are ten characters wide, the same as the
            ' ten-digit numbers that replace them, so filling one does not shift the other.
            returnValue = returnValue.Replace("{{HtmlCode}}", pCode)

            ' Initialize the EH fragment.
            returnValue = returnValue.Replace("{{0000EH}}", System.Text.Encoding.UTF8.GetByteCount(returnValue).ToString("0000000000"))

            ' Initialize the EF fragment.
            returnValue = returnValue.Replace("{{0000EF}}", System.Text.Encoding.UTF8.GetByteCount(returnValue.Substring(0, returnValue.IndexOf("<!--EndFragment-->"))).ToString("0000000000"))

            ' Provide the output value.
            Return returnValue

        End Function

#End Region

    End Class

End Namespace
