''' <summary>
''' An entity structure that adds no members of its own to EntityStructure.
''' </summary>
Public Class FileTypeSettingsStructure
            Inherits EntityStructure

        End Class
