''' <summary>
''' Each password has its own flag. The flag and the string are set independently, so a set flag
''' with an empty password, or the reverse, can be represented.
''' </summary>
Public Class AdobePdfDocumentFileTypeSettingsStructure
    Inherits FileTypeSettingsStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Flag that indicates if the document is protected by a user password.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property HasUserPassword As Boolean = False
    ''' <summary>
    ''' The user password.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property UserPassword As String = String.Empty
    ''' <summary>
    ''' Flag that indicates if the document is protected by an owner password.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property HasOwnerPassword As Boolean = False
    ''' <summary>
    ''' The owner password.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property OwnerPassword As String = String.Empty
#End Region
End Class
