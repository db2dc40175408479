''' <summary>
''' Abstract base for authorization entries; each one carries the user container it applies to.
''' </summary>
Public MustInherit Class AuthorizationStructure
    Inherits WorkspaceEntityStructure

#Region "Constructors"
    ''' <summary>
    ''' Protected, so only derived types can construct it.
    ''' </summary>
    Protected Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The user container.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property UserContainer As UserContainerStructure = Nothing
#End Region
End Class
