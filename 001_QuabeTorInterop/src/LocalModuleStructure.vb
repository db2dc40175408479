''' <summary>
''' Entity exposing its Name and Code through IModule; both are marked for serialization and
''' IsEqualTo. Both start as empty strings, so a JSON object lacking either key leaves it empty
''' rather than Nothing.
''' </summary>
Public Class LocalModuleStructure
    Inherits EntityStructure
    Implements IModule

    Public Sub New()
        Me.Name = String.Empty
        Me.Code = String.Empty
    End Sub

    Private _Name As String
    <InteropStructurePropertyAttribute(False)> _
    Public Property Name() As String Implements IModule.Name
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Private _Code As String
    <InteropStructurePropertyAttribute(False)> _
    Public Property Code() As String Implements IModule.Code
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
        End Set
    End Property
End Class
