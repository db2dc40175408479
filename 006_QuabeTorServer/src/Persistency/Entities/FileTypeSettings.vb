' Base for settings that each subclass applies to a report document.
Namespace Persistency.Entities
  Friend MustInherit Class FileTypeSettings
    Inherits ComponentEntity

    Friend MustOverride Sub Apply(pReportDocument As ReportDocument)

  End Class
End Namespace
