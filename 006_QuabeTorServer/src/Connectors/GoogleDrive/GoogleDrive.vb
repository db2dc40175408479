' Maps the JSON fields kind, id and name onto properties for System.Text.Json deserialization.
Imports System.Text.Json.Serialization

Namespace Connectors.GoogleDrive
  Public Class GoogleDrive
    <JsonPropertyName("kind")>
    Property Kind As String
    <JsonPropertyName("id")>
    Property Id As String
    <JsonPropertyName("name")>
    Property Name As String
  End Class
End Namespace
