Imports QuabeTor.Server.Extensions

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports Qlik.Engine

Namespace Connectors.QlikSense.Objects
    ''' <summary>
    ''' Base class for representing Qlik Sense objects.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class QlikSenseObject
        Implements IDisposable

#Region "Class properties"
        Private m_Layout As GenericObjectLayout = Nothing
        Private m_Properties As GenericObjectProperties = Nothing
#End Region

#Region "Instance properties"
        'PROPRIETA' PER ENGINE
        ''' <summary>
        ''' Gets the Qlik Sense properties of the current object.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Property Properties As GenericObjectProperties
            Get
                ' Fetched from the engine on first read and then cached; only ApplyPatches
                ' refreshes it.
                If m_Properties Is Nothing Then m_Properties = GenericObject.GetEffectiveProperties
                Return m_Properties
            End Get
            Private Set(value As GenericObjectProperties)
                m_Properties = value
            End Set
        End Property

        'PROPRIETA' PER ENGINE
        ''' <summary>
        ''' Gets the generic Qlik Sense object to which objects are attached.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property GenericObject() As GenericObject

        ''' <summary>
        ''' Gets the Qlik Sense layout of the current object.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Property Layout As GenericObjectLayout
            Get
                ' Cached like Properties and replaced only by ApplyPatches.
                If m_Layout Is Nothing Then m_Layout = GenericObject.GetLayout
                Return m_Layout
            End Get
            Private Set(value As GenericObjectLayout)
                m_Layout = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether the titles should be shown.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Property ShowTitles() As Boolean
            Get
                Return Properties.Get(Of Boolean)("showTitles")
            End Get
            Set(value As Boolean)
                ' Patch values are JSON text, so the Boolean is serialized to true or false.
                ApplyPatch(New NxPatch With {
                               .Op = NxPatchOperationType.Replace,
                               .Path = "/showTitles",
                               .Value = JsonConvert.ToString(value)
                           })
            End Set
        End Property

        'DISPOSAL
        ''' <summary>
        ''' Gets whether this object has already been disposed.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Property IsDisposed As Boolean = False
#End Region

#Region "Instance constructors"
        ''' <summary>
        ''' Creates a new QlikSenseObject object.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub New(ByVal pGenericObject As GenericObject)
            Me.GenericObject = pGenericObject
        End Sub
#End Region

#Region "Instance methods"
        'AGGIORNAMENTO APP
        ''' <summary>
        ''' Replaces the actual property baggage of the current object.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub ApplyPatch(ByVal pPatch As NxPatch)
            ApplyPatches(New NxPatch() {pPatch})
        End Sub

        ''' <summary>
        ''' Replaces the actual property baggage of the current object.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub ApplyPatches(ByVal ParamArray pPatches As NxPatch())
            With GenericObject
                ' True requests soft patches, which the engine applies to the session without
                ' saving them in the app.
                .ApplyPatches(pPatches, True)

                'Reload the layout and properties.
                Layout = .GetLayout()
                ' Both caches are refreshed right after patching so later reads see the patched
                ' state, not the values cached before.
                Properties = .GetEffectiveProperties()
            End With
        End Sub

        'GESTIONE PROPRIETA
        ''' <summary>
        ''' Gets the property located to the specified path.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function GetProperty(Of T)(ByVal pPath As String, Optional ByVal pDefaultValue As T = Nothing) As T
            ' Paths are slash-separated and relative to the layout, with no leading slash:
            ' "/showTitles" yields an empty root and returns the default. A numeric segment after
            ' an array is used as its index. Example: "qHyperCubeDef/qDimensions/0/qDef" walks
            ' qHyperCubeDef, then qDimensions, takes element 0 and reads qDef from it.
            Dim lParts As String()
            Dim lPartName As String
            Dim lSteps As New List(Of String)
            Dim lLastStep As String
            Dim lToken As JToken = Nothing

            'Extract the various parts of the path.
            lParts = pPath.Split("/"c)

            'Build the simplified steps.
            For lIndex As Integer = 0 To lParts.Length - 2
                lSteps.Add(lParts(lIndex))
            Next

            'Get the last property name.
            lLastStep = lParts.Last

            'Browse the pieces.
            If lSteps.Count = 0 Then
                ' A single-segment path reads a top-level layout property; a missing one yields
                ' the default rather than an error.
                If Not Layout.GetAllProperties(False).Contains(lLastStep) Then
                    Return pDefaultValue
                Else
                    Return Layout.Get(Of T)(lLastStep)
                End If
            Else
                'Check the root existence.
                If Not Layout.GetAllProperties(False).Contains(lSteps.First) Then Return pDefaultValue

                lToken = Layout.Get(Of JObject)(lSteps.First)
                For lIndex As Integer = 1 To lSteps.Count - 1
                    ' Both type checks run in the same pass, so a step that lands on an array at
                    ' once consumes the following segment as its index.
                    If TypeOf lToken Is JObject Then
                        'Get the next element of the path.
                        If lToken(lSteps(lIndex)) Is Nothing Then
                            Return pDefaultValue
                        Else
                            lToken = lToken(lSteps(lIndex))
                        End If
                    End If
                    If TypeOf lToken Is JArray AndAlso lIndex + 1 < lSteps.Count Then
                        'Get the next element of the path inside the array.
                        If DirectCast(lToken, JArray).Count <= Convert.ToInt32(lSteps(lIndex + 1)) Then
                            Return pDefaultValue
                        Else
                            lToken = lToken(Convert.ToInt32(lSteps(lIndex + 1)))

                            'Skip one because the indexer has been used.
                            lIndex += 1
                        End If
                    End If
                Next

                'Return the value.
                Dim lLastKey As Object = lLastStep
                If TypeOf lToken Is JArray Then
                    If DirectCast(lToken, JArray).Count <= Convert.ToInt32(lLastStep) Then Return pDefaultValue
                    lLastKey = Convert.ToInt32(lLastStep)
                End If
                If lToken(lLastKey) Is Nothing Then
                    ' A missing leaf also yields the default; Value(Of T) converts the JSON token
                    ' to T.
                    Return pDefaultValue
                Else
                    Return lToken.Value(Of T)(lLastKey)
                End If
            End If
        End Function

        'DISPOSAL
        ''' <summary>
        ''' Disposes this object.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub Dispose() Implements IDisposable.Dispose
            'Skip if already disposed.
            If Not IsDisposed Then
                ' The flag is set before PerformDispose, so a second call does nothing even if the
                ' first disposal threw.
                IsDisposed = True

                'Perform the disposal action.
                PerformDispose()
            End If

            'Suppress finalization.
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Performs the action of disposing this object.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub PerformDispose()
            'Dispose the layout and properties.
            Layout.Dispose()
            ' Layout and Properties go through the lazy getters, so a value never read is fetched
            ' from the engine here before being disposed.
            Properties.Dispose()
        End Sub
#End Region

        Public Sub GetPropertyPaths()
            Dim lAllProps As String = String.Join(System.Environment.NewLine, GenericObject.Layout.GetAllPropertyPaths(True))
            Dim lCurrent As String = Layout.ToString

            System.Diagnostics.Debugger.Break()
        End Sub
    End Class

End Namespace
