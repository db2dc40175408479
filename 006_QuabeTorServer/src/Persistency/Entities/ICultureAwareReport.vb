Namespace Persistency.Entities

  ''' <summary>
  ''' A report whose title, tags and document are made in the culture that CultureName gives.
  ''' </summary>
  Friend Interface ICultureAwareReport
    Property CultureName As Expression
  End Interface

End Namespace
