Namespace Persistency

  ''' <summary>
  ''' Enumeration of all entity property features.
  ''' </summary>
  Public Enum EntityPropertyFeature As Byte

    ''' <summary>
    ''' Declares an entity property to be indexed.
    ''' </summary>
    ''' <remarks>
    ''' Indexed entity properties can be queried via an exact match.
    ''' </remarks>
    Indexed = 1

    ''' <summary>
    ''' Declarates an entity property to be allowed for initial value setup during insert only.
    ''' </summary>
    ''' <remarks>
    ''' Entity properties marked as insertion-only cannot be changed, after the entity was constructed.
    ''' </remarks>
    InsertedOnly = 2

    ''' <summary>
    ''' Declarates an entity property to hold a String, ready to be encrypted or decrypted.
    ''' </summary>
    EncryptedString = 3

    ''' <summary>
    ''' Declares an entity property to be automatically deleted together with the primary entity.
    ''' </summary>
    ''' <remarks>
    ''' Entity properties marked as deleted automatically can only be used with root entities.
    ''' </remarks>
    CascadedDeletion = 4

    ''' <summary>
    ''' Declares an entity property to be invisible in reference paths towards users.
    ''' </summary>
    UserInvisibleInReferencePath = 5

  End Enum

End Namespace
