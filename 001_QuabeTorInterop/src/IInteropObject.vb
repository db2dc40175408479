''' <summary>
''' Contract for interop objects that can serialize themselves to a string.
''' </summary>
Public Interface IInteropObject
    Function Serialize() As String
End Interface
