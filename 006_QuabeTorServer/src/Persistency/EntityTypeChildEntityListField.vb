' Holds reflection data for one child entity list field of an entity type: the declaring type, the
' list name, the field, the element type and the attribute.
Imports System.Reflection

Namespace Persistency
Friend Class EntityTypeChildEntityListField
   Friend ReadOnly Property Type As Type = Nothing
   Friend ReadOnly Property Name As String = String.Empty
   Friend ReadOnly Property Field As [FieldInfo] = Nothing
   Friend ReadOnly Property ChildType As Type = Nothing
   Friend ReadOnly Property Attribute As ChildEntityListAttribute = Nothing

   ''' <summary>
   ''' ReferenceType and HasFeature both read the attribute, so an instance built without one throws
   ''' on either call.
   ''' </summary>
   Friend ReadOnly Property ReferenceType As EntityReferenceType
      Get
         Return Me.Attribute.ReferenceType
      End Get
   End Property

   Friend Sub New(pType As Type, pName As String, pField As [FieldInfo], pChildType As Type, pAttribute As ChildEntityListAttribute)
      _Type = pType
      _Name = pName
      _Field = pField
      _ChildType = pChildType
      _Attribute = pAttribute
   End Sub

   Friend Function HasFeature(pFeature As ChildEntityListFeature) As Boolean
      Return Me.Attribute.HasFeature(pFeature)
   End Function
End Class
End Namespace
