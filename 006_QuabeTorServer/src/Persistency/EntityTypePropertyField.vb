' Holds one entity property field that EntityModel.Initialize finds by reflection: the declaring
' type, the name, the FieldInfo, the declared field type and the EntityPropertyAttribute. The
' constructor sets every value, and nothing writes them afterwards. IsReference, ReferenceType and
' HasFeature read from the attribute, so EntityModel.Validate can check reference and feature
' rules on this object alone.
Imports System.Reflection

Namespace Persistency

  Friend Class EntityTypePropertyField

    Private _Type As Type = Nothing
    Private _Name As String = String.Empty
    Private _Field As FieldInfo = Nothing
    Private _PropertyType As Type = Nothing
    Private _Attribute As EntityPropertyAttribute = Nothing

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

    Friend ReadOnly Property PropertyType As Type
      Get
        Return _PropertyType
      End Get
    End Property

    Friend ReadOnly Property Attribute As EntityPropertyAttribute
      Get
        Return _Attribute
      End Get
    End Property

    ''' <summary>
    ''' EntityModel.Validate throws unless this matches whether PropertyType derives from Entity, so
    ''' a reference always has an entity type and an entity type is always a reference.
    ''' </summary>
    Friend ReadOnly Property IsReference As Boolean
      Get
        Return Attribute.IsReference
      End Get
    End Property

    Friend ReadOnly Property ReferenceType As EntityReferenceType
      Get
        Return Attribute.ReferenceType
      End Get
    End Property

    ''' <summary>
    ''' EntityModel passes the field name with its first two characters removed, so a field named
    ''' m_Title is stored and looked up as Title.
    ''' </summary>
    Friend Sub New(pType As Type, pName As String, pField As FieldInfo, pPropertyType As Type, pAttribute As EntityPropertyAttribute)
      _Type = pType
      _Name = pName
      _Field = pField
      _PropertyType = pPropertyType
      _Attribute = pAttribute
    End Sub

    Friend Function HasFeature(pFeature As EntityPropertyFeature) As Boolean
      Return Attribute.HasFeature(pFeature)
    End Function

  End Class

End Namespace
