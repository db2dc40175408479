''' <summary>
''' Template-based report limited to XML output, whose code page defaults to UTF-8's code page,
''' 65001.
''' </summary>
Public Class XmlReportStructure
    Inherits TemplateBasedReportStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property CodePage As Integer

    Public Sub New()

        MyBase.New

        Me.CodePage = Text.Encoding.UTF8.CodePage

    End Sub

    Public Overrides Function GetSupportedFileTypes() As System.Collections.Generic.IEnumerable(Of FileType)

        Return {FileType.XmlFile}

    End Function

End Class
