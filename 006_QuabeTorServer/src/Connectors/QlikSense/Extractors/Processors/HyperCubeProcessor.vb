' Abstract base for processors that turn a Qlik Sense visualization's hypercube into a DataTable.
' The constructor finds the hypercube inside the object's layout at the path recorded on the
' object's datasource type in the connector's datasource cache. It also reads the connector's
' effective number formatting once as the default. Subclasses implement ExtractDataTable, derive a
' HyperCubeValueFormat per dimension or measure with GetValueFormat, and pass it to the
' HyperCubeCell factories, which yield a typed value, a guessed format string and an alignment.
' Dispose runs the PerformDispose hook at most once.
Option Explicit On
Option Strict On
Option Infer Off

Imports Qlik.Engine
Imports Qlik.Engine.Extensions
Imports Qlik.Sense.Client.Visualizations
Imports QuabeTor.Server.Connectors.QlikSense.Objects
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Extensions
Imports QuabeTor.Server.Persistency.Entities

Namespace Connectors.QlikSense.Extractors.Processors

    Friend MustInherit Class HyperCubeProcessor
        Implements IDisposable

        Private _AppConnector As QlikSenseAppConnector = Nothing
        Private _QlikSenseObject As QlikSenseObject = Nothing
        Private _HyperCube As VisualizationHyperCube = Nothing
        Private _DefaultNumberFormattingInfo As NumberFormattingInfo = Nothing
        Private _IsDisposed As Boolean = False

        Protected Sub New(ByVal pAppConnector As QlikSenseAppConnector, ByVal pQlikSenseObject As QlikSenseObject)
            Me._AppConnector = pAppConnector
            Me._QlikSenseObject = pQlikSenseObject
            ' The hypercube has no fixed location in the layout, so the layout's Info.Id is used
            ' to look up the datasource object in the cache, whose type, cast to
            ' QlikSenseDatasourceObjectType, supplies the HyperCubePath to read from.
            Me._HyperCube = QlikSenseAppConnector.GetAbstractStructureProperty(Of VisualizationHyperCube)(Me.QlikSenseObject.Layout, pAppConnector.DatasourceCache.GetDatasourceObjectByObjectId(Me.QlikSenseObject.Layout.Info.Id).Type.CastAs(Of QlikSenseDatasourceObjectType).HyperCubePath)
            ' Read once here and stored, so every GetValueFormat call on this instance uses the
            ' same default separators.
            Me._DefaultNumberFormattingInfo = pAppConnector.GetEffectiveNumberFormattingInfo()
        End Sub

        Friend MustOverride Function ExtractDataTable() As DataTable

        ''' <summary>
        ''' Being Private, this is reachable only through an IDisposable reference; the IsDisposed
        ''' guard keeps PerformDispose from running twice when Dispose is called repeatedly.
        ''' </summary>
        Private Sub Dispose() Implements IDisposable.Dispose
            If Not Me.IsDisposed Then
                Me.PerformDispose()
                Me.IsDisposed = True
            End If
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Hook for subclasses to release their own resources; the base implementation does
        ''' nothing.
        ''' </summary>
        Protected Overridable Sub PerformDispose()

        End Sub

        Protected ReadOnly Property AppConnector As QlikSenseAppConnector
            Get
                Return Me._AppConnector
            End Get
        End Property

        Protected ReadOnly Property QlikSenseObject As QlikSenseObject
            Get
                Return Me._QlikSenseObject
            End Get
        End Property

        Friend ReadOnly Property HyperCube As VisualizationHyperCube
            Get
                Return Me._HyperCube
            End Get
        End Property

        Protected ReadOnly Property DefaultNumberFormattingInfo As NumberFormattingInfo
            Get
                Return Me._DefaultNumberFormattingInfo
            End Get
        End Property

        Protected Function GetValueFormat(ByVal pInfo As NxDimensionInfo) As HyperCubeValueFormat
            Return GetValueFormat(pInfo, Me.DefaultNumberFormattingInfo)
        End Function

        ''' <summary>
        ''' An auto-formatted field gets an empty format string and the default separators.
        ''' Otherwise the Sense format is converted using its own decimal and thousands separators,
        ''' and those separators replace the default only when both are present: with Dec "," and
        ''' Thou Nothing the default NumberFormattingInfo is used, though "," is still passed to the
        ''' string conversion. Note the NumberFormattingInfo constructor takes Thou before Dec.
        ''' </summary>
        Protected Shared Function GetValueFormat(ByVal pInfo As NxDimensionInfo, ByVal pDefaultNumberFormattingInfo As NumberFormattingInfo) As HyperCubeValueFormat
            Dim mResult As HyperCubeValueFormat
            If pInfo.IsAutoFormat Then
                mResult = New HyperCubeValueFormat(String.Empty, pDefaultNumberFormattingInfo)
            Else
                mResult = New HyperCubeValueFormat(
                    QlikSenseAppConnector.ConvertFromSenseFormatString(pInfo.NumFormat.Fmt, pInfo.NumFormat.Dec, pInfo.NumFormat.Thou),
                    If(pInfo.NumFormat.Dec Is Nothing OrElse pInfo.NumFormat.Thou Is Nothing, pDefaultNumberFormattingInfo, New NumberFormattingInfo(pInfo.NumFormat.Thou, pInfo.NumFormat.Dec)))
            End If
            Return mResult
        End Function

        Protected Function GetValueFormat(ByVal pInfo As NxMeasureInfo) As HyperCubeValueFormat
            Return GetValueFormat(pInfo, Me.DefaultNumberFormattingInfo)
        End Function

        ''' <summary>
        ''' Same rules as the dimension overload, applied to a measure's NumFormat.
        ''' </summary>
        Protected Shared Function GetValueFormat(ByVal pInfo As NxMeasureInfo, ByVal pDefaultNumberFormattingInfo As NumberFormattingInfo) As HyperCubeValueFormat
            ' A missing default is signalled by breaking into the debugger rather than by
            ' throwing, so the Nothing default still flows into the result.
            If pDefaultNumberFormattingInfo Is Nothing Then System.Diagnostics.Debugger.Break()

            Dim mResult As HyperCubeValueFormat
            If pInfo.IsAutoFormat Then
                mResult = New HyperCubeValueFormat(String.Empty, pDefaultNumberFormattingInfo)
            Else
                mResult = New HyperCubeValueFormat(
                    QlikSenseAppConnector.ConvertFromSenseFormatString(pInfo.NumFormat.Fmt, pInfo.NumFormat.Dec, pInfo.NumFormat.Thou),
                    If(pInfo.NumFormat.Dec Is Nothing OrElse pInfo.NumFormat.Thou Is Nothing, pDefaultNumberFormattingInfo, New NumberFormattingInfo(pInfo.NumFormat.Thou, pInfo.NumFormat.Dec)))
            End If
            Return mResult
        End Function

        Private Property IsDisposed As Boolean
            Get
                Return Me._IsDisposed
            End Get
            Set(pValue As Boolean)
                Me._IsDisposed = pValue
            End Set
        End Property

        ''' <summary>
        ''' Pairs a converted format string with the separator settings to apply; an empty format
        ''' string means no explicit format was set.
        ''' </summary>
        Friend Class HyperCubeValueFormat

            Friend Sub New(ByVal pFormatString As String, ByVal pNumberFormattingInfo As NumberFormattingInfo)
                Me._FormatString = pFormatString
                Me._NumberFormattingInfo = pNumberFormattingInfo
            End Sub

            Private _FormatString As String = String.Empty
            Friend ReadOnly Property FormatString As String
                Get
                    Return Me._FormatString
                End Get
            End Property

            Friend ReadOnly Property HasFormatString As Boolean
                Get
                    ' VB's = treats Nothing as equal to String.Empty, so a Nothing format string
                    ' also counts as having none.
                    If Me.FormatString = String.Empty Then
                        Return False
                    Else
                        Return True
                    End If
                End Get
            End Property

            Private _NumberFormattingInfo As NumberFormattingInfo = Nothing
            Friend ReadOnly Property NumberFormattingInfo As NumberFormattingInfo
                Get
                    Return Me._NumberFormattingInfo
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Holds one converted hypercube value; the constructor is private, so instances come only
        ''' from the shared factories below.
        ''' </summary>
        Friend Class HyperCubeCell

            Private Sub New(ByVal pValue As Object, ByVal pFormatString As String, ByVal pDefaultHorizontalAlignment As HorizontalContentAlignment)
                Me._Value = pValue
                Me._FormatString = pFormatString
                Me._DefaultHorizontalAlignment = pDefaultHorizontalAlignment
            End Sub

            Friend Shared Function FromCell(ByVal pCell As NxCell, ByVal pValueFormat As HyperCubeValueFormat, ByVal ParamArray pSuggestedFormatStrings As String()) As HyperCubeCell
                ' Null and empty cells are both passed as null, and a non-numeric cell passes
                ' Double.NaN as its number.
                Return FromValue(
                    (pCell.IsNull Or pCell.IsEmpty),
                    If(pCell.IsNumeric(), pCell.Num, Double.NaN),
                    pCell.Text,
                    pValueFormat,
                    pSuggestedFormatStrings)
            End Function

            Friend Shared Function FromPivotValuePoint(ByVal pValue As NxPivotValuePoint, ByVal pValueFormat As HyperCubeValueFormat, ByVal ParamArray pSuggestedFormatStrings As String()) As HyperCubeCell
                ' Only the NX_DIM_CELL_NULL type marks a pivot value as null; Num is passed
                ' unchecked, unlike FromCell.
                Return FromValue(
                    (pValue.Type = NxDimCellType.NX_DIM_CELL_NULL),
                    pValue.Num,
                    pValue.Text,
                    pValueFormat,
                    pSuggestedFormatStrings)
            End Function

            ''' <summary>
            ''' Builds the list of format candidates for the converter: the field's own format
            ''' string goes first when it exists and is not already suggested, then all suggestions
            ''' in their given order. With format "#,##0.00" and suggestions {"0"} the list is
            ''' {"#,##0.00", "0"}; with suggestions {"0", "#,##0.00"} it stays {"0", "#,##0.00"}, so
            ''' the field format is not moved to the front.
            ''' </summary>
            Friend Shared Function FromValue(ByVal pIsNull As Boolean, ByVal pNumber As Double, ByVal pText As String, ByVal pValueFormat As HyperCubeValueFormat, ByVal ParamArray pSuggestedFormatStrings As String()) As HyperCubeCell
                Dim mSuggestedFormatStrings As New List(Of String)
                If pValueFormat.HasFormatString Then
                    If Not pSuggestedFormatStrings.Contains(pValueFormat.FormatString) Then mSuggestedFormatStrings.Add(pValueFormat.FormatString)
                End If
                mSuggestedFormatStrings.AddRange(pSuggestedFormatStrings)
                Dim mResult As QlikSenseAppConnector.ConversionResult = QlikSenseAppConnector.ConvertFromQlikSenseValue(pIsNull, pNumber, pText, pValueFormat.NumberFormattingInfo, mSuggestedFormatStrings.ToArray())
                ' The alignment is derived from the data type the converter reports, not from the
                ' incoming text or number.
                Return New HyperCubeCell(mResult.Value, mResult.GuessedFormatString, QlikSenseAppConnector.GetDefaultHorizontalContentAlignment(mResult.DataType))
            End Function

            Private _Value As Object = Nothing
            Friend ReadOnly Property Value As Object
                Get
                    Return Me._Value
                End Get
            End Property

            Private _FormatString As String = String.Empty
            Friend ReadOnly Property FormatString As String
                Get
                    Return Me._FormatString
                End Get
            End Property

            Friend ReadOnly Property HasFormatString As Boolean
                Get
                    If Me.FormatString = String.Empty Then
                        Return False
                    Else
                        Return True
                    End If
                End Get
            End Property

            ''' <summary>
            ''' The Left initializer is always overwritten by the constructor.
            ''' </summary>
            Private _DefaultHorizontalAlignment As HorizontalContentAlignment = HorizontalContentAlignment.Left
            Friend ReadOnly Property DefaultHorizontalAlignment As HorizontalContentAlignment
                Get
                    Return Me._DefaultHorizontalAlignment
                End Get
            End Property

        End Class

    End Class

End Namespace
