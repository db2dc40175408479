' Component entity that stores one alert value as text with the UTC time it last triggered. The
' time defaults to Date.MaxValue until it is assigned.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class TriggeredAlertValue
    Inherits ComponentEntity

#Region "Properties"

#Region "Persisted"

#Region "Value"
    <EntityProperty()>
    Friend Property Value As String = String.Empty
#End Region

#Region "LastTriggerDateTimeUtc"
    <EntityProperty()>
    Friend Property LastTriggerDateTimeUtc As Date = Date.MaxValue
#End Region

#End Region

#Region "Not Persisted"

#End Region

#End Region

  End Class
End Namespace
