' Reads the styling of one value provider in a Vizlib table from that provider's own JSON object.
' This covers title text and colors, body font style, horizontal and vertical alignment, and the
' right-hand border. Every getter re-reads the JSON. Text-valued options map to enums through
' case-insensitive Select Case blocks that throw on unknown text. FromValueProvider turns any
' QsValueProvider into this type by handing over its JSON object and both indices.
Imports System.Drawing
Imports QuabeTor.Server.Data

Namespace Connectors.QlikSense.Model
    Friend Class QsVizlibTableValueProvider : Inherits QsValueProvider

#Region "Properties"
        Friend ReadOnly Property CustomTitle As String
            Get
                Return JsonObject.GetString("labelExpression", "")

            End Get
        End Property

        Friend ReadOnly Property HasCustomTitle As Boolean
            Get
                ' VB string equality treats Nothing and the empty string as equal, so a title that
                ' is Nothing also gives False.
                If CustomTitle = String.Empty Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        Friend ReadOnly Property TitleAlignment As QsTextAlignment
            Get
                ' When titleTextAlignmentMode is not true, titleTextAlignment is never read and
                ' Auto is returned; an unknown alignment text can only throw in explicit mode.
                If Not JsonObject.GetBoolean("titleTextAlignmentMode", False) Then
                    Return QsTextAlignment.Auto


                Else
                    Select Case JsonObject.GetString("titleTextAlignment", "").ToLower
                        Case "left"
                            Return QsTextAlignment.Left

                        Case "center"
                            Return QsTextAlignment.Centered

                        Case "right"
                            Return QsTextAlignment.Right

                        Case Else
                            Throw New Exception("The title text alignment '" & JsonObject.GetString("titleTextAlignment", "") & "' is not supported.")

                    End Select

                End If

            End Get

        End Property

        Friend ReadOnly Property TitleTextColor As Color
            Get
                ' The value standard returns Color.Empty, which callers can detect through
                ' Color.IsEmpty; the value individual converts titleColor. Any other text throws.
                Select Case JsonObject.GetString("titleColorType", "").ToLower
                    Case "standard"
                        Return Color.Empty

                    Case "individual"
                        Return QsAppConnector.ConvertToColor(JsonObject.GetString("titleColor", ""))

                    Case Else
                        Throw New Exception("The tile color type '" & JsonObject.GetString("titleColorType", "") & "' is not supported.")

                End Select

            End Get

        End Property

        Friend ReadOnly Property TitleBackgroundColor As Color
            Get
                ' Branches on the same titleColorType key as TitleTextColor, so the two title
                ' colors are either both empty or both custom.
                Select Case JsonObject.GetString("titleColorType", "").ToLower
                    Case "standard"
                        Return Color.Empty

                    Case "individual"
                        Return QsAppConnector.ConvertToColor(JsonObject.GetString("titleBGColor", ""))

                    Case Else
                        Throw New Exception("The tile color type '" & JsonObject.GetString("titleColorType", "") & "' is not supported.")

                End Select

            End Get

        End Property

        Friend ReadOnly Property BodyTextColor As Color
            Get
                ' Reads the color field nested inside the textColorPicker object through a slash
                ' path.
                Return QsAppConnector.ConvertToColor(JsonObject.GetString("textColorPicker/color", ""))

            End Get

        End Property

        Friend ReadOnly Property BodyTextBold As Boolean
            Get
                ' These are case-sensitive substring tests on fontStyle, so one string can switch
                ' on bold, italic and underline together.
                Return JsonObject.GetString("fontStyle", "").Contains("bold")

            End Get

        End Property

        Friend ReadOnly Property BodyTextItalic As Boolean
            Get
                Return JsonObject.GetString("fontStyle", "").Contains("italic")

            End Get

        End Property

        Friend ReadOnly Property BodyTextUnderline As Boolean
            Get
                Return JsonObject.GetString("fontStyle", "").Contains("underline")

            End Get

        End Property

        Friend ReadOnly Property BodyTextAlignment As QsTextAlignment
            Get
                ' Compared case-insensitively; any value other than left, center or right throws
                ' with the stored text.
                Select Case JsonObject.GetString("textAlignment", "").ToLower
                    Case "left"
                        Return QsTextAlignment.Left

                    Case "center"
                        Return QsTextAlignment.Centered

                    Case "right"
                        Return QsTextAlignment.Right

                    Case Else
                        Throw New Exception("The text alignment '" & JsonObject.GetString("textAlignment", "") & "' is not supported.")

                End Select

            End Get

        End Property

        Friend ReadOnly Property BodyTextVerticalAlignment As VerticalContentAlignment
            Get
                ' The value center maps to VerticalContentAlignment.Middle, and any text other
                ' than top, center or bottom throws.
                Select Case JsonObject.GetString("textVerticalAlignment", "").ToLower
                    Case "top"
                        Return VerticalContentAlignment.Top

                    Case "center"
                        Return VerticalContentAlignment.Middle

                    Case "bottom"
                        Return VerticalContentAlignment.Bottom

                    Case Else
                        Throw New Exception("The vertical text alignment '" & JsonObject.GetString("textVerticalAlignment", "") & "' is not supported.")

                End Select

            End Get

        End Property

        Friend ReadOnly Property ShowRightBorder As Boolean
            Get
                ' The right border flag, color and width come from the plain showBorder,
                ' borderColor and borderThickness keys, and the width is returned as stored.
                Return JsonObject.GetBoolean("showBorder", False)

            End Get

        End Property

        Friend ReadOnly Property RightBorderColor As Color
            Get
                Return QsAppConnector.ConvertToColor(JsonObject.GetString("borderColor", ""))

            End Get

        End Property

        Friend ReadOnly Property RightBorderWidth As Integer
            Get
                Return JsonObject.GetInt32("borderThickness", 0)

            End Get

        End Property
#End Region

        Friend Sub New(pJsonObject As Json.JsonObject, pDefinitionIndex As Integer, pOrderedIndex As Integer)
            MyBase.New(pJsonObject, pDefinitionIndex, pOrderedIndex)
        End Sub

        Friend Shared Function FromValueProvider(pValueProvider As QsValueProvider) As QsVizlibTableValueProvider
            ' Rewraps any QsValueProvider using its JSON object, definition index and ordered
            ' index, so the Vizlib table properties above can be read from it.
            Return New QsVizlibTableValueProvider(pValueProvider.JsonObject, pValueProvider.DefinitionIndex, pValueProvider.OrderedIndex)

        End Function

    End Class
End Namespace
