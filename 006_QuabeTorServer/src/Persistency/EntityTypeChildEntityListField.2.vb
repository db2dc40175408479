' Holds one child entity list field that EntityModel.Initialize finds by reflection: the declaring
' type, the name, the FieldInfo, the element type and the attribute. The constructor sets every
' value, and nothing writes them afterwards. ReferenceType and HasFeature answer from the
' attribute, and EntityModel.Validate uses them to reject CascadedRemoval on lists that do not
' reference master entities.
Imports System.Reflection

Namespace Persistency

  Friend Class EntityTypeChildEntityListField

    Private _Type As Type = Nothing
    Private _Name As String = String.Empty
    Private _Field As FieldInfo = Nothing
    Private _ElementType As Type = Nothing
    Private _Attribute As ChildEntityListAttribute = Nothing

    Friend ReadOnly Property Type As Type
      Get
        Return _Type
      End Get
    End Property

    Friend ReadOnly Property Name As String
      Get
        Return _Name
      End Get
    End Property

    Friend ReadOnly Property Field As FieldInfo
      Get
        Return _Field
      End Get
    End Property

    Friend ReadOnly Property ElementType As Type
      Get
        Return _ElementType
      End Get
    End Property

    Friend ReadOnly Property Attribute As ChildEntityListAttribute
      Get
        Return _Attribute
      End Get
    End Property

    Friend ReadOnly Property ReferenceType As EntityReferenceType
      Get
        Return Attribute.ReferenceType
      End Get
    End Property

    ''' <summary>
    ''' EntityModel passes the field name without its first two characters, and the first generic
    ''' argument of the field type as pElementType, so a field whose type argument is Order gives
    ''' ElementType Order.
    ''' </summary>
    Friend Sub New(pType As Type, pName As String, pField As FieldInfo, pElementType As Type, pAttribute As ChildEntityListAttribute)
      _Type = pType
      _Name = pName
      _Field = pField
      _ElementType = pElementType
      _Attribute = pAttribute
    End Sub

    Friend Function HasFeature(pFeature As ChildEntityListFeature) As Boolean
      Return Attribute.HasFeature(pFeature)
    End Function

  End Class

End Namespace
