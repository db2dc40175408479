' Reads a pivot table's formatting settings out of its Layout JSON. Most settings come as a pair:
' a Has… flag that says whether the setting is present, and a property that returns its value.
' Every getter walks Layout's "components" array and picks the entry whose "key" is "general" (the
' table background) or "theme" (headers, values, totals and grid), then reads a slash-separated
' path from that entry. Colors go through QsAppConnector.ConvertToColor, font families are cut to
' their first name, and font sizes lose "px" before integer conversion. Nothing is cached, so
' every read rescans the array, and a missing setting falls back to Color.Empty, an empty string,
' 12, 1 or False.
Imports System.Drawing
Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model
''' <summary>
''' Takes Layout and its construction from QsVisualization and adds only read-only getters. It
''' declares no fields, so every value is worked out again from Layout on each read.
''' </summary>
Friend Class QsSnPivotTable
  Inherits QsVisualization

#Region "Background Color"

  ''' <summary>
  ''' True as soon as any "general" component has a bgColor property, whatever that property holds.
  ''' It does not look at useColorExpression, so it can be True while BackgroundColor returns
  ''' Color.Empty because the only bgColor is driven by an expression.
  ''' </summary>
  Friend ReadOnly Property HasBackgroundColor As Boolean
    Get
      ' The default is an empty JsonArray, so when Layout has no "components" the loop runs zero
      ' times and the getter falls through to False instead of failing; every getter below follows
      ' the same pattern.
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "general" AndAlso Node.AsObject.HasProperty("bgColor") Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property BackgroundColor As Color
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "general" AndAlso Node.AsObject.HasProperty("bgColor") Then
          ' When useColorExpression is True, Continue For skips this component and the search
          ' moves on to any later "general" component. Only a bgColor whose flag is False or
          ' absent reaches the conversion.
          If Node.GetBoolean("bgColor/useColorExpression", False) Then
            Continue For
          Else
            ' If the nested color path is missing, ConvertToColor receives the empty-string
            ' default.
            Return QsAppConnector.ConvertToColor(Node.GetString("bgColor/color/color", ""))
          End If
        End If
      Next

      ' Reached when no "general" component has a usable fixed bgColor, including the case where
      ' every one of them uses an expression.
      Return Color.Empty
    End Get
  End Property

#End Region

#Region "Dimensions"

#Region "Header"

#Region "Font"

  ''' <summary>
  ''' Decides on the first "theme" component only. If header/fontFamily there is empty or missing,
  ''' the result is False even when a later theme component has a value. DimensionHeaderFont also
  ''' reads only the first theme component, so the two agree.
  ''' </summary>
  Friend ReadOnly Property HasDimensionHeaderFont As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          If Node.GetString("header/fontFamily", "") = String.Empty Then
            Return False
          Else
            Return True
          End If
        End If
      Next

      Return False
    End Get
  End Property


  Friend ReadOnly Property DimensionHeaderFont As String
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          ' Only the first name of a comma-separated family list is kept, trimmed: "Open Sans,
          ' Arial, sans-serif" gives "Open Sans". An empty value splits into one empty element, so
          ' the result is an empty string rather than an error.
          Return Node.GetString("header/fontFamily", "").Split(CChar(",")).First.Trim
        End If
      Next

      ' Reached only when there is no theme component at all, because the first one always returns
      ' from inside the loop.
      Return String.Empty
    End Get
  End Property

#End Region

#Region "Size"

  ''' <summary>
  ''' Like the header font check, this looks only at the first theme component, which is also the
  ''' component DimensionHeaderFontSize converts.
  ''' </summary>
  Friend ReadOnly Property HasDimensionHeaderFontSize As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          If Node.GetString("header/fontSize", "") = String.Empty Then
            Return False
          Else
            Return True
          End If
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property DimensionHeaderFontSize As Integer
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          ' Only the "px" suffix is removed, so "14px" becomes 14. Convert.ToInt32 throws a
          ' FormatException on an empty string or on a value such as "14.5".
          ' HasDimensionHeaderFontSize tests this same first theme component, so it is True
          ' exactly when this line gets a non-empty string.
          Return Convert.ToInt32(Node.GetString("header/fontSize", "").Replace("px", String.Empty))
        End If
      Next

      ' The fallback of 12 applies only when there is no theme component; a theme component with
      ' an empty fontSize reaches Convert.ToInt32 instead.
      Return 12
    End Get
  End Property

#End Region

#Region "Style"

#Region "Bold"

  ''' <summary>
  ''' Unlike the font and size checks, the style flags scan every theme component and every entry of
  ''' header/fontStyle, so "bold" anywhere makes this True. The match is exact and case-sensitive:
  ''' ["italic","bold"] gives True, ["Bold"] gives False.
  ''' </summary>
  Friend ReadOnly Property IsDimensionHeaderBold As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          ' A missing fontStyle array defaults to empty, so that theme component adds nothing and
          ' the search goes on.
          For Each StyleNode In Node.GetArray("header/fontStyle", New JsonArray(New JsonNode() {}))
            If StyleNode.GetString = "bold" Then
              Return True
            End If
          Next
        End If
      Next

      Return False
    End Get
  End Property

#End Region

#Region "Italic"

  ''' <summary>
  ''' Same scan as IsDimensionHeaderBold but matching the entry "italic". The three style flags read
  ''' one shared array, so a single header can be bold, italic and underlined together.
  ''' </summary>
  Friend ReadOnly Property IsDimensionHeaderItalic As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          For Each StyleNode In Node.GetArray("header/fontStyle", New JsonArray(New JsonNode() {}))
            If StyleNode.GetString = "italic" Then
              Return True
            End If
          Next
        End If
      Next

      Return False
    End Get
  End Property

#End Region

#Region "Underline"

  ''' <summary>
  ''' Same scan again, matching "underline". With no theme component, or no fontStyle array in any
  ''' of them, the result is False.
  ''' </summary>
  Friend ReadOnly Property IsDimensionHeaderUnderlined As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          For Each StyleNode In Node.GetArray("header/fontStyle", New JsonArray(New JsonNode() {}))
            If StyleNode.GetString = "underline" Then
              Return True
            End If
          Next
        End If
      Next

      Return False
    End Get
  End Property

#End Region

#End Region

#Region "Text Color"

  ''' <summary>
  ''' Looks for the first theme component with a non-empty header/fontColor/color. Unlike the font
  ''' checks, an empty first theme component does not hide a color in a later one.
  ''' </summary>
  Friend ReadOnly Property HasDimensionHeaderTextColor As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("header/fontColor/color", "") <> String.Empty Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property DimensionHeaderTextColor As Color
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("header/fontColor/color", "") <> String.Empty Then
          ' The condition matches HasDimensionHeaderTextColor, so both pick the same component.
          ' The path is read twice, once to test it and once to convert it.
          Return QsAppConnector.ConvertToColor(Node.GetString("header/fontColor/color", ""))
        End If
      Next

      Return Color.Empty
    End Get
  End Property

#End Region

#Region "Background Color"

  ''' <summary>
  ''' True when any theme component has a non-empty header/background/color; it scans past
  ''' components where that path is empty.
  ''' </summary>
  Friend ReadOnly Property HasDimensionHeaderBackgroundColor As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("header/background/color", "") <> String.Empty Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property DimensionHeaderBackgroundColor As Color
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("header/background/color", "") <> String.Empty Then
          ' Converts the first non-empty header background color found, the one
          ' HasDimensionHeaderBackgroundColor reports on; otherwise the result is Color.Empty.
          Return QsAppConnector.ConvertToColor(Node.GetString("header/background/color", ""))
        End If
      Next

      Return Color.Empty
    End Get
  End Property

#End Region

#End Region

#Region "Value"

#Region "Font"

  Friend ReadOnly Property HasDimensionValueFont As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        ' For dimension values the test sits in the loop condition, so an empty first theme
        ' component is skipped and a later non-empty one counts. Header font checks stop at the
        ' first theme component instead.
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("dimensionValues/fontFamily", "") <> String.Empty Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property DimensionValueFont As String
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("dimensionValues/fontFamily", "") <> String.Empty Then
          ' Same first-name cut as the header font, applied to the first theme component with a
          ' non-empty dimensionValues/fontFamily, so Has and value agree.
          Return Node.GetString("dimensionValues/fontFamily", "").Split(CChar(",")).First.Trim
        End If
      Next

      Return String.Empty
    End Get
  End Property

#End Region

#Region "Size"

  ''' <summary>
  ''' Decides on the first theme component only, while DimensionValueFontSize skips empty ones. With
  ''' two theme components, the first empty and the second "16px", this returns False while
  ''' DimensionValueFontSize returns 16.
  ''' </summary>
  Friend ReadOnly Property HasDimensionValueFontSize As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          If Node.GetString("dimensionValues/fontSize", "") = String.Empty Then
            Return False
          Else
            Return True
          End If
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property DimensionValueFontSize As Integer
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("dimensionValues/fontSize", "") <> String.Empty Then
          ' Conversion is reached only for a non-empty string, so an empty size cannot throw here;
          ' "18px" becomes 18. A non-integer value such as "18.5px" still throws.
          Return Convert.ToInt32(Node.GetString("dimensionValues/fontSize", "").Replace("px", String.Empty))
        End If
      Next

      ' Returned when no theme component has a non-empty dimensionValues/fontSize.
      Return 12
    End Get
  End Property

#End Region

#Region "Style"

#Region "Bold"

  Friend ReadOnly Property IsDimensionValueBold As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          ' The dimension-value styles come from dimensionValues/fontStyle, separate from the
          ' header's array, so headers and values can differ.
          For Each StyleNode In Node.GetArray("dimensionValues/fontStyle", New JsonArray(New JsonNode() {}))
            If StyleNode.GetString = "bold" Then
              Return True
            End If
          Next
        End If
      Next

      Return False
    End Get
  End Property

#End Region

#Region "Italic"


  ''' <summary>
  ''' Exact, case-sensitive match on "italic" across every theme component's
  ''' dimensionValues/fontStyle.
  ''' </summary>
  Friend ReadOnly Property IsDimensionValueItalic As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          For Each StyleNode In Node.GetArray("dimensionValues/fontStyle", New JsonArray(New JsonNode() {}))
            If StyleNode.GetString = "italic" Then
              Return True
            End If
          Next
        End If
      Next

      Return False
    End Get
  End Property

#End Region

#Region "Underline"

  ''' <summary>
  ''' Exact match on "underline"; a missing array counts as empty.
  ''' </summary>
  Friend ReadOnly Property IsDimensionValueUnderlined As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          For Each StyleNode In Node.GetArray("dimensionValues/fontStyle", New JsonArray(New JsonNode() {}))
            If StyleNode.GetString = "underline" Then
              Return True
            End If
          Next
        End If
      Next

      Return False
    End Get
  End Property

#End Region

#End Region

#Region "Text Color"

  Friend ReadOnly Property HasDimensionValueTextColor As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        ' First theme component with a non-empty dimensionValues/fontColor/color wins, and later
        ' ones are ignored.
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("dimensionValues/fontColor/color", "") <> String.Empty Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property DimensionValueTextColor As Color
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("dimensionValues/fontColor/color", "") <> String.Empty Then
          ' Same condition as HasDimensionValueTextColor, so the converted color comes from the
          ' component that flag found.
          Return QsAppConnector.ConvertToColor(Node.GetString("dimensionValues/fontColor/color", ""))
        End If
      Next

      Return Color.Empty
    End Get
  End Property

#End Region

#Region "Background Color"

  Friend ReadOnly Property HasDimensionValueBackgroundColor As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        ' Skips theme components whose dimensionValues/background/color is empty or missing.
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("dimensionValues/background/color", "") <> String.Empty Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property DimensionValueBackgroundColor As Color
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("dimensionValues/background/color", "") <> String.Empty Then
          ' Converts the background color of the first theme component that passes the same test
          ' as HasDimensionValueBackgroundColor.
          Return QsAppConnector.ConvertToColor(Node.GetString("dimensionValues/background/color", ""))
        End If
      Next

      Return Color.Empty
    End Get
  End Property

#End Region

#End Region

#End Region

#Region "Measures"

#Region "Header"

#Region "Font"

  Friend ReadOnly Property HasMeasureHeaderFont As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        ' Measure headers read measureLabels, and this check skips empty theme components like the
        ' dimension-value font check does.
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("measureLabels/fontFamily", "") <> String.Empty Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property MeasureHeaderFont As String
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("measureLabels/fontFamily", "") <> String.Empty Then
          ' Returns the first family name from measureLabels/fontFamily, trimmed of spaces.
          Return Node.GetString("measureLabels/fontFamily", "").Split(CChar(",")).First.Trim
        End If
      Next

      Return String.Empty
    End Get
  End Property

#End Region

#Region "Size"

  ''' <summary>
  ''' Looks only at the first theme component, the same one MeasureHeaderFontSize converts.
  ''' </summary>
  Friend ReadOnly Property HasMeasureHeaderFontSize As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          If Node.GetString("measureLabels/fontSize", "") = String.Empty Then
            Return False
          Else
            Return True
          End If
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property MeasureHeaderFontSize As Integer
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          ' There is no non-empty test here: the first theme component's measureLabels/fontSize
          ' goes straight to Convert.ToInt32 after "px" is removed. "13px" gives 13, and an empty
          ' value throws, so this agrees with HasMeasureHeaderFontSize only when read after it
          ' returns True.
          Return Convert.ToInt32(Node.GetString("measureLabels/fontSize", "").Replace("px", String.Empty))
        End If
      Next

      ' Fallback used only when the Layout has no theme component.
      Return 12
    End Get
  End Property

#End Region

#Region "Style"

#Region "Bold"

  Friend ReadOnly Property IsMeasureHeaderBold As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          ' Any "bold" entry in measureLabels/fontStyle across all theme components makes this
          ' True.
          For Each StyleNode In Node.GetArray("measureLabels/fontStyle", New JsonArray(New JsonNode() {}))
            If StyleNode.GetString = "bold" Then
              Return True
            End If
          Next
        End If
      Next

      Return False
    End Get
  End Property

#End Region

#Region "Italic"

  Friend ReadOnly Property IsMeasureHeaderItalic As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          ' Matches "italic" exactly in measureLabels/fontStyle.
          For Each StyleNode In Node.GetArray("measureLabels/fontStyle", New JsonArray(New JsonNode() {}))
            If StyleNode.GetString = "italic" Then
              Return True
            End If
          Next
        End If
      Next

      Return False
    End Get
  End Property

#End Region

#Region "Underline"

  Friend ReadOnly Property IsMeasureHeaderUnderlined As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          ' Matches "underline" exactly in measureLabels/fontStyle.
          For Each StyleNode In Node.GetArray("measureLabels/fontStyle", New JsonArray(New JsonNode() {}))
            If StyleNode.GetString = "underline" Then
              Return True
            End If
          Next
        End If
      Next

      Return False
    End Get
  End Property

#End Region

#End Region

#Region "Text Color"

  Friend ReadOnly Property HasMeasureHeaderTextColor As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        ' True when some theme component has a non-empty measureLabels/fontColor/color.
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("measureLabels/fontColor/color", "") <> String.Empty Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property MeasureHeaderTextColor As Color
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("measureLabels/fontColor/color", "") <> String.Empty Then
          ' Uses the same test as HasMeasureHeaderTextColor before converting, so Color.Empty
          ' comes back only when that flag is False.
          Return QsAppConnector.ConvertToColor(Node.GetString("measureLabels/fontColor/color", ""))
        End If
      Next

      Return Color.Empty
    End Get
  End Property

#End Region

#Region "Background Color"

  Friend ReadOnly Property HasMeasureHeaderBackgroundColor As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        ' True when some theme component has a non-empty measureLabels/background/color.
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("measureLabels/background/color", "") <> String.Empty Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property MeasureHeaderBackgroundColor As Color
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("measureLabels/background/color", "") <> String.Empty Then
          ' Converts the first non-empty measure header background and falls back to Color.Empty
          ' otherwise.
          Return QsAppConnector.ConvertToColor(Node.GetString("measureLabels/background/color", ""))
        End If
      Next

      Return Color.Empty
    End Get
  End Property

#End Region

#End Region

#Region "Value"

#Region "Font"

  Friend ReadOnly Property HasMeasureValueFont As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        ' Measure values read measureValues, and this check skips empty theme components.
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("measureValues/fontFamily", "") <> String.Empty Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property MeasureValueFont As String
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("measureValues/fontFamily", "") <> String.Empty Then
          ' Keeps the first family name: "Roboto,Arial" gives "Roboto".
          Return Node.GetString("measureValues/fontFamily", "").Split(CChar(",")).First.Trim
        End If
      Next

      Return String.Empty
    End Get
  End Property

#End Region

#Region "Size"

  ''' <summary>
  ''' Decides on the first theme component only, while MeasureValueFontSize skips empty ones, so the
  ''' two can disagree when there are several theme components.
  ''' </summary>
  Friend ReadOnly Property HasMeasureValueFontSize As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          If Node.GetString("measureValues/fontSize", "") = String.Empty Then
            Return False
          Else
            Return True
          End If
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property MeasureValueFontSize As Integer
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("measureValues/fontSize", "") <> String.Empty Then
          ' Protected by the non-empty test, so an empty size never reaches Convert.ToInt32.
          ' "11px" becomes 11.
          Return Convert.ToInt32(Node.GetString("measureValues/fontSize", "").Replace("px", String.Empty))
        End If
      Next

      ' Returned when no theme component has a non-empty measureValues/fontSize.
      Return 12
    End Get
  End Property

#End Region

#Region "Style"

#Region "Bold"

  Friend ReadOnly Property IsMeasureValueBold As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          ' Looks for "bold" in measureValues/fontStyle across every theme component.
          For Each StyleNode In Node.GetArray("measureValues/fontStyle", New JsonArray(New JsonNode() {}))
            If StyleNode.GetString = "bold" Then
              Return True
            End If
          Next
        End If
      Next

      Return False
    End Get
  End Property

#End Region

#Region "Italic"


  ''' <summary>
  ''' Looks for "italic" in measureValues/fontStyle across every theme component.
  ''' </summary>
  Friend ReadOnly Property IsMeasureValueItalic As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          For Each StyleNode In Node.GetArray("measureValues/fontStyle", New JsonArray(New JsonNode() {}))
            If StyleNode.GetString = "italic" Then
              Return True
            End If
          Next
        End If
      Next

      Return False
    End Get
  End Property

#End Region

#Region "Underline"

  ''' <summary>
  ''' Looks for "underline" in measureValues/fontStyle; with no array anywhere the result is False.
  ''' </summary>
  Friend ReadOnly Property IsMeasureValueUnderlined As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          For Each StyleNode In Node.GetArray("measureValues/fontStyle", New JsonArray(New JsonNode() {}))
            If StyleNode.GetString = "underline" Then
              Return True
            End If
          Next
        End If
      Next

      Return False
    End Get
  End Property

#End Region

#End Region

#Region "Text Color"

  Friend ReadOnly Property HasMeasureValueTextColor As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        ' True when some theme component has a non-empty measureValues/fontColor/color.
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("measureValues/fontColor/color", "") <> String.Empty Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property MeasureValueTextColor As Color
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("measureValues/fontColor/color", "") <> String.Empty Then
          ' Converts the color found by the same test as HasMeasureValueTextColor.
          Return QsAppConnector.ConvertToColor(Node.GetString("measureValues/fontColor/color", ""))
        End If
      Next

      Return Color.Empty
    End Get
  End Property

#End Region

#Region "Background Color"

  Friend ReadOnly Property HasMeasureValueBackgroundColor As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        ' True when some theme component has a non-empty measureValues/background/color.
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("measureValues/background/color", "") <> String.Empty Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property MeasureValueBackgroundColor As Color
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("measureValues/background/color", "") <> String.Empty Then
          ' Converts the first non-empty measure value background; otherwise Color.Empty.
          Return QsAppConnector.ConvertToColor(Node.GetString("measureValues/background/color", ""))
        End If
      Next

      Return Color.Empty
    End Get
  End Property

#End Region

#End Region

#End Region

#Region "Total Value"

#Region "Font"

  Friend ReadOnly Property HasTotalValueFont As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        ' Totals read totalValues, and this check skips empty theme components.
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("totalValues/fontFamily", "") <> String.Empty Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property TotalValueFont As String
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("totalValues/fontFamily", "") <> String.Empty Then
          ' Keeps only the first family name from totalValues/fontFamily, trimmed.
          Return Node.GetString("totalValues/fontFamily", "").Split(CChar(",")).First.Trim
        End If
      Next

      Return String.Empty
    End Get
  End Property

#End Region

#Region "Size"

  ''' <summary>
  ''' Looks only at the first theme component, the same one TotalValueFontSize converts.
  ''' </summary>
  Friend ReadOnly Property HasTotalValueFontSize As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          If Node.GetString("totalValues/fontSize", "") = String.Empty Then
            Return False
          Else
            Return True
          End If
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property TotalValueFontSize As Integer
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          ' Like the measure header size, this converts the first theme component's value with no
          ' non-empty test, so an empty totalValues/fontSize throws. "12px" becomes 12.
          Return Convert.ToInt32(Node.GetString("totalValues/fontSize", "").Replace("px", String.Empty))
        End If
      Next

      ' Fallback used only when there is no theme component.
      Return 12
    End Get
  End Property

#End Region

#Region "Style"

#Region "Bold"

  Friend ReadOnly Property IsTotalValueBold As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          ' Any "bold" entry in totalValues/fontStyle across all theme components makes this True.
          For Each StyleNode In Node.GetArray("totalValues/fontStyle", New JsonArray(New JsonNode() {}))
            If StyleNode.GetString = "bold" Then
              Return True
            End If
          Next
        End If
      Next

      Return False
    End Get
  End Property

#End Region

#Region "Italic"

  Friend ReadOnly Property IsTotalValueItalic As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          ' Exact match on "italic" in totalValues/fontStyle.
          For Each StyleNode In Node.GetArray("totalValues/fontStyle", New JsonArray(New JsonNode() {}))
            If StyleNode.GetString = "italic" Then
              Return True
            End If
          Next
        End If
      Next

      Return False
    End Get
  End Property

#End Region

#Region "Underline"

  Friend ReadOnly Property IsTotalValueUnderlined As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" Then
          ' Exact match on "underline" in totalValues/fontStyle.
          For Each StyleNode In Node.GetArray("totalValues/fontStyle", New JsonArray(New JsonNode() {}))
            If StyleNode.GetString = "underline" Then
              Return True
            End If
          Next
        End If
      Next

      Return False
    End Get
  End Property

#End Region

#End Region

#Region "Text Color"

  Friend ReadOnly Property HasTotalValueTextColor As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        ' True when some theme component has a non-empty totalValues/fontColor/color.
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("totalValues/fontColor/color", "") <> String.Empty Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property TotalValueTextColor As Color
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("totalValues/fontColor/color", "") <> String.Empty Then
          ' Converts the color from the component HasTotalValueTextColor would find.
          Return QsAppConnector.ConvertToColor(Node.GetString("totalValues/fontColor/color", ""))
        End If
      Next

      Return Color.Empty
    End Get
  End Property

#End Region

#Region "Background Color"

  Friend ReadOnly Property HasTotalValueBackgroundColor As Boolean
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        ' True when some theme component has a non-empty totalValues/background/color.
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("totalValues/background/color", "") <> String.Empty Then
          Return True
        End If
      Next

      Return False
    End Get
  End Property

  Friend ReadOnly Property TotalValueBackgroundColor As Color
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("totalValues/background/color", "") <> String.Empty Then
          ' Converts the first non-empty total background color; Color.Empty when there is none.
          Return QsAppConnector.ConvertToColor(Node.GetString("totalValues/background/color", ""))
        End If
      Next

      Return Color.Empty
    End Get
  End Property

#End Region

#End Region

#Region "Grid"

#Region "Row Height"

  ''' <summary>
  ''' Returns the grid's lineClamp value as an integer. A lineClamp of 3 gives 3, and no theme
  ''' component with a value gives 1.
  ''' </summary>
  Friend ReadOnly Property RowHeight As Integer
    Get
      For Each Node In Layout.GetArray("components", New JsonArray(New JsonNode() {}))
        ' The string test skips theme components where grid/lineClamp reads as empty, so a later
        ' component can still supply the value.
        If Node.GetString("key", "") = "theme" AndAlso Node.GetString("grid/lineClamp", "") <> String.Empty Then
          ' GetInt32 reads the same path with 1 as its own default, matching the fallback below.
          Return Node.GetInt32("grid/lineClamp", 1)
        End If
      Next

      Return 1
    End Get
  End Property

#End Region

#End Region

  ''' <summary>
  ''' Hands the app, handle and the instantiation request and response straight to QsVisualization.
  ''' It adds no setup of its own, and every property above reads Layout as the base class provides
  ''' it.
  ''' </summary>
  Friend Sub New(
    ByVal pApp As QsApp,
    ByVal pHandle As Integer,
    ByVal pInstantiationRequest As Json.Rpc.JsonRpcRequest,
    ByVal pInstantiationResponse As Json.Rpc.JsonRpcResponse)

    MyBase.New(
      pApp,
      pHandle,
      pInstantiationRequest,
      pInstantiationResponse)

  End Sub

End Class
End Namespace
