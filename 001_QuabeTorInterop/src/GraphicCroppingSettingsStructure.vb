''' <summary>
''' Cropping settings for a graphic: a mode that defaults to DoNotCrop, and four integer custom crop
''' amounts for the top, bottom, left and right edges, each starting at zero.
''' </summary>
Public Class GraphicCroppingSettingsStructure
            Inherits EntityStructure

            <InteropStructureProperty(False)> Public Property Mode As GraphicCroppingMode = GraphicCroppingMode.DoNotCrop
            <InteropStructureProperty(False)> Public Property CustomTopCrop As Integer = 0
            <InteropStructureProperty(False)> Public Property CustomBottomCrop As Integer = 0
            <InteropStructureProperty(False)> Public Property CustomLeftCrop As Integer = 0
            <InteropStructureProperty(False)> Public Property CustomRightCrop As Integer = 0

        End Class
