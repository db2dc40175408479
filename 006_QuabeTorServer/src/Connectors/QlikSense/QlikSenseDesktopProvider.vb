Imports System.IO
Imports System.Threading
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime

Imports QuabeTor.Server.Web

Imports Qlik.Engine

Namespace Connectors.QlikSense
    ''' <summary>
    ''' Connection provider for Qlik Sense Desktop.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class QlikSenseDesktopProvider

        ''' <summary>
        ''' Guards the shared CachedLocation. GetLocation has no lock of its own, so callers hold
        ''' the write lock, as GetApps and ConnectToApp do.
        ''' </summary>
        Private Shared ReadOnly Property Lock As ReaderWriterLockSlim = New ReaderWriterLockSlim(LockRecursionPolicy.NoRecursion)
        Private Shared Property CachedLocation As Location = Nothing

#Region "GESTIONE DELLE LOCATION"
        'GESTIONE DELLA CACHE
        ''' <summary>
        ''' Gets the local location.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function GetLocation() As Location
            'Check if the location was already obtained.
            If CachedLocation IsNot Nothing AndAlso Not IsLocationValid(CachedLocation) Then
                ' A cached location that does not list its apps within two minutes is disposed and
                ' rebuilt. Every call with a cached location pays this check.
                CachedLocation.Dispose()
                CachedLocation = Nothing
            End If

            'Check if the location was already obtained.
            If CachedLocation Is Nothing Then
                'Get the location.
                CachedLocation = Location.FromUri("http://127.0.0.1:4848")

                'Connect directly to the personal edition.
                CachedLocation.AsDirectConnectionToPersonalEdition()
            End If

            Return CachedLocation
        End Function

        Private Shared Function IsLocationValid(ByVal pLocation As Location) As Boolean
            'Check that the location answers in time.
            Try
                ' Wait returns False if the listing is not done in two minutes; a faulted listing
                ' throws from Wait and also gives False.
                Return pLocation.GetAppIdentifiersAsync().Wait(TimeSpan.FromMinutes(2))
            Catch ex As Exception
                Return False
            End Try
        End Function
#End Region

#Region "Class methods"
        'GESTIONE DEGLI USER APP
        ''' <summary>
        ''' Gets all Qlik Sense user apps published in the local QRS.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetApps() As IEnumerable(Of QlikSenseAppReference)
            Dim lReturnValue As New List(Of QlikSenseAppReference)
            Dim lStream As String = String.Empty
            Dim lLocation As Location = Nothing
            Dim lDocumentsPath As String = String.Empty

            'Get the current user Documents path.
            lDocumentsPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

            'Ensure the path ends with a backslash.
            If Not lDocumentsPath.EndsWith("\") Then lDocumentsPath = lDocumentsPath & "\"

            'Add the personal Qlik Sense path.
            lDocumentsPath = lDocumentsPath & "Qlik\Sense\Apps"

            'Lock.
            Lock.EnterWriteLock()

            ' The lock is released on return and on exceptions alike.
            Try
                'Get the location.
                lLocation = GetLocation()

                'Get all app identifiers.
                For Each lAppIdentifier As IAppIdentifier In lLocation.GetAppIdentifiers()
                    'Set the stream name.
                    lStream = String.Empty

                    'Check if the stream is a documents subfolder.
                    If Path.GetDirectoryName(lAppIdentifier.AppId).ToLower <> lDocumentsPath.ToLower Then
                        'It's a folder; the stream is the last part of the path.
                        lStream = Path.GetDirectoryName(lAppIdentifier.AppId)
                        ' Apps directly in Documents\Qlik\Sense\Apps get an empty stream, and
                        ' others take their parent folder name. Example: ...\Apps\Sales\Budget.qvf
                        ' gives "Sales". The comparison ignores case.
                        lStream = lStream.Substring(lStream.LastIndexOf("\") + 1)
                    End If

                    'Add the app reference.
                    lReturnValue.Add(New QlikSenseAppReference(lAppIdentifier.AppId,
                                                               lAppIdentifier.Title,
                                                               lStream))
                Next

                Return lReturnValue
            Finally
                'Unlock.
                Lock.ExitWriteLock()
            End Try
        End Function

        'GESTIONE DELLE CONNESSIONI
        ''' <summary>
        ''' Connect to a local Qlik Sense Desktop app.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function ConnectToApp(ByVal pDatasource As QlikSenseDesktopAppDatasource) As QlikSenseAppConnector
            Dim lSession As Session = Nothing
            Dim lLocation As Location = Nothing
            Dim lApp As App = Nothing
            Dim lAppIdentifier As AppIdentifier = Nothing

            'Lock.
            Lock.EnterWriteLock()

            ' Session names carry a new GUID, so each connection opens its own engine session.
            Try
                'Get the location.
                lLocation = GetLocation()

                'Set the app identifier.
                lAppIdentifier = New AppIdentifier With {
                                        .AppId = pDatasource.AppId
                                    }

                'Attempt to create a new session object.
                lSession = Session.WithApp(lAppIdentifier, "mdsession_" & Guid.NewGuid.ToString)

                'Connect to the Qlik Sense application.
                lApp = lLocation.App(lAppIdentifier, lSession, False)

                'Return a new app connector.
                Return New QlikSenseAppConnector(pDatasource,
                                                 lApp,
                                                 lAppIdentifier,
                                                 New QlikSenseLocation(lLocation),
                                                 RuntimeContext.Credentials,
                                                 WebBrowser.CreateInstance)
            Catch ex As Threading.ThreadAbortException
                ' Thread aborts are rethrown as they are, not wrapped; every other failure is
                ' wrapped with the app id.
                Throw
            Catch lEx As Exception
                Throw New Exception("Could not connect to Qlik Sense Desktop app '" & pDatasource.AppId & "'.", lEx)
            Finally
                'Unlock.
                Lock.ExitWriteLock()
            End Try
        End Function
#End Region
    End Class

End Namespace
