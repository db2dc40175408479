Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model

    ''' <summary>
    ''' Immutable set of pivot expansion options. Every value is fixed in the constructor and
    ''' exposed only through read-only properties.
    ''' </summary>
    Friend Class QsHyperCubeConfiguration : Inherits Object

#Region "Member declarations"
        Private _IndentMode As Boolean = False
        Private _ExpandAllTopDimensions As Boolean = False
        ''' <summary>
        ''' The Integer.MinValue start values never survive construction, because the constructor
        ''' always assigns both counts.
        ''' </summary>
        Private _NumberOfTopDimensionsToExpand As Integer = Integer.MinValue
        Private _ExpandAllLeftDimensions As Boolean = False
        Private _NumberOfLeftDimensionsToExpand As Integer = Integer.MinValue
        ''' <summary>
        ''' Stored exactly as passed and may be Nothing. Nothing in this class calls it, so callers
        ''' must check for Nothing before invoking it.
        ''' </summary>
        Private _ExpansionEvaluator As Func(Of QsPivotTableDimensionPosition, Integer, QsDual, Boolean) = Nothing
#End Region 'Member declarations

#Region "Properties"

        ''' <summary>
        ''' Whether to set the Indent Mode of a Pivot Table to Tree (True) or Block (False)
        ''' </summary>
        ''' <returns>True or False</returns>
        Friend ReadOnly Property IndentMode As Boolean
            Get
                Return Me._IndentMode
            End Get
        End Property

        ''' <summary>
        ''' Whether to expand all of the Top Dimensions (True) or just the Top ones defined by 'NumberOfTopDimensionsToExpand' (False)
        ''' </summary>
        ''' <returns>True or False</returns>
        Friend ReadOnly Property ExpandAllTopDimensions As Boolean
            Get
                Return Me._ExpandAllTopDimensions
            End Get
        End Property

        ''' <summary>
        ''' If 'ExpandAllTopDimensions' equals  'True' then this property is ignored.
        ''' Number of Top dimensions to expand
        ''' </summary>
        ''' <returns>An Int32 value</returns>
        Friend ReadOnly Property NumberOfTopDimensionsToExpand As Integer
            Get
                Return Me._NumberOfTopDimensionsToExpand
            End Get
        End Property

        ''' <summary>
        ''' Whether to expand all of the Left Dimensions (True) or just the Left ones defined by 'NumberOfLeftDimensionsToExpand' (False)
        ''' </summary>
        ''' <returns>True or False</returns>
        Friend ReadOnly property ExpandAllLeftDimensions as Boolean
            Get
                Return Me._ExpandAllLeftDimensions
            End Get
        End Property

        ''' <summary>
        ''' If 'ExpandAllLeftDimensions' equals 'True' then this property is ignored.
        ''' Number of Left dimensions to expand
        ''' </summary>
        ''' <returns>An Int32 value</returns>
        Friend ReadOnly Property NumberOfLeftDimensionsToExpand As Integer
            Get
                Return Me._NumberOfLeftDimensionsToExpand
            End Get
        End Property

        ''' <summary>
        ''' User-provided Func that will evaluate whether to expand a Top dimension or not.
        ''' </summary>
        ''' <returns>A Func(Of QsPivotTableDimensionPosition, Int32, QsDual, Boolean)</returns>
        Friend ReadOnly Property ExpansionEvaluator As Func(Of QsPivotTableDimensionPosition, Integer, QsDual, Boolean)
            Get
                Return Me._ExpansionEvaluator
            End Get
        End Property

#End Region 'Properties


#Region "Construction"

        ''' <summary>
        ''' Each count is used only when its matching expand-all flag is False. With the flag True,
        ''' the passed number is discarded.
        ''' </summary>
        Friend Sub New(
            pIndentMode as Boolean, 
            pExpandAllTopDimensions As Boolean, 
            pNumberOfTopDimensionsToExpand As Integer, 
            pExpandAllLeftDimensions as Boolean, 
            pNumberOfLeftDimensionsToExpand As Integer, 
            pExpansionEvaluator As Func(Of QsPivotTableDimensionPosition, Integer, QsDual, Boolean))

            Me._IndentMode = pIndentMode
            Me._ExpandAllTopDimensions = pExpandAllTopDimensions
            ' Forcing Integer.MaxValue lets consumers test the count alone without also checking
            ' the flag. For example, (False, 2) keeps 2, while (True, 2) stores Integer.MaxValue.
            Me._NumberOfTopDimensionsToExpand = If(pExpandAllTopDimensions, Integer.MaxValue, pNumberOfTopDimensionsToExpand)
            Me._ExpandAllLeftDimensions = pExpandAllLeftDimensions
            'NumberOfLeftDimensionsToExpand is used to set the 'qMaxStackedCells' expandProperty of the HyperCube using the QlikSense API.
            'It only applies to left dimensions and NOT top ones. If it is set to a value X, then the HyperCube 
            'will be expanded to 'X' number of left dimensions at most during creation.
            'So, if it is actually set to Integer.MaxValue, then the cube will be expanded to as many left dimensions as possible.
            'DO NOT CONFUSE WITH TOP DIMENSIONS AND EXPANSION WHICH IS HANDELD LATER ONCE THE DATA IS ACTUALLY READ
            Me._NumberOfLeftDimensionsToExpand = If(pExpandAllLeftDimensions, Integer.MaxValue, pNumberOfLeftDimensionsToExpand)
            ' Kept by reference, so any state the delegate captures is shared with the caller.
            Me._ExpansionEvaluator = pExpansionEvaluator

        End Sub

#End Region 'Construction


    End Class

End Namespace
