''' <summary>
''' Root entity carrying a language Code and Name, both serialized and compared by IsEqualTo. The
''' constructor sets both to empty strings, so keys missing from JSON leave them empty rather than
''' Nothing.
''' </summary>
Public Class LanguageStructure
    Inherits RootEntityStructure

    Public Sub New()
        Me.Code = String.Empty
        Me.Name = String.Empty
    End Sub

    Private _Code As String
    <InteropStructurePropertyAttribute(False)> _
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
        End Set
    End Property

    Private _Name As String
    <InteropStructurePropertyAttribute(False)> _
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property
End Class
