' A component entity that describes how a graphic is cropped: a cropping mode plus one amount for
' each of the four edges.
Imports QuabeTor.Server.Construction
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
Friend Class GraphicCroppingSettings
    Inherits ComponentEntity

    ''' <summary>
    ''' A new instance starts in Custom mode with all four crop amounts set to zero.
    ''' </summary>
    <EntityProperty()>
    Friend Property Mode As Data.GraphicCroppingMode = Data.GraphicCroppingMode.Custom

    <EntityProperty()>
    Friend Property CustomTopCrop As Integer = 0

    <EntityProperty()>
    Friend Property CustomBottomCrop As Integer = 0

    <EntityProperty()>
    Friend Property CustomLeftCrop As Integer = 0

    <EntityProperty()>
    Friend Property CustomRightCrop As Integer = 0

End Class
End Namespace
