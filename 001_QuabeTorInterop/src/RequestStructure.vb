''' <summary>
''' Base for user requests, tracking whether processing happened and a planned UTC run time
''' defaulting to the moment of construction.
''' </summary>
Public MustInherit Class RequestStructure
    Inherits RootEntityStructure

    Protected Sub New()
    End Sub

    <InteropStructureProperty(False)>
    Public Property User As UserStructure = Nothing

    <InteropStructureProperty(False)>
    Public Property HasBeenProcessed As Boolean = False

    <InteropStructureProperty(False)>
    Public Property PlannedExecutionDateTimeUtc As Date = Date.UtcNow
End Class
