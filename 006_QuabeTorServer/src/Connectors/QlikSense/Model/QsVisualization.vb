' Wraps a Qlik Sense visualization object on the generic object base. It exposes title settings
' from a typed layout and builds a hypercube helper at construction. QsVisualizationLayout reads
' the title and show-title flag once, when it is constructed from the layout JSON. Setting
' ShowTitle sends a replace patch for the same showTitles key instead of changing those layout
' fields. Subclasses can override the totals getters, the attribute-expression limit and the
' hypercube path properties, which the constructor reads.
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model
    Friend Class QsVisualization
        Inherits QsGenericObject(Of QsVisualizationLayout)

#Region "Private Members"

        ''' <summary>
        ''' Returned as is by the Overridable totals getters; nothing in this class assigns them, so
        ''' the base results are empty text and None.
        ''' </summary>
        Private _TotalsLabel As String = String.Empty
        Private _TotalsPosition As QsTotalsPosition = QsTotalsPosition.None
        '
        Private _HyperCube As QsHyperCube = Nothing
        '
        Private _HyperCubeLayoutPath As String = "qHyperCube"
        ''' <summary>
        ''' Key names handed to QsHyperCube by the constructor. Only the layout and definition paths
        ''' can be replaced by subclasses, through their Overridable properties; the column order
        ''' path cannot.
        ''' </summary>
        Private _HyperCubeLayoutColumnOrderPath As String = "qColumnOrder"
        Private _HyperCubeDefinitionPath As String = "qHyperCubeDef"

#End Region

#Region "Properties"

        Friend Overridable ReadOnly Property Title As String
            Get
                Return Me.Layout.Title
            End Get
        End Property

        Friend Property ShowTitle As Boolean
            Get
                Return Me.Layout.ShowTitle
            End Get
            Set(value As Boolean)
                ' JsonValue.Create(value).ToString produces the JSON literal text true or false.
                ' That text becomes the replacement value at /showTitles, the key the layout class
                ' reads.
                Me.ApplySoftPatches(New QsNxPatch() {
                    QsNxPatch.FromReplace("/showTitles", System.Text.Json.Nodes.JsonValue.Create(value).ToString)
                    })
            End Set
        End Property
        Friend Overridable ReadOnly Property TotalsLabel As String
            Get
                Return Me._TotalsLabel
            End Get
        End Property
        Friend Overridable ReadOnly Property TotalsPosition As QsTotalsPosition
            Get
                Return Me._TotalsPosition
            End Get
        End Property
        Friend ReadOnly Property HyperCube As QsHyperCube
            Get
                Return Me._HyperCube
            End Get
        End Property

#End Region

#Region "Constructors"

        Friend Sub New(
               ByVal pApp As QsApp,
               ByVal pHandle As Integer,
               ByVal pInstantiationRequest As JsonRpcRequest,
               ByVal pInstantiationResponse As JsonRpcResponse)
            ' VB runs this class's field initializers after MyBase.New returns and before the next
            ' statement, so the path fields are set when the hypercube is built. A subclass
            ' override of a path property also runs here, before that subclass's own fields are
            ' initialized, so it should return constants.
            MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
            '
            Me._HyperCube = New QsHyperCube(
                Me,
                Me.HyperCubeLayoutPath,
                Me.HyperCubeLayoutColumnOrderPath,
                Me.HyperCubeDefinitionPath
                )
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Overridable; the base bound is the largest Integer, so no index is ever above it unless
        ''' a subclass lowers it.
        ''' </summary>
        Friend Overridable Function GetMaximumAttributeExpressionIndex() As Integer
            Return Integer.MaxValue
        End Function

#End Region

        Protected Overridable ReadOnly Property HyperCubeLayoutPath As String
            Get
                Return Me._HyperCubeLayoutPath
            End Get
        End Property
        Protected ReadOnly Property HyperCubeLayoutColumnOrderPath As String
            Get
                Return Me._HyperCubeLayoutColumnOrderPath
            End Get
        End Property
        Protected Overridable ReadOnly Property HyperCubeDefinitionPath As String
            Get
                Return Me._HyperCubeDefinitionPath
            End Get
        End Property
    End Class

    Friend Class QsVisualizationLayout
        Inherits QsGenericObjectLayout

#Region "Properties"

        Private _Title As String = String.Empty
        Private _ShowTitle As Boolean = False

        Friend ReadOnly Property Title As String
            Get
                Return Me._Title
            End Get
        End Property
        Friend ReadOnly Property ShowTitle As Boolean
            Get
                Return Me._ShowTitle
            End Get
        End Property

#End Region

#Region "Constructors"

        Friend Sub New(ByVal pVisualization As QsVisualization,
                       ByVal pLayoutJsonObject As JsonObject)
            MyBase.New(pVisualization, pLayoutJsonObject)
            '
            Me._Title = pLayoutJsonObject.GetString("title", "")
            ' Both values are read once here and the getters never re-read the JSON. A later
            ' ShowTitle patch therefore leaves this instance's values unchanged.
            Me._ShowTitle = pLayoutJsonObject.GetBoolean("showTitles", False)
        End Sub

#End Region

    End Class
End Namespace
