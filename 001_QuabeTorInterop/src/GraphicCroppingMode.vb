''' <summary>
''' Byte-backed cropping choice for graphics: no cropping, custom cropping, or automatic cropping.
''' </summary>
Public Enum GraphicCroppingMode As Byte
    DoNotCrop
    Custom
    Automatic
End Enum
