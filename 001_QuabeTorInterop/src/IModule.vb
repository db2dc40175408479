''' <summary>
''' Contract for a named module that holds code text, with both exposed as read-write string
''' properties.
''' </summary>
Public Interface IModule

#Region "METHODS"

    Property Name As String
    Property Code As String

#End Region

End Interface
