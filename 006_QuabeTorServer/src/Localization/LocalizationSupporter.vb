' Builds and resolves localizable text whose phrases are [@key@] tokens looked up in a
' LanguageDictionary. LocalizableString holds a phrase with positional parameters, each itself a
' LocalizableString. The resulting tree is resolved recursively in GetLocalizedText, by default
' against the current service request context's dictionary, and can be written to and read from a
' binary stream. LocalizationSupporter builds dotted keys for enum values, booleans, entity types,
' properties, child lists, calendar names and task executions, mostly under a Core root.
' LocalizationAttribute lets an enum type supply its own root instead.
Namespace Localization

  ''' <summary>Represents the namespace that should be used to cast phrases for types declared in the same assembly.</summary>
  <AttributeUsage(AttributeTargets.All, AllowMultiple:=False, Inherited:=True)> _
  Friend Class LocalizationAttribute : Inherits Attribute

    ''' <summary>
    ''' GetEnumValueCaption uses this root in place of its Core-based key paths.
    ''' </summary>
    Private _LocalizationNamespace As String = String.Empty

    Public Sub New(pLocalizationNamespace As String)
      MyBase.New()
      _LocalizationNamespace = pLocalizationNamespace
    End Sub

    Friend ReadOnly Property LocalizationNamespace As String
      Get
        Return _LocalizationNamespace
      End Get
    End Property

  End Class

  Friend Class LocalizableString

    Private _Phrase As String = String.Empty
    Private _Parameters As New List(Of LocalizableString)

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' A call without parameters passes an empty array, which leaves the list empty.
    ''' </summary>
    Friend Sub New(pPhrase As String, ParamArray pParameters As LocalizableString())
      MyBase.New()
      Me.Phrase = pPhrase
      Me.Parameters.AddRange(pParameters)
    End Sub

    Friend Property Phrase As String
      Get
        Return _Phrase
      End Get
      Set(value As String)
        _Phrase = value
      End Set
    End Property

    Friend ReadOnly Property Parameters As List(Of LocalizableString)
      Get
        Return _Parameters
      End Get
    End Property

    ''' <summary>
    ''' Goes through Localize, so each parameter's text, resolved recursively the same way, is
    ''' HTML-encoded where it is inserted; this phrase's own text is not.
    ''' </summary>
    Friend Function GetLocalizedText(pDictionary As LanguageDictionary) As String
      Return pDictionary.Localize(Me.Phrase, Me.Parameters.ToArray)
    End Function

    Friend Function GetLocalizedText() As String
      ' Resolves against whatever dictionary the service request context exposes at call time.
      Return GetLocalizedText(Services.ServiceRequestContext.LanguageDictionary)
    End Function

    Friend Sub AppendParameter(pParameter As LocalizableString)
      ' The placeholder number is the count before the add, so it matches the new parameter's
      ' index. "Saved by " with no parameters becomes "Saved by %0%", and a second call appends
      ' %1%.
      Me.Phrase = String.Concat(Me.Phrase, "%", Me.Parameters.Count.ToString(), "%")
      Me.Parameters.Add(pParameter)
    End Sub

    Public Shared Widening Operator CType(pString As String) As LocalizableString
      Return New LocalizableString(pString)
    End Operator

    Friend Sub Serialize(pWriter As System.IO.BinaryWriter)
      ' Writes the phrase length-prefixed, then the parameter count as an Int32, then each
      ' parameter depth-first in the same layout; Deserialize reads in exactly this order.
      ' BinaryWriter rejects a Nothing phrase.
      pWriter.Write(Me.Phrase)
      pWriter.Write(Me.Parameters.Count)
      For Each aParameter In Me.Parameters
        aParameter.Serialize(pWriter)
      Next
    End Sub

    Friend Shared Function Deserialize(pReader As System.IO.BinaryReader) As LocalizableString
      Dim aLocalizableString As LocalizableString = Nothing
      aLocalizableString = New LocalizableString(pReader.ReadString())
      ' The upper bound is read once before the loop, so this level's count is consumed before the
      ' nested calls read their own parameters. A count of 0 runs no iterations.
      For i As Integer = 0 To pReader.ReadInt32() - 1
        aLocalizableString.Parameters.Add(LocalizableString.Deserialize(pReader))
      Next
      Return aLocalizableString
    End Function

  End Class

  Friend Class LocalizationSupporter

    Friend Shared Function GetEnumValueCaption(pValue As [Enum]) As LocalizableString
      Dim aType As Type = pValue.GetType
      Dim aLocalizationAttribute As LocalizationAttribute = Nothing
      aLocalizationAttribute = CType(aType.GetCustomAttributes(GetType(LocalizationAttribute), True).FirstOrDefault, LocalizationAttribute)
      If aLocalizationAttribute IsNot Nothing Then
        ' Type.Name excludes the namespace, so enums with the same name under one root share keys.
        Return New LocalizableString(String.Concat("[@", aLocalizationAttribute.LocalizationNamespace, ".Enum.", aType.Name, ".Value.", pValue.ToString(), "@]"))
      Else
        If aType.DeclaringType Is Nothing Then
          Return New LocalizableString(String.Concat("[@Core.Enum.", aType.Name, ".Value.", pValue.ToString(), "@]"))
        Else
          If Persistency.Model.EntityModel.IsEntityType(aType.DeclaringType) Then
            Return New LocalizableString(String.Concat("[@", GetEntityTypeRootNamespace(aType.DeclaringType), ".Enum.", aType.Name, ".Value.", pValue.ToString(), "@]"))
          Else
            Return New LocalizableString(String.Concat("[@Core.Enum.", aType.DeclaringType.Name, ".", aType.Name, ".Value.", pValue.ToString(), "@]"))
          End If
        End If
      End If
    End Function

    Friend Shared Function GetBooleanValuePhrase(pValue As Boolean) As String
      ' Boolean.ToString gives "True" or "False", so the keys are Core.Phrase.Boolean.True and
      ' Core.Phrase.Boolean.False.
      Return String.Concat("[@Core.Phrase.Boolean.", pValue.ToString(), "@]")
    End Function

    Friend Shared Function GetLocalizedBooleanValue(pValue As Boolean, pDictionary As LanguageDictionary) As String
      ' If the dictionary lacks the key, the token text comes back unchanged.
      Return pDictionary.Localize(GetBooleanValuePhrase(pValue))
    End Function

    Friend Shared Function GetLocalizedBooleanValue(pValue As Boolean) As String
      Return GetLocalizedBooleanValue(pValue, Services.ServiceRequestContext.LanguageDictionary)
    End Function

    Friend Shared Function GetEntityTypeRootNamespace(pType As Type) As String
      ' Uses the short type name, so any type named Task gets "Core.Entity.Task" whatever its
      ' namespace. Every entity key below builds on this root.
      Return String.Concat("Core.Entity.", pType.Name)
    End Function

    Friend Shared Function GetEntityTypeRootNamespace(pEntity As Persistency.Entity) As String
      ' Uses the runtime type, so a derived entity gets its own root rather than the root of the
      ' declared type.
      Return GetEntityTypeRootNamespace(pEntity.GetType)
    End Function

    Friend Shared Function GetEntityTypeSingularName(pType As Type) As LocalizableString
      ' Entity metadata keys have the form Root.Meta.part, e.g.
      ' "[@Core.Entity.Task.Meta.Name.Singular@]". The title and description builders below use
      ' the same root.
      Return New LocalizableString(String.Concat("[@", GetEntityTypeRootNamespace(pType), ".Meta.Name.Singular@]"))
    End Function

    Friend Shared Function GetEntityTypeItemTitle(pType As Type) As LocalizableString
      Return New LocalizableString(String.Concat("[@", GetEntityTypeRootNamespace(pType), ".Meta.Item.Title@]"))
    End Function

    Friend Shared Function GetEntityTypeItemDescription(pEntityType As Type) As LocalizableString
      Return New LocalizableString(String.Concat("[@", GetEntityTypeRootNamespace(pEntityType), ".Meta.Item.Description@]"))
    End Function

    Friend Shared Function GetEntityPropertyCaption(pEntityType As Type, pPropertyName As String) As LocalizableString
      Dim aType As Type = pEntityType
      Dim aBaseType As Type = Nothing
      Do
        aBaseType = Persistency.Model.EntityModel.GetEntityDefinition(aType.BaseType).GetUnderlyingType()
        If Persistency.Model.EntityModel.GetEntityDefinition(aBaseType).HasProperty(pPropertyName) Then
          aType = aBaseType
        Else
          Exit Do
        End If
      Loop
      Return New LocalizableString(String.Concat("[@", GetEntityTypeRootNamespace(aType), ".Property.", pPropertyName, "@]"))
    End Function

    ''' <summary>
    ''' Same upward walk as GetEntityPropertyCaption, but tested against child entity lists and
    ''' keyed with the ChildEntityList segment.
    ''' </summary>
    Friend Shared Function GetEntityChildEntityListCaption(pEntityType As Type, pChildEntityListName As String) As LocalizableString
      Dim aType As Type = pEntityType
      Dim aBaseType As Type = Nothing
      Do
        aBaseType = Persistency.Model.EntityModel.GetEntityDefinition(aType.BaseType).GetUnderlyingType()
        If Persistency.Model.EntityModel.GetEntityDefinition(aBaseType).HasChildEntityList(pChildEntityListName) Then
          aType = aBaseType
        Else
          Exit Do
        End If
      Loop
      Return New LocalizableString(String.Concat("[@", GetEntityTypeRootNamespace(aType), ".ChildEntityList.", pChildEntityListName, "@]"))
    End Function

    Friend Shared Function GetEntityCaptionPhrase(pType As Type) As String
      Return GetEntityCaptionPhrase(pType, String.Empty)
    End Function

    Friend Shared Function GetEntityCaptionPhrase(pType As Type, pCaptionType As String) As String
      ' An empty caption type gives "[@Core.Entity.Task.Meta.Caption@]" and "Short" gives
      ' "[@Core.Entity.Task.Meta.Caption.Short@]". In Visual Basic a Nothing string equals
      ' String.Empty here, so Nothing also adds no suffix. Returns a raw phrase string, not a
      ' LocalizableString.
      Return String.Concat("[@", GetEntityTypeRootNamespace(pType), ".Meta.Caption", If(pCaptionType = String.Empty, String.Empty, String.Concat(".", pCaptionType)), "@]")
    End Function

    Friend Shared Function GetLocalizedMonthName(pMonth As Integer) As String
      ' The "00" format pads to two digits, so March (3) gives "[@Core.Phrase.MonthName.03@]".
      Return Services.ServiceRequestContext.LanguageDictionary.Localize(String.Concat("[@Core.Phrase.MonthName.", pMonth.ToString("00"), "@]"))
    End Function

    Friend Shared Function GetLocalizedDayOfWeekCode(pDayOfWeek As DayOfWeek) As String
      ' DayOfWeek converts to 0 for Sunday through 6 for Saturday, so Monday gives
      ' "[@Core.Phrase.DayOfWeekCode.1@]".
      Return Services.ServiceRequestContext.LanguageDictionary.Localize(String.Concat("[@Core.Phrase.DayOfWeekCode.", Convert.ToByte(pDayOfWeek).ToString(), "@]"))
    End Function

    Friend Shared Function GetLocalizedDayOfWeekName(pDayOfWeek As DayOfWeek) As String
      Return Services.ServiceRequestContext.LanguageDictionary.Localize(String.Concat("[@Core.Phrase.DayOfWeekName.", Convert.ToByte(pDayOfWeek).ToString(), "@]"))
    End Function

    ''' <summary>
    ''' Dispatches on the exact runtime type using =, so a subclass of a listed type does not match.
    ''' Task, alert and subscription executions take the entity's name, and requested executions are
    ''' named after their request. Any execution, request or specification type not listed falls
    ''' through to the exception at the end.
    ''' </summary>
    Friend Shared Function GetExecutionName(pPastTaskExecution As QuabeTor.Server.Persistency.Entities.PastTaskExecution) As LocalizableString
      Dim aExecutionType As Type = pPastTaskExecution.GetType()
      If aExecutionType = GetType(Persistency.Entities.PastScheduledTaskExecution) Then
        Return CType(pPastTaskExecution, Persistency.Entities.PastScheduledTaskExecution).Task.Name
      ElseIf aExecutionType = GetType(Persistency.Entities.PastInitiatedTaskExecution) Then
        Return CType(pPastTaskExecution, Persistency.Entities.PastInitiatedTaskExecution).Task.Name
      ElseIf aExecutionType = GetType(Persistency.Entities.PastRequestedTaskExecution) Then
        Dim aRequestedTaskExecution As Persistency.Entities.PastRequestedTaskExecution = pPastTaskExecution
        Dim aRequestType As Type = aRequestedTaskExecution.Request.GetType()
        If aRequestType = GetType(Persistency.Entities.CreateReportDocumentRequest) Then
          Dim aCreateReportDocumentRequest As Persistency.Entities.CreateReportDocumentRequest = aRequestedTaskExecution.Request.CastAs(Of Persistency.Entities.CreateReportDocumentRequest)()
          Dim aSpecificationType As Type = aCreateReportDocumentRequest.Specification.GetType()
          If aSpecificationType = GetType(Persistency.Entities.CreateReportDocumentFromReportSpecification) Then
            ' The report name becomes parameter %0% of the FromReport phrase.
            Return New LocalizableString("[@Core.Phrase.Execution.Name.ReportDocumentRequest.FromReport@]", aCreateReportDocumentRequest.Specification.CastAs(Of Persistency.Entities.CreateReportDocumentFromReportSpecification).Report.Name)
          ElseIf aSpecificationType = GetType(Persistency.Entities.CreateReportDocumentFromDatasourceObjectSpecification) Then
            ' The datasource name and the object title become parameters 0 and 1, in that order.
            Return New LocalizableString("[@Core.Phrase.Execution.Name.ReportDocumentRequest.FromDatasourceObject@]", aCreateReportDocumentRequest.Specification.CastAs(Of Persistency.Entities.CreateReportDocumentFromDatasourceObjectSpecification).DatasourceObject.Datasource.Name, aCreateReportDocumentRequest.Specification.CastAs(Of Persistency.Entities.CreateReportDocumentFromDatasourceObjectSpecification).DatasourceObject.GetDatasourceObjectTitle())
          End If
        ElseIf aRequestType = GetType(Persistency.Entities.CreateReportDocumentsRequest) Then
          Dim aCreateReportDocumentsRequest As Persistency.Entities.CreateReportDocumentsRequest = aRequestedTaskExecution.Request.CastAs(Of Persistency.Entities.CreateReportDocumentsRequest)()
          ' A multi-document request reuses the single-report phrase with its specification's
          ' report name.
          Return New LocalizableString("[@Core.Phrase.Execution.Name.ReportDocumentRequest.FromReport@]", aCreateReportDocumentsRequest.Specification.Report.Name)
        ElseIf aRequestType = GetType(Persistency.Entities.ExecuteTaskRequest) Then
          Return aRequestedTaskExecution.Request.CastAs(Of Persistency.Entities.ExecuteTaskRequest)().Task.Name
        End If
      ElseIf aExecutionType = GetType(Persistency.Entities.PastScheduledAlertTaskExecution) Then
        Return CType(pPastTaskExecution, Persistency.Entities.PastScheduledAlertTaskExecution).Alert.Name
      ElseIf aExecutionType = GetType(Persistency.Entities.PastScheduledSubscriptionTaskExecution) Then
        Return CType(pPastTaskExecution, Persistency.Entities.PastScheduledSubscriptionTaskExecution).Subscription.Name
      End If
      Throw New Exception(String.Concat("The execution name for a past task execution of type '", pPastTaskExecution.GetType().Name, "' could not be determined."))
    End Function

    ''' <summary>
    ''' Mirrors the past-execution overload for live duties, with the same exact-type matching and
    ''' the same phrase keys, so a running duty and its recorded execution get the same name. Duty
    ''' types not listed here reach the exception.
    ''' </summary>
    Friend Shared Function GetExecutionName(pDuty As QuabeTor.Server.Execution.ExecutionDuty) As LocalizableString
      Dim aExecutionType As Type = pDuty.GetType()
      If aExecutionType = GetType(Execution.ScheduledTaskExecutionDuty) Then
        Return CType(pDuty, Execution.ScheduledTaskExecutionDuty).Task.Name
      ElseIf aExecutionType = GetType(Execution.InitiatedTaskExecutionDuty) Then
        Return CType(pDuty, Execution.InitiatedTaskExecutionDuty).Task.Name
      ElseIf aExecutionType = GetType(Execution.RequestedTaskExecutionDuty) Then
        Dim aRequestedTaskExecution As Execution.RequestedTaskExecutionDuty = pDuty
        Dim aRequestType As Type = aRequestedTaskExecution.Request.GetType()
        If aRequestType = GetType(Persistency.Entities.CreateReportDocumentRequest) Then
          Dim aCreateReportDocumentRequest As Persistency.Entities.CreateReportDocumentRequest = aRequestedTaskExecution.Request.CastAs(Of Persistency.Entities.CreateReportDocumentRequest)()
          Dim aSpecificationType As Type = aCreateReportDocumentRequest.Specification.GetType()
          If aSpecificationType = GetType(Persistency.Entities.CreateReportDocumentFromReportSpecification) Then
            Return New LocalizableString("[@Core.Phrase.Execution.Name.ReportDocumentRequest.FromReport@]", aCreateReportDocumentRequest.Specification.CastAs(Of Persistency.Entities.CreateReportDocumentFromReportSpecification).Report.Name)
          ElseIf aSpecificationType = GetType(Persistency.Entities.CreateReportDocumentFromDatasourceObjectSpecification) Then
            Return New LocalizableString("[@Core.Phrase.Execution.Name.ReportDocumentRequest.FromDatasourceObject@]", aCreateReportDocumentRequest.Specification.CastAs(Of Persistency.Entities.CreateReportDocumentFromDatasourceObjectSpecification).DatasourceObject.Datasource.Name, aCreateReportDocumentRequest.Specification.CastAs(Of Persistency.Entities.CreateReportDocumentFromDatasourceObjectSpecification).DatasourceObject.GetDatasourceObjectTitle())
          End If
        ElseIf aRequestType = GetType(Persistency.Entities.CreateReportDocumentsRequest) Then
          Dim aCreateReportDocumentsRequest As Persistency.Entities.CreateReportDocumentsRequest = aRequestedTaskExecution.Request.CastAs(Of Persistency.Entities.CreateReportDocumentsRequest)()
          Return New LocalizableString("[@Core.Phrase.Execution.Name.ReportDocumentRequest.FromReport@]", aCreateReportDocumentsRequest.Specification.Report.Name)
        ElseIf aRequestType = GetType(Persistency.Entities.ExecuteTaskRequest) Then
          Return aRequestedTaskExecution.Request.CastAs(Of Persistency.Entities.ExecuteTaskRequest)().Task.Name
        End If
      ElseIf aExecutionType = GetType(Execution.ScheduledAlertExecutionDuty) Then
        Return CType(pDuty, Execution.ScheduledAlertExecutionDuty).Alert.Name
      ElseIf aExecutionType = GetType(Execution.ScheduledSubscriptionExecutionDuty) Then
        Return CType(pDuty, Execution.ScheduledSubscriptionExecutionDuty).Subscription.Name
      End If
      Throw New Exception(String.Concat("The execution name for a duty of type '", pDuty.GetType().Name, "' could not be determined."))
    End Function

    ''' <summary>
    ''' Maps each execution kind to a Core.Phrase.Execution.Type key. Scheduled and initiated tasks
    ''' and ExecuteTaskRequest share Task, both report document request types share
    ''' ReportDocumentRequest, and subscriptions use the singular name of the subscription's runtime
    ''' entity type. Unlisted request types drop out of the inner If and reach the exception.
    ''' </summary>
    Friend Shared Function GetExecutionType(pPastTaskExecution As Persistency.Entities.PastTaskExecution) As LocalizableString
      Dim aExecutionType As Type = pPastTaskExecution.GetType()
      If aExecutionType = GetType(Persistency.Entities.PastScheduledTaskExecution) OrElse aExecutionType = GetType(Persistency.Entities.PastInitiatedTaskExecution) Then
        Return New LocalizableString("[@Core.Phrase.Execution.Type.Task@]")
      ElseIf aExecutionType = GetType(Persistency.Entities.PastRequestedTaskExecution) Then
        Dim aRequestType As Type = CType(pPastTaskExecution, Persistency.Entities.PastRequestedTaskExecution).Request.GetType()
        If aRequestType = GetType(Persistency.Entities.CreateReportDocumentRequest) OrElse aRequestType = GetType(Persistency.Entities.CreateReportDocumentsRequest) Then
          Return New LocalizableString("[@Core.Phrase.Execution.Type.ReportDocumentRequest@]")
        ElseIf aRequestType = GetType(Persistency.Entities.ExecuteTaskRequest) Then
          Return New LocalizableString("[@Core.Phrase.Execution.Type.Task@]")
        End If
      ElseIf aExecutionType = GetType(Persistency.Entities.PastScheduledAlertTaskExecution) Then
        Dim aPastScheduledAlertTaskExecution As Persistency.Entities.PastScheduledAlertTaskExecution = CType(pPastTaskExecution, Persistency.Entities.PastScheduledAlertTaskExecution)
        Return New LocalizableString("[@Core.Phrase.Execution.Type.Alert@]")
      ElseIf aExecutionType = GetType(Persistency.Entities.PastScheduledSubscriptionTaskExecution) Then
        ' A subscription whose runtime type is named S gives
        ' "[@Core.Entity.S.Meta.Name.Singular@]".
        Return GetEntityTypeSingularName(CType(pPastTaskExecution, Persistency.Entities.PastScheduledSubscriptionTaskExecution).Subscription.GetType())
      End If
      Throw New Exception(String.Concat("The execution type for a past task execution of type '", pPastTaskExecution.GetType().Name, "' could not be determined."))
    End Function

    ''' <summary>
    ''' Same mapping for duties, plus a ReportPreview type for report preview duties.
    ''' </summary>
    Friend Shared Function GetExecutionType(pDuty As Execution.ExecutionDuty) As LocalizableString
      Dim aExecutionType As Type = pDuty.GetType()
      If aExecutionType = GetType(Execution.ScheduledTaskExecutionDuty) OrElse aExecutionType = GetType(Execution.InitiatedTaskExecutionDuty) Then
        Return New LocalizableString("[@Core.Phrase.Execution.Type.Task@]")
      ElseIf aExecutionType = GetType(Execution.RequestedTaskExecutionDuty) Then
        Dim aRequestType As Type = CType(pDuty, Execution.RequestedTaskExecutionDuty).Request.GetType()
        If aRequestType = GetType(Persistency.Entities.CreateReportDocumentRequest) OrElse aRequestType = GetType(Persistency.Entities.CreateReportDocumentsRequest) Then
          Return New LocalizableString("[@Core.Phrase.Execution.Type.ReportDocumentRequest@]")
        ElseIf aRequestType = GetType(Persistency.Entities.ExecuteTaskRequest) Then
          Return New LocalizableString("[@Core.Phrase.Execution.Type.Task@]")
        End If
      ElseIf aExecutionType = GetType(Execution.ReportPreviewTaskExecutionDuty) Then
        Return New LocalizableString("[@Core.Phrase.Execution.Type.ReportPreview@]")
      ElseIf aExecutionType = GetType(Execution.ScheduledAlertExecutionDuty) Then
        Return New LocalizableString("[@Core.Phrase.Execution.Type.Alert@]")
      ElseIf aExecutionType = GetType(Execution.ScheduledSubscriptionExecutionDuty) Then
        Return GetEntityTypeSingularName(CType(pDuty, Execution.ScheduledSubscriptionExecutionDuty).Subscription.GetType())
      End If
      Throw New Exception(String.Concat("The execution type for an execution duty of type '", pDuty.GetType().Name, "' could not be determined."))
    End Function

    ''' <summary>
    ''' Unlike the name and type lookups, this does not throw for an unlisted execution type:
    ''' anything other than an initiated or requested execution is reported as triggered by the
    ''' execution plan. Requested executions defer to the request's origin and user.
    ''' </summary>
    Friend Shared Function GetExecutionTrigger(pPastTaskExecution As Persistency.Entities.PastTaskExecution) As LocalizableString
      Dim aExecutionType As Type = pPastTaskExecution.GetType()
      If aExecutionType = GetType(Persistency.Entities.PastInitiatedTaskExecution) Then
        Return New LocalizableString("[@Core.Phrase.Execution.Trigger.TaskInitiation@]")
      ElseIf aExecutionType = GetType(Persistency.Entities.PastRequestedTaskExecution) Then
        Dim aPastRequestedTaskExecution As Persistency.Entities.PastRequestedTaskExecution = pPastTaskExecution
        Return GetExecutionOrigin(aPastRequestedTaskExecution.Request.Origin, aPastRequestedTaskExecution.Request.User)
      Else
        Return New LocalizableString("[@Core.Phrase.Execution.Trigger.ExecutionPlan@]")
      End If
    End Function

    ''' <summary>
    ''' The duty overload adds report previews, passing the previewing user's name as parameter 0.
    ''' </summary>
    Friend Shared Function GetExecutionTrigger(pDuty As Execution.ExecutionDuty) As LocalizableString
      Dim aExecutionType As Type = pDuty.GetType()
      If aExecutionType = GetType(Execution.InitiatedTaskExecutionDuty) Then
        Return New LocalizableString("[@Core.Phrase.Execution.Trigger.TaskInitiation@]")
      ElseIf aExecutionType = GetType(Execution.RequestedTaskExecutionDuty) Then
        Dim aRequestedTaskExecutionDuty As Execution.RequestedTaskExecutionDuty = pDuty
        Return GetExecutionOrigin(aRequestedTaskExecutionDuty.Request.Origin, aRequestedTaskExecutionDuty.Request.User)
      ElseIf aExecutionType = GetType(Execution.ReportPreviewTaskExecutionDuty) Then
        Dim aReportPreviewTaskExecutionDuty As Execution.ReportPreviewTaskExecutionDuty = pDuty
        Return New LocalizableString("[@Core.Phrase.Execution.Trigger.ReportPreview@]", aReportPreviewTaskExecutionDuty.User.Name)
      Else
        Return New LocalizableString("[@Core.Phrase.Execution.Trigger.ExecutionPlan@]")
      End If
    End Function

    ''' <summary>
    ''' Each known origin gets its own Trigger phrase with the user's name as parameter %0%. Any
    ''' other origin value throws an exception that names the origin.
    ''' </summary>
    Private Shared Function GetExecutionOrigin(pOrigin As Persistency.Entities.Request.RequestOrigin, pUser As Persistency.Entities.User) As LocalizableString
      Select Case pOrigin
        Case Persistency.Entities.Request.RequestOrigin.ApiService
          Return New LocalizableString("[@Core.Phrase.Execution.Trigger.ApiServiceRequest@]", pUser.Name)
        Case Persistency.Entities.Request.RequestOrigin.HubService
          Return New LocalizableString("[@Core.Phrase.Execution.Trigger.HubServiceRequest@]", pUser.Name)
        Case Persistency.Entities.Request.RequestOrigin.ManagementService
          Return New LocalizableString("[@Core.Phrase.Execution.Trigger.ManagementServiceRequest@]", pUser.Name)
        Case Else
          Throw New Exception(String.Concat("The request origin '", pOrigin.ToString(), "' is unknown."))
      End Select
    End Function

  End Class

End Namespace
