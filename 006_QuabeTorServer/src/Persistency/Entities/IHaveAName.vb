Namespace Persistency.Entities

  ''' <summary>
  ''' An entity that shows a name to the user.
  ''' </summary>
  Friend Interface IHaveAName
    ReadOnly Property Name As String
  End Interface

End Namespace
