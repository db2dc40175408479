Namespace Persistency

  ''' <summary>
  ''' Enumeration of all child entity list query operators.
  ''' </summary>
  Friend Enum ChildEntityListQueryOperator As Byte
    ''' <summary>
    ''' Contains is the only operator, matching the Contains expressions that indexed child lists
    ''' allow.
    ''' </summary>
    Contains = 0
  End Enum

End Namespace
