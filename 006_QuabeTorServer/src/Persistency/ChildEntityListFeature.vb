Namespace Persistency

  ''' <summary>
  ''' Enumeration of all child entity list features.
  ''' </summary>
  Public Enum ChildEntityListFeature As Byte

    ''' <summary>
    ''' Declares a child entity list to be indexed.
    ''' </summary>
    ''' <remarks>
    ''' Indexed child entity lists can be queried via "Contains" expressions.
    ''' </remarks>
    Indexed = 0

    ''' <summary>
    ''' Declares a child entity list to be deleted automatically if its master is deleted.
    ''' </summary>
    ''' <remarks>
    ''' Child entity lists can only be marked to be deleted automatically, if the child entities
    ''' reference entities by master references which are exclusively allowed to reference root entities.
    ''' </remarks>
    CascadedRemoval = 1

  End Enum

End Namespace
