Namespace Persistency.Querying
''' <summary>
''' Contains is the only member and is 0, so an unset operator reads as Contains.
''' </summary>
Friend Enum ChildEntityListQueryOperator As Byte

#Region "Values"

  ''' <summary>
  ''' Child entity list contains one or more entities.
  ''' </summary>
  ''' <remarks></remarks>
  Contains

#End Region

End Enum
End Namespace
