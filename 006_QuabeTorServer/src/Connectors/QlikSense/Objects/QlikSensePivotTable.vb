Imports QuabeTor.Server.Data
Imports Newtonsoft.Json
Imports Qlik.Engine
Imports Qlik.Sense.Client.Visualizations

Namespace Connectors.QlikSense.Objects
    ''' <summary>
    ''' Pivot table Qlik Sense object.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class QlikSensePivotTable
        Inherits QlikSenseObject

#Region "Instance properties"
        'PROPRIETA' PER ENGINE
        ''' <summary>
        ''' Gets the Qlik Sense properties of the current object.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Shadows ReadOnly Property Properties As PivottableProperties
            Get
                ' Shadows, not Overrides: code holding this object as QlikSenseObject still gets
                ' GenericObjectProperties. Only this type sees the pivot view of the same cached
                ' properties.
                Return MyBase.Properties.As(Of PivottableProperties)
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets whether the pivot table should be always fully expanded.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Property AlwaysFullyExpanded() As Boolean
            Get
                ' Reads come from the cached properties, so they reflect the last patch applied
                ' through this object.
                Return Properties.HyperCubeDef.AlwaysFullyExpanded
            End Get
            Set(value As Boolean)
                ' Patch paths are rooted at the property tree and start with a slash, unlike
                ' GetProperty paths.
                ApplyPatch(New NxPatch With {
                               .Op = NxPatchOperationType.Replace,
                               .Path = "/qHyperCubeDef/qAlwaysFullyExpanded",
                               .Value = JsonConvert.ToString(value)
                           })
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether the rows of the pivot table
        ''' should be indented.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Property IndentRows() As Boolean
            Get
                Return Properties.HyperCubeDef.IndentMode
            End Get
            Set(value As Boolean)
                ' Same patch shape as AlwaysFullyExpanded; the value goes as JSON text.
                ApplyPatch(New NxPatch With {
                               .Op = NxPatchOperationType.Replace,
                               .Path = "/qHyperCubeDef/qIndentMode",
                               .Value = JsonConvert.ToString(value)
                           })
            End Set
        End Property
#End Region

#Region "Instance constructors"
        ''' <summary>
        ''' Creates a new QlikSensePivotTable object.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub New(ByVal pGenericObject As GenericObject)
            MyBase.New(pGenericObject)
        End Sub
#End Region
    End Class

End Namespace
