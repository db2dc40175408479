' Immutable name and value pair for one HTTP header, as supplied through
' WebBrowser.HeaderProvider; both are set once in the constructor.
Namespace Web

    Friend Class WebBrowserHttpHeader

#Region "Properties"
        Friend ReadOnly Property Name As String = String.Empty
        Friend ReadOnly Property Value As String = String.Empty

#End Region

#Region "Constructor"
        Friend Sub New(pName As String, pValue As String)
            Me.Name = pName
            Me.Value = pValue
        End Sub

#End Region
    End Class

End Namespace
