''' <summary>
''' Marks a property for interop handling; only one is allowed per property, and it is inherited by
''' overrides. SkipComparison is fixed at construction and makes IsEqualTo ignore a plain property,
''' but it has no effect on collection properties.
''' </summary>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
Public Class InteropStructurePropertyAttribute
    Inherits Attribute

    Private _SkipComparison As Boolean = False

    Public ReadOnly Property SkipComparison As Boolean
        Get
            Return _SkipComparison
        End Get
    End Property

    ''' <summary>
    ''' Marks a property whose value belongs to one workspace.
    ''' </summary>
    Public Property IsWorkspaceScoped As Boolean = False

    Public Sub New(Optional ByVal pSkipComparison As Boolean = False)
        _SkipComparison = pSkipComparison
    End Sub
End Class
