' Binds the generic style application settings to data table cell styles and their global
' counterparts, adding nothing else.
Imports QuabeTor.Server.Persistency.Entities

Namespace Persistency.Entities
 Friend Class DataTableCellStyleApplicationSettings
  Inherits StyleApplicationSettings(Of DataTableCellStyle, GlobalDataTableCellStyle)

#Region "Construction and disposal"
  Public Sub New()
  End Sub
#End Region

End Class
End Namespace
