' Exposes the text output page without HTTP authentication, admitting every user and serving the
' page defined in the matching Ui namespace.
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.TextOutput

  <Service("Text Output Service", True, HttpAuthenticationMethod.None)>
  Friend Class TextOutputService
    Inherits UiService

    Private _AllowsCors As Boolean = False

    Friend Overrides ReadOnly Property AllowsCors As Boolean
      Get
        Return _AllowsCors
      End Get
    End Property

    ''' <summary>
    ''' No check is made, so every user passed in is authorized.
    ''' </summary>
    Friend Overrides Function PerformAuthorization(pUser As User) As Boolean

      Return True

    End Function

    Friend Overrides Function CreatePage() As Server.Ui.Page

      Return New Ui.ServicePage()

    End Function

  End Class

End Namespace
