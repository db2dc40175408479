Namespace Persistency

  ''' <summary>
  ''' Enumeration of all entity property query operators.
  ''' </summary>
  Friend Enum EntityPropertyQueryOperator As Byte
    ''' <summary>
    ''' Values are explicit Byte numbers, and Equals, value 0, is the default of an unset field.
    ''' </summary>
    Equals = 0
    EqualsCaseInsensitive = 1
    GreaterThan = 2
    GreaterThanOrEquals = 3
    LessThan = 4
    LessThanOrEquals = 5
    MatchRegularExpressionPattern = 6
    MemberOf = 7
  End Enum

End Namespace
