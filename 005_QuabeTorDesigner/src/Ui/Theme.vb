' Builds a name-to-value map from an XML string. Each Setting element directly under the root adds
' its Name and Value attributes, and all other nodes are ignored.
Imports System.Collections.Generic
Imports System.Xml

Namespace Ui
    Friend Class Theme
        Friend Sub New(pContent As String)
            Dim xml As XmlDocument = New XmlDocument()

            ' Malformed XML raises XmlException here, before any setting is read.
            xml.LoadXml(pContent)

            For Each node As XmlNode In xml.DocumentElement.ChildNodes
                If node.NodeType = XmlNodeType.Element Then
                    Dim element As XmlElement = node
                    Select Case element.Name
                        Case "Setting"
                            ' A repeated Name makes Dictionary.Add throw ArgumentException, so
                            ' setting names must be unique.
                            Settings.Add(element.GetAttribute("Name"), element.GetAttribute("Value"))
                    End Select
                End If
            Next
        End Sub

        Private _Settings As New Dictionary(Of String, String)
        Friend ReadOnly Property Settings As Dictionary(Of String, String)
            Get
                Return _Settings
            End Get
        End Property
    End Class
End Namespace
