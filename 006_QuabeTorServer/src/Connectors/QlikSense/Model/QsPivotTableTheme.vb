' Holds the header and content font sizes and text colors of a table theme, built only through
' FromJsonObject or FromEmpty. Each value has its own marker for "not set": Int32.MinValue for
' sizes and Color.Empty for colors. The matching Has... property tests for that marker, so callers
' can fall back to their own defaults.
Imports System.Drawing
Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model
  Friend Class QsPivotTableTheme
    
    Private _HeaderFontSize As System.Int32 = System.Int32.MinValue
    
    Private _HeaderTextColor As System.Drawing.Color = System.Drawing.Color.Empty
    
    Private _DataFontSize As System.Int32 = System.Int32.MinValue
    
    Private _DataTextColor As System.Drawing.Color = System.Drawing.Color.Empty
    
    Friend ReadOnly Property HeaderFontSize() As System.Int32
      Get
        Return Me._HeaderFontSize
      End Get
    End Property
    
    Friend ReadOnly Property HasHeaderFontSize() As System.Boolean
      Get
        If (Me.HeaderFontSize = System.Int32.MinValue) Then
          Return False
        End If

        Return True
      End Get
    End Property
    
    Friend ReadOnly Property HeaderTextColor() As System.Drawing.Color
      Get
        Return Me._HeaderTextColor
      End Get
    End Property
    
    Friend ReadOnly Property HasHeaderTextColor() As System.Boolean
      Get
        If (Me.HeaderTextColor.IsEmpty = True) Then
          Return False
        End If

        Return True
      End Get
    End Property
    
    Friend ReadOnly Property DataFontSize() As System.Int32
      Get
        Return Me._DataFontSize
      End Get
    End Property
    
    Friend ReadOnly Property HasDataFontSize() As System.Boolean
      Get
        If (Me.DataFontSize = System.Int32.MinValue) Then
          Return False
        End If

        Return True
      End Get
    End Property
    
    Friend ReadOnly Property DataTextColor() As System.Drawing.Color
      Get
        Return Me._DataTextColor
      End Get
    End Property
    
    Friend ReadOnly Property HasDataTextColor() As System.Boolean
      Get
        If (Me.DataTextColor.IsEmpty = True) Then
          Return False
        End If

        Return True
      End Get
    End Property
    
    Private Sub New(pHeaderFontSize As System.Int32, pHeaderTextColor As Color, pDataFontSize As System.Int32, pDataTextColor As Color)
      MyBase.New
      ' The MinValue marker passes through untouched. Any other size is divided by 1.33 and the
      ' Double result is converted back to Int32 by rounding to the nearest whole number, so 16
      ' becomes 12 (16 / 1.33 ≈ 12.03) and 20 becomes 15 (≈ 15.04).
      Me._HeaderFontSize = If(pHeaderFontSize = System.Int32.MinValue, System.Int32.MinValue, (pHeaderFontSize / 1.33))
      Me._HeaderTextColor = pHeaderTextColor
      Me._DataFontSize = If(pDataFontSize = System.Int32.MinValue, System.Int32.MinValue, (pDataFontSize / 1.33))
      Me._DataTextColor = pDataTextColor
    End Sub
    
    ''' <summary>
    ''' Produces a theme with every value unset, so all four Has... properties return False.
    ''' </summary>
    Friend Shared Function FromEmpty() As QsPivotTableTheme
      Return New QsPivotTableTheme(System.Int32.MinValue, System.Drawing.Color.Empty, System.Int32.MinValue, System.Drawing.Color.Empty)
    End Function
    
    ''' <summary>
    ''' Reads sizes from "header/fontSize" and "content/fontSize", and colors from
    ''' "header/fontColor/color" and "content/fontColor/color". A missing size keeps the MinValue
    ''' marker. A missing or empty color string yields Color.Empty without calling
    ''' QsAppConnector.ConvertToColor, which is only given non-empty strings.
    ''' </summary>
    Friend Shared Function FromJsonObject(pObject As JsonObject) As QsPivotTableTheme
      Return New QsPivotTableTheme(pObject.GetInt32("header/fontSize", System.Int32.MinValue), If(pObject.GetString("header/fontColor/color", "") = System.String.Empty, System.Drawing.Color.Empty, QsAppConnector.ConvertToColor(pObject.GetString("header/fontColor/color", ""))), pObject.GetInt32("content/fontSize", System.Int32.MinValue), If(pObject.GetString("content/fontColor/color", "") = System.String.Empty, System.Drawing.Color.Empty, QsAppConnector.ConvertToColor(pObject.GetString("content/fontColor/color", ""))))
    End Function
  End Class
End Namespace
