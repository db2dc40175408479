' Stores an app id together with three URL templates. Every "%%AppId%%" placeholder in the
' templates is replaced once, in the constructor, by the encoded id, so callers read finished URLs
' and never substitute anything themselves.
Namespace Connectors.QlikSense.Model
  Friend Class QsAppSettings

#Region "Instance Variables"

    Private _AppId As String = String.Empty
    Private _VisitorUrlTemplate As String = String.Empty
    Private _SheetUrlTemplate As String = String.Empty
    Private _VisualizationUrlTemplate As String = String.Empty

#End Region

#Region "Instance Properties"

    Friend ReadOnly Property AppId As String
      Get
        Return _AppId
      End Get
    End Property

    Friend ReadOnly Property VisitorUrlTemplate As String
      Get
        Return _VisitorUrlTemplate
      End Get
    End Property

    Friend ReadOnly Property SheetUrlTemplate As String
      Get
        Return _SheetUrlTemplate
      End Get
    End Property

    Friend ReadOnly Property VisualizationUrlTemplate As String
      Get
        Return _VisualizationUrlTemplate
      End Get
    End Property

#End Region

#Region "Constructors"

    Friend Sub New(pAppId As String, pVisitorUrlTemplate As String, pSheetUrlTemplate As String, pVisualizationUrlTemplate As String)

      _AppId = pAppId
      ' UrlEncode turns spaces into "+", and the second Replace rewrites each one as "%20", so the
      ' id "my app" becomes "my%20app". _AppId must be assigned first because Me.AppId is read
      ' here, and each template must not be Nothing because Replace is called on it.
      _VisitorUrlTemplate = pVisitorUrlTemplate.Replace("%%AppId%%", System.Web.HttpUtility.UrlEncode(Me.AppId).Replace("+", "%20"))
      _SheetUrlTemplate = pSheetUrlTemplate.Replace("%%AppId%%", System.Web.HttpUtility.UrlEncode(Me.AppId).Replace("+", "%20"))
      _VisualizationUrlTemplate = pVisualizationUrlTemplate.Replace("%%AppId%%", System.Web.HttpUtility.UrlEncode(Me.AppId).Replace("+", "%20"))

    End Sub

#End Region

  End Class
End Namespace
