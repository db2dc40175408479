''' <summary>
''' Extends the app datasource structure with Url, ApiKey and AppId strings, each tagged
''' InteropStructurePropertyAttribute(False), which the constructor starts as empty strings rather
''' than Nothing.
''' </summary>
Public Class QlikSenseBusinessAppDatasourceStructure
    Inherits QlikSenseAppDatasourceStructure

    Public Sub New()
        Me.Url = String.Empty
        Me.ApiKey = String.Empty
        Me.AppId = String.Empty
    End Sub

    <InteropStructurePropertyAttribute(False)>
    Public Property Url As String

    <InteropStructurePropertyAttribute(False)>
    Public Property ApiKey As String

    <InteropStructurePropertyAttribute(False)>
    Public Property AppId As String

End Class
