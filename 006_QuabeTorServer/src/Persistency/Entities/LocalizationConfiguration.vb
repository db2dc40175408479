' A single persisted entity holding the default culture, which starts as the current culture at
' construction.
Imports System.Globalization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities

  Friend Class LocalizationConfiguration
    Inherits SingletonEntity

    <EntityProperty> Friend Property DefaultCulture As CultureInfo

    Public Sub New()
      DefaultCulture = CultureInfo.CurrentCulture
    End Sub

    ''' <summary>
    ''' Returns the first stored entity, or Nothing if the repository holds none.
    ''' </summary>
    Friend Shared Function Read() As LocalizationConfiguration
      Return RuntimeContext.Repository.QueryEntities(Of LocalizationConfiguration)().FirstOrDefault
    End Function

  End Class

End Namespace
