' An immutable set of table font sizes, text colors and body row height, taken from a table theme
' component. Integer.MinValue marks a font size that is not set and Color.Empty marks a color that
' is not set, and the Has… properties test for these markers. Instances are made only through the
' two shared factories, which call the private constructor. That constructor also scales the font
' sizes.
Imports System.Drawing

Namespace Connectors.QlikSense.Model

  Friend Class QsTableTheme

#Region "Properties"

    ''' <summary>
    ''' Integer.MinValue means the theme gives no header font size.
    ''' </summary>
    Friend ReadOnly Property HeaderFontSize As Integer = Integer.MinValue
    Friend ReadOnly Property HasHeaderFontSize As Boolean
      Get
        Return HeaderFontSize <> Integer.MinValue
      End Get
    End Property

    Friend ReadOnly Property HeaderTextColor As Color = Color.Empty
    Friend ReadOnly Property HasHeaderTextColor As Boolean
      Get
        Return Not HeaderTextColor.IsEmpty
      End Get
    End Property

    Friend ReadOnly Property DataFontSize As Integer = Integer.MinValue
    Friend ReadOnly Property HasDataFontSize As Boolean
      Get
        Return DataFontSize <> Integer.MinValue
      End Get
    End Property

    Friend ReadOnly Property DataTextColor As Color = Color.Empty
    Friend ReadOnly Property HasDataTextColor As Boolean
      Get
        Return Not DataTextColor.IsEmpty
      End Get
    End Property

    ''' <summary>
    ''' A body row is one text line high unless the theme sets content/rowHeight.
    ''' </summary>
    Friend ReadOnly Property BodyRowHeightLines As Integer = 1

#End Region

#Region "Constructors"

    Private Sub New(pHeaderFontSize As Integer, pHeaderTextColor As Color, pDataFontSize As Integer, pDataTextColor As Color, pBodyRowHeightLines As Integer)
      ' Sizes are divided by 1.33 and rounded by CInt, so 16 gives 12.03, which becomes 12, and 14
      ' gives 10.53, which becomes 11. The MinValue marker passes through unscaled so that
      ' HasHeaderFontSize stays False.
      Me.HeaderFontSize = If(pHeaderFontSize = Integer.MinValue, Integer.MinValue, CInt(pHeaderFontSize / 1.33))
      Me.HeaderTextColor = pHeaderTextColor
      Me.DataFontSize = If(pDataFontSize = Integer.MinValue, Integer.MinValue, CInt(pDataFontSize / 1.33))
      Me.DataTextColor = pDataTextColor
      Me.BodyRowHeightLines = pBodyRowHeightLines
    End Sub

    ''' <summary>
    ''' This gives a theme in which every Has… property is False and rows are one line high.
    ''' </summary>
    Friend Shared Function FromEmpty() As QsTableTheme
      Return New QsTableTheme(Integer.MinValue, Color.Empty, Integer.MinValue, Color.Empty, 1)
    End Function

    Friend Shared Function FromJsonObject(pObject As Json.JsonObject) As QsTableTheme
      ' An empty color string becomes Color.Empty without calling ConvertToColor. A missing
      ' rowHeight defaults to 1, and missing font sizes keep the MinValue marker.
      Return New QsTableTheme(pObject.GetInt32("header/fontSize", Integer.MinValue),
                              If(pObject.GetString("header/fontColor/color", "") = String.Empty, Color.Empty, QsAppConnector.ConvertToColor(pObject.GetString("header/fontColor/color", ""))),
                              pObject.GetInt32("content/fontSize", Integer.MinValue),
                              If(pObject.GetString("content/fontColor/color", "") = String.Empty, Color.Empty, QsAppConnector.ConvertToColor(pObject.GetString("content/fontColor/color", ""))),
                              pObject.GetInt32("content/rowHeight", 1))
    End Function

#End Region

  End Class

End Namespace
