Namespace Persistency.Querying
''' <summary>
''' Equals is 0 and the default. Comparisons take 2 to 5 (GreaterThan, GreaterThanOrEquals,
''' LessThan, LessThanOrEquals). MatchRegularExpressionPattern is 6 and MemberOf 7.
''' </summary>
Friend Enum EntityPropertyQueryOperator As Byte

#Region "Values"

  ''' <summary>
  ''' Entity property equals the value.
  ''' </summary>
  ''' <remarks></remarks>
  Equals

  ''' <summary>
  ''' Entity property equals the value without case sensitivity (only text).
  ''' </summary>
  ''' <remarks></remarks>
  EqualsCaseInsensitive

  ''' <summary>
  ''' Entity property is greather than the value.
  ''' </summary>
  ''' <remarks></remarks>
  GreaterThan

  ''' <summary>
  ''' Entity property is greather than or equals the value.
  ''' </summary>
  ''' <remarks></remarks>
  GreaterThanOrEquals

  ''' <summary>
  ''' Entity property is less than the value.
  ''' </summary>
  ''' <remarks></remarks>
  LessThan

  ''' <summary>
  ''' Entity property is less than or equals the value.
  ''' </summary>
  ''' <remarks></remarks>
  LessThanOrEquals

  ''' <summary>
  ''' Entity property (text value) validates the given text expression (in Lucene query syntax form) based
  ''' on a regular expression pattern.
  ''' </summary>
  ''' <remarks></remarks>
  MatchRegularExpressionPattern

  ''' <summary>
  ''' Entity property matches a value that is a member of a set of values.
  ''' </summary>
  ''' <remarks></remarks>
  MemberOf

#End Region

End Enum
End Namespace
