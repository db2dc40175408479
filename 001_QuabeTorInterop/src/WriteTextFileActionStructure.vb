''' <summary>
''' Describes an action that writes text content to a file: FilePath and Content are expression
''' structures, Mode chooses overwrite or append and defaults to AppendToFile, and CodePage defaults
''' to the UTF-8 code page. Each of the four public properties carries
''' InteropStructureProperty(False) and only stores and returns its field. The Friend Encoding
''' property is derived rather than stored: each read calls Encoding.GetEncoding on CodePage, which
''' throws for an unsupported code page, and each write keeps only the given encoding's CodePage, so
''' any other settings of that encoding object are lost.
''' </summary>
Public Class WriteTextFileActionStructure
    Inherits ActionStructure

    Public Enum WriteMode As Byte
        OverwriteFile
        AppendToFile
    End Enum

#Region "PRIVATE FIELDS"

    Private _Mode As WriteMode = WriteMode.AppendToFile
    <InteropStructureProperty(False)>
    Public Property Mode As WriteMode
        Get
            Return _Mode
        End Get
        Set(value As WriteMode)
            _Mode = value
        End Set
    End Property

    Private _FilePath As ExpressionStructure = Nothing
    <InteropStructureProperty(False)>
    Public Property FilePath As ExpressionStructure
        Get
            Return _FilePath
        End Get
        Set(value As ExpressionStructure)
            _FilePath = value
        End Set
    End Property

    Private _CodePage As Integer = System.Text.Encoding.UTF8.CodePage
    <InteropStructureProperty(False)>
    Public Property CodePage As Integer
        Get
            Return _CodePage
        End Get
        Set(value As Integer)
            _CodePage = value
        End Set
    End Property

    Private _Content As ExpressionStructure = Nothing
    <InteropStructureProperty(False)>
    Public Property Content As ExpressionStructure
        Get
            Return _Content
        End Get
        Set(value As ExpressionStructure)
            _Content = value
        End Set
    End Property

#End Region

#Region "INTERNAL METHODS"

    Friend Property Encoding As System.Text.Encoding
        Get
            Return System.Text.Encoding.GetEncoding(CodePage)
        End Get
        Set(value As System.Text.Encoding)
            CodePage = value.CodePage
        End Set
    End Property

#End Region

End Class
