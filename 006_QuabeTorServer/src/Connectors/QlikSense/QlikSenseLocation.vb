Imports QuabeTor.Server.Web
Imports Qlik.Engine

Namespace Connectors.QlikSense
    ''' <summary>
    ''' Provider for Qlik Sense Cloud and Desktop locations.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class QlikSenseLocation
        Implements IDisposable

#Region "Class properties"
        ''' <summary>
        ''' Exactly one of Location or QcsLocation is set, depending on the constructor; the URL
        ''' methods test QcsLocation first.
        ''' </summary>
        Private ReadOnly Property Location As Location
        Private ReadOnly Property QcsUrl As String = String.Empty
        Private ReadOnly Property QcsLocation As QcsLocation = Nothing

        Private Property IsDisposed As Boolean = False
#End Region

#Region "Instance constructors"
        ''' <summary>
        ''' Creates a new QlikSenseLocation.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub New(ByVal pLocation As Location)
            Location = pLocation
        End Sub

        Friend Sub New(ByVal pLocation As QcsLocation, ByVal pUrl As String)
            ' One trailing slash is removed so the "/single/" suffixes below do not produce a
            ' double slash.
            pUrl = If(pUrl.EndsWith("/"), pUrl.Substring(0, pUrl.Length - 1), pUrl)

            'Keep the url and the location.
            QcsUrl = pUrl
            QcsLocation = pLocation
        End Sub
#End Region

#Region "Instance methods"
        ''' <summary>
        ''' Builds the sheet link opened in analysis state and throws when neither location was
        ''' supplied.
        ''' </summary>
        Friend Function GetBaseVisitorUrl(ByVal pAppId As AppIdentifier, ByVal pSheetId As String) As String
            Dim lInnerUrl As UriBuilder

            'Build the visitor URL to the app.
            If QcsLocation IsNot Nothing Then
                'Build the client sheet URL.
                lInnerUrl = New UriBuilder(QcsLocation.ServerUri)

                ' The app and sheet ids are URI-encoded and appended to whatever path ServerUri
                ' already has.
                lInnerUrl.Path &= "sense/app/" & WebSupporter.EncodeUriComponent(pAppId.AppId) & "/sheet/" & WebSupporter.EncodeUriComponent(pSheetId) & "/state/analysis"

                'Return the sheet URL.
                Return lInnerUrl.ToString
            ElseIf Location IsNot Nothing Then
                'Build the client sheet URL.
                lInnerUrl = New UriBuilder(Location.ServerUri)

                lInnerUrl.Path &= "sense/app/" & WebSupporter.EncodeUriComponent(pAppId.AppId) & "/sheet/" & WebSupporter.EncodeUriComponent(pSheetId) & "/state/analysis"

                'Return the sheet URL.
                Return lInnerUrl.ToString
            Else
                'No action.
                Throw New Exception("The single object URL could not be constructed because no location has been provided.")
            End If
        End Function

        ''' <summary>
        ''' Gets the url to connect to a Qlik Sense app through a single object connection.
        ''' </summary>
        ''' <param name="pAppId">Sense app identification object.</param>
        ''' <param name="pObjectId">Sense object identification object.</param>
        ''' <param name="pVisualizationType"></param>
        ''' <param name="pSession"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function GetSingleObjectUrl(ByVal pAppId As AppIdentifier, ByVal pObjectId As String, ByVal pVisualizationType As QlikSenseVisualizationType, ByVal pSession As ISession) As String
            Dim lReturnValue As String = String.Empty

            If QcsLocation IsNot Nothing Then
                'Build the single visualization URL.
                Select Case pVisualizationType
                    ' opt=nointeraction,noselections asks the single-object page to render without
                    ' interaction or selections; the cloud form carries no identity parameter.
                    Case QlikSenseVisualizationType.Sheet
                        'Append the sheet identifier.
                        Return QcsUrl & "/single/?appid=" & pAppId.AppId & "&sheet=" & pObjectId & "&opt=nointeraction,noselections"
                    Case QlikSenseVisualizationType.SingleObject
                        'Append the object identifier.
                        Return QcsUrl & "/single/?appid=" & pAppId.AppId & "&obj=" & pObjectId & "&opt=nointeraction,noselections"
                    Case Else
                        Throw New Exception("A single object URL cannot be constructed for visualization type '" & pVisualizationType.ToString & "'.")
                End Select
            ElseIf Location IsNot Nothing Then
                'Compose the base URL to the Sense server.
                lReturnValue = Location.ServerUri.ToString

                ' Makes sure the appended query starts right after a slash, whatever ServerUri
                ' ends with.
                If Not lReturnValue.EndsWith("/") Then lReturnValue += "/"

                'Append the appid and the identity field.
                lReturnValue += "single?appid=" & WebSupporter.EncodeUriComponent(pAppId.AppId)
                ' The identity is the session token after its last slash. With no slash,
                ' LastIndexOf gives -1 and the whole token is used. Example: "a/b/s1" gives "s1".
                lReturnValue += "&identity=" & WebSupporter.EncodeUriComponent(pSession.SessionToken.Substring(pSession.SessionToken.LastIndexOf("/") + 1))

                'Build the single visualization URL.
                Select Case pVisualizationType
                    Case QlikSenseVisualizationType.Sheet
                        'Append the sheet identifier.
                        lReturnValue += "&sheet=" & WebSupporter.EncodeUriComponent(pObjectId)
                    Case QlikSenseVisualizationType.SingleObject
                        'Append the object identifier.
                        lReturnValue += "&obj=" & WebSupporter.EncodeUriComponent(pObjectId)
                    Case Else
                        Throw New Exception("A single object URL cannot be constructed for visualization type '" & pVisualizationType.ToString & "'.")
                End Select

                'Ensure that the URL contains the virtual proxy path.
                lReturnValue = GetVirtualProxyPathInjectedUrl(New Uri(lReturnValue))

                'Return the URL.
                Return lReturnValue
            Else
                'No action.
                Throw New Exception("The single object URL could not be constructed because no location has been provided.")
            End If
        End Function

        ''' <summary>
        ''' Gets the Uri dinamically injecting the virtual proxy path of the location.
        ''' </summary>
        ''' <param name="pUri"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetVirtualProxyPathInjectedUrl(ByVal pUri As Uri) As String
            ' With virtual proxy path vp, the path and query "/single?appid=a" becomes
            ' "/vp/single?appid=a". An empty or missing proxy path leaves the URI unchanged. Only
            ' the desktop Location is read here.
            Dim lReturnValue As String = String.Empty

            'Check whether the virtual proxy path is undefined.
            If Location.VirtualProxyPath Is Nothing OrElse Location.VirtualProxyPath = String.Empty Then Return pUri.ToString

            'Replace the path.
            lReturnValue = pUri.ToString.Replace(pUri.PathAndQuery, "/" & Location.VirtualProxyPath & pUri.PathAndQuery)

            Return lReturnValue
        End Function

        'DISPOSAL
        ''' <summary>
        ''' Disposes the instance.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub Dispose() Implements IDisposable.Dispose
            'Dispose the underlying connection object (if still active).
            If Not IsDisposed Then
                ' Only the desktop Location is disposed here; a QcsLocation held by this instance
                ' is left alone.
                If Location IsNot Nothing Then
                    Location.Dispose()
                End If

                'Mark as disposed.
                IsDisposed = True
            End If

            'Suppress finalization.
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class

End Namespace
