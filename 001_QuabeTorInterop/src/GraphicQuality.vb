''' <summary>
''' Short-backed graphic quality levels with explicit values that rise from 50 for VeryLow to 400
''' for UltraHigh, with Normal at 100.
''' </summary>
Public Enum GraphicQuality As Short
    VeryLow = 50
    Low = 75
    Normal = 100
    High = 150
    VeryHigh = 200
    UltraHigh = 400
End Enum
