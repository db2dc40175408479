' Shared helpers for KS2 table extractors: fallbacks for three titles, three fixed grays and a
' spacer-cell style, which derived extractors call while rebuilding and styling their tables.
' Titles are read through a narrowed Visualization property, so a derived extractor needs a
' QsKs2Table visualization or a subtype.
Namespace Connectors.QlikSense.Extractors
    Friend MustInherit Class QlikSenseKs2TableDataTableExtractor
        Inherits QlikSenseDataTableExtractor


#Region "Properties"

        ''' <summary>
        ''' DirectCast throws InvalidCastException when the visualization is not a QsKs2Table, first
        ''' seen on a title lookup.
        ''' </summary>
        Private ReadOnly Property Visualization As Connectors.QlikSense.Model.QsKs2Table
            Get
                Return DirectCast(MyBase.Visualization, Connectors.QlikSense.Model.QsKs2Table)
            End Get
        End Property

#End Region

#Region "Constructors"

        Friend Sub New(ByVal pAppConnector As QsAppConnector, ByVal pDatasourceObject As Persistency.Entities.DatasourceObject, ByVal pVisualization As Connectors.QlikSense.Model.QsVisualization, ByVal pParameters As Data.NamedValueCollection, ByVal pSettings As Data.NamedValueCollection)
            MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pParameters, pSettings)
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' VB string comparison treats Nothing as equal to String.Empty, so a missing title falls
        ''' back to the default just like an empty one; whitespace-only titles are kept.
        ''' </summary>
        Protected Function GetEffectiveTitle1(ByVal pDefaultValue As String) As String
            Dim lEffectiveCustomTitle1 As String = Visualization.CustomTitle1

            If lEffectiveCustomTitle1 <> String.Empty Then
                Return lEffectiveCustomTitle1
            Else
                Return pDefaultValue
            End If
        End Function

        ''' <summary>
        ''' Same fallback rule, for the second title.
        ''' </summary>
        Protected Function GetEffectiveTitle2(ByVal pDefaultValue As String) As String
            Dim lEffectiveCustomTitle2 As String = Visualization.CustomTitle2

            If lEffectiveCustomTitle2 <> String.Empty Then
                Return lEffectiveCustomTitle2
            Else
                Return pDefaultValue
            End If
        End Function

        ''' <summary>
        ''' Same fallback rule, for the third title.
        ''' </summary>
        Protected Function GetEffectiveTitle3(ByVal pDefaultValue As String) As String
            Dim lEffectiveCustomTitle3 As String = Visualization.CustomTitle3

            If lEffectiveCustomTitle3 <> String.Empty Then
                Return lEffectiveCustomTitle3
            Else
                Return pDefaultValue
            End If
        End Function

        ''' <summary>
        ''' The three grays run dark, medium, light and are fully opaque, since three-argument
        ''' FromArgb sets alpha to 255.
        ''' </summary>
        Protected Function GetDarkGray() As Drawing.Color
            Return Drawing.Color.FromArgb(64, 64, 64)
        End Function

        Protected Function GetMediumGray() As Drawing.Color
            Return Drawing.Color.FromArgb(128, 128, 128)
        End Function

        Protected Function GetLightGray() As Drawing.Color
            Return Drawing.Color.FromArgb(166, 166, 166)
        End Function

        ''' <summary>
        ''' Blanks a cell for use as a spacer: the empty raw value and the cleared borders and
        ''' background leave nothing drawn, whatever the cell held before; font settings are not
        ''' changed.
        ''' </summary>
        Protected Sub ApplySeparatorCellStyle(ByVal pCell As Data.DataTableCell)
            pCell.ValueType = Data.DataTableCellValueType.Raw
            pCell.Value = String.Empty

            With pCell
                .Style.TopBorderLineType.SetValue(Data.LineType.None)
                .Style.LeftBorderLineType.SetValue(Data.LineType.None)
                .Style.RightBorderLineType.SetValue(Data.LineType.None)
                .Style.BottomBorderLineType.SetValue(Data.LineType.None)
                .Style.BackgroundPattern.SetValue(Data.TexturePattern.None)
            End With
        End Sub

#End Region

    End Class
End Namespace
