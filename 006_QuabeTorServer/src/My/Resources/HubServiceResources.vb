Option Strict On
Option Explicit On

Namespace My.Resources

  ''' <summary>Strongly typed access to the entries of HubServiceResources.resx.</summary>
  Friend Class HubServiceResources

    Private Shared resourceMan As Global.System.Resources.ResourceManager
    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
      Get
        If Object.ReferenceEquals(resourceMan, Nothing) Then
          resourceMan = New Global.System.Resources.ResourceManager("QuabeTor.Server.HubServiceResources", GetType(HubServiceResources).Assembly)
        End If
        Return resourceMan
      End Get
    End Property

    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
      Get
        Return resourceCulture
      End Get
      Set(value As Global.System.Globalization.CultureInfo)
        resourceCulture = value
      End Set
    End Property

    Friend Shared ReadOnly Property Ui_ReportTile_css() As String
      Get
        Return ResourceManager.GetString("Ui_ReportTile_css", resourceCulture)
      End Get
    End Property

    Friend Shared ReadOnly Property Ui_TaskTile_css() As String
      Get
        Return ResourceManager.GetString("Ui_TaskTile_css", resourceCulture)
      End Get
    End Property

  End Class

End Namespace
