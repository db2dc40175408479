' Holds connection and authentication settings for a Qlik Sense SaaS app datasource and builds
' QsSaasConnector instances from them. AuthenticationType decides which arguments go to the
' connector and whether the Impersonation feature is reported. Identities given as an e-mail
' address are turned into a user subject through a connector lookup, so later code deals with
' subjects. Validation adds only the AppId check to the base rules.
Option Strict On
Option Explicit On
Option Infer Off

Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Connectors.QlikSense
Imports QuabeTor.Server.Data

Namespace Persistency.Entities


    Friend Class QlikSenseSaasAppDatasource
        Inherits QlikSenseAppDatasource

        ''' <summary>
        ''' Parameterless constructor for serialization support.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Url = String.Empty
            Me.AuthenticationType = QlikSenseSaasAppDatasourceAuthenticationType.ApiKey
            Me.ApiKey = String.Empty
            Me.JwtKeyId = String.Empty
            Me.JwtIssuer = String.Empty
            Me.JwtPrivateKeyPem = String.Empty
            Me.DefaultUserSubject = String.Empty
            Me.AppId = String.Empty
        End Sub


        <EntityProperty>
        Friend Property Url As String


        <EntityProperty>
        Friend Property AuthenticationType As QlikSenseSaasAppDatasourceAuthenticationType


        <EntityProperty(EntityPropertyFeature.InternalSecret)>
        Friend Property ApiKey As String


        <EntityProperty>
        Friend Property JwtKeyId As String


        <EntityProperty>
        Friend Property JwtIssuer As String


        <EntityProperty(EntityPropertyFeature.InternalSecret)>
        Friend Property JwtPrivateKeyPem As String


        <EntityProperty>
        Friend Property DefaultUserSubject As String


        <EntityProperty>
        Friend Property AppId As String


        Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
            MyBase.CollectValidationMessages(pResult)

            ' At this level only AppId is required; Url and keys are not checked here.
            If Me.AppId = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("AppId"))
        End Sub

        Friend Overrides Function GetFeatures() As DatasourceFeature()
            Dim x As New List(Of DatasourceFeature)
            x.AddRange(MyBase.GetFeatures())

            ' The result is the base feature list, plus Impersonation when that mode is selected.
            ' With ApiKey the result equals the base list.
            If Me.AuthenticationType = QlikSenseSaasAppDatasourceAuthenticationType.Impersonation Then x.Add(DatasourceFeature.Impersonation)

            Return x.ToArray()
        End Function

        Friend Overrides Function GetSupportedIdentityTypes() As DatasourceIdentityType()
            Return {Data.DatasourceIdentityType.SubjectOrAccountIdentifier, Data.DatasourceIdentityType.EMailAddress}
        End Function

        ''' <summary>
        ''' An e-mail identity is resolved to a subject: the directory is cleared and UserId is
        ''' replaced by the subject the SaaS connector returns for that address. Subject identities
        ''' are left unchanged, and any other identity type throws. The lookup connector is created
        ''' with no identity, so in Impersonation mode it acts as DefaultUserSubject.
        ''' </summary>
        Friend Overrides Sub UpgradeToSubjectOrAccountNameIdentity(pUserIdentity As UserIdentity, pIdentityType As DatasourceIdentityType)
            If pIdentityType = DatasourceIdentityType.EMailAddress Then
                pUserIdentity.UserDirectory = String.Empty
                ' DirectCast holds because every non-throwing path of CreateQsConnection returns a
                ' QsSaasConnector.
                pUserIdentity.UserId = DirectCast(Me.CreateQsConnection(Nothing), QsSaasConnector).GetUserSubjectByEMailAddress(pUserIdentity.UserId)
            ElseIf pIdentityType <> DatasourceIdentityType.SubjectOrAccountIdentifier Then

                Throw New Exception("Datasources of type '" + Me.GetType().Name + "' do not support upgrading identities.")
            End If
        End Sub

        Friend Overrides Function GetAppId() As String
            Return Me.AppId
        End Function

        Friend Overrides Function CreateQsConnection(pIdentity As UserIdentity) As QsConnector
            Select Case Me.AuthenticationType
                Case QlikSenseSaasAppDatasourceAuthenticationType.ApiKey
                    Return New QsSaasConnector(Me.Url, Me.ApiKey, Nothing, String.Empty, String.Empty, String.Empty)

                Case QlikSenseSaasAppDatasourceAuthenticationType.Impersonation
                    ' When no identity is supplied, a fallback identity with an empty directory
                    ' and DefaultUserSubject as user id is used. The JWT key id, issuer and
                    ' private key are passed only in this mode.
                    Return New QsSaasConnector(Me.Url, Me.ApiKey, If(pIdentity Is Nothing, New UserIdentity(String.Empty, Me.DefaultUserSubject), pIdentity), Me.JwtKeyId, Me.JwtIssuer, Me.JwtPrivateKeyPem)

                Case Else
                    ' Reached for stored values outside the enum, such as 1, which has no member.
                    Throw New Exception("The authentication type '" + Me.AuthenticationType.ToString() + "' is not supported.")
            End Select
        End Function


        Friend Enum QlikSenseSaasAppDatasourceAuthenticationType As Byte
            ApiKey = 0
            Impersonation = 2
        End Enum
    End Class


End Namespace
