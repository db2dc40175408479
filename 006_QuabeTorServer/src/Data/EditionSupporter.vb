' Decides what the SaaS edition allows and recognises its built-in administrator.
' AuthenticateSaasEditionAdminUser checks credentials against the instance configuration and
' builds the admin user in memory. IsSaasEditionAdminLoggedOn later recognises that user in the
' request context by its name, its username and a password that still matches the configuration.
' IsSaasEditionRestricted combines the edition check with that login check. The SupportsEntity
' methods filter entity types by edition.
Namespace Data

  Friend Class EditionSupporter

    Private Shared ReadOnly Property SaasEditionAdminUserName As String = "saas_admin"
    Private Shared ReadOnly Property SaasEditionAdminUserCustomUsername As String = "saasadmin"
    Private Shared ReadOnly Property SaasEditionAdminLegacyUserCustomUsername As String = "583e13fb-58fa-4406-9037-74cf08a90921"

    Friend Shared Function IsSaasEditionRestricted() As Boolean
      ' Restrictions apply only in the SaaS edition, and they are lifted there while the built-in
      ' admin is the request's user.
      If Runtime.RuntimeContext.InstanceConfiguration.Edition <> Edition.Saas Then Return False
      If EditionSupporter.IsSaasEditionAdminLoggedOn Then Return False
      Return True
    End Function

    Friend Shared Function AuthenticateSaasEditionAdminUser(ByVal pUsername As String, ByVal pPassword As String) As Persistency.Entities.User
      Dim lInstanceConfiguration = Persistency.Entities.InstanceConfiguration.Read
      ' Both the current and the legacy username are accepted. Any other username, or a password
      ' that differs from the configured one, returns Nothing instead of throwing.
      If (pUsername <> EditionSupporter.SaasEditionAdminUserCustomUsername) And (pUsername <> EditionSupporter.SaasEditionAdminLegacyUserCustomUsername) Then Return Nothing
      If pPassword <> lInstanceConfiguration.SaasAdminPassword.PlainText Then Return Nothing
      lInstanceConfiguration = Nothing
      Return EditionSupporter.CreateSaasEditionAdminUser
    End Function

    Friend Shared Function CreateSaasEditionAdminUser() As Persistency.Entities.User
      Dim lUser As New Persistency.Entities.User
      With lUser
        ' The fixed Id and name give every created admin user the same identity.
        ' IsSaasEditionAdminLoggedOn depends on the name set here.
        .Id = New Guid("c11fe798-872d-4f49-9d83-97bd028f565d")
        .Name = EditionSupporter.SaasEditionAdminUserName
        .Type = Security.UserType.Administrator
        .HasCustomCredentials = True
        ' The language is looked up by its code. If no such language exists, FirstOrDefault leaves
        ' it Nothing.
        .Language = Runtime.RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.Language)(New Persistency.Querying.EntityPropertyQueryCondition("Code", Persistency.Querying.EntityPropertyQueryOperator.Equals, "en")).FirstOrDefault
        .CustomUsername = EditionSupporter.SaasEditionAdminUserCustomUsername
        .CustomPassword = Persistency.Entities.InstanceConfiguration.Read.SaasAdminPassword
      End With
      Return lUser
    End Function

    Friend Shared Function IsSaasEditionAdminLoggedOn() As Boolean
      If Runtime.RuntimeContext.InstanceConfiguration.Edition <> Edition.Saas Then Return False
      If Services.ServiceRequestContext.User Is Nothing Then
        Return False
      Else
        If (Services.ServiceRequestContext.User.Name = EditionSupporter.SaasEditionAdminUserName) AndAlso Services.ServiceRequestContext.User.HasCustomCredentials AndAlso ((Services.ServiceRequestContext.User.CustomUsername = EditionSupporter.SaasEditionAdminUserCustomUsername) Or (Services.ServiceRequestContext.User.CustomUsername = EditionSupporter.SaasEditionAdminLegacyUserCustomUsername)) Then
          ' The password is compared with the current configuration on each call. Changing the
          ' configured password therefore stops an admin user object that already exists from
          ' counting as logged on.
          If Services.ServiceRequestContext.User.CustomPassword.PlainText = Persistency.Entities.InstanceConfiguration.Read.SaasAdminPassword.PlainText Then Return True
        End If
      End If
      Return False
    End Function

    Friend Shared Function SupportsEntity(ByVal pEntity As Persistency.Entity) As Boolean
      Return EditionSupporter.SupportsEntityType(pEntity.GetType)
    End Function

    Friend Shared Function SupportsEntityType(ByVal pType As Type) As Boolean
      ' PrintContentAction is unsupported in every edition, so it is checked before the edition.
      If pType = GetType(Persistency.Entities.PrintContentAction) Then Return False
      Select Case Runtime.RuntimeContext.InstanceConfiguration.Edition
        Case Is = Edition.OnPremise
          Return True
        Case Is = Edition.Saas
          ' Types are matched exactly, so a subclass of a listed type still counts as supported.
          ' The listed types are excluded only in SaaS.
          Select Case pType
            Case GetType(Persistency.Entities.ActiveDirectoryUserDirectory),
                GetType(Persistency.Entities.ClickDatasourceButtonAction),
                GetType(Persistency.Entities.CsvFileUserDirectory),
                GetType(Persistency.Entities.RunApplicationAction),
                GetType(Persistency.Entities.SaveContentToFileSystemAction),
                GetType(Persistency.Entities.SaveDatasourceToFileSystemAction),
                GetType(Persistency.Entities.SaveReducedDatasourceToFileSystemAction),
                GetType(Persistency.Entities.SaveSplittedReportDocumentToFileSystemAction),
                GetType(Persistency.Entities.WriteTextFileAction),
                GetType(Persistency.Entities.XmlFileUserDirectory) : Return False
            Case Else : Return True
          End Select
        ' Any edition other than on-premise and SaaS throws.
        Case Else : Throw New Exception("The edition '" & Runtime.RuntimeContext.InstanceConfiguration.Edition.ToString & "' is not supported.")
      End Select
    End Function

    Friend Shared Function ReduceToSupportedEntityTypes(ByVal pTypes As IEnumerable(Of Type)) As IEnumerable(Of Type)
      ' Keeps the input order. For an unknown edition this throws as soon as it checks a type
      ' other than PrintContentAction.
      Dim lResult As New List(Of Type)
      For Each lType In pTypes
        If EditionSupporter.SupportsEntityType(lType) Then lResult.Add(lType)
      Next
      Return lResult
    End Function

  End Class

End Namespace
