' Defines a persisted documentation tree. A root Documentation entity, found by an indexed
' language, owns a child list of entries. Each entry is a component that owns its own entries, so
' folders and topics nest to any depth. The fields carry the persistence attributes, and the
' properties only wrap those fields.
Namespace Persistency.Entities
Friend Class Documentation
   Inherits RootEntity

   <EntityProperty(EntityPropertyFeature.Indexed)>
   Protected m_Language As Language = Nothing

   <ChildEntityList>
   Private ReadOnly m_Entries As New EntityList(Of DocumentationEntry)

   Friend Property Language As Language
      Get
         Return m_Language
      End Get
      Set(pValue As Language)
         m_Language = pValue
      End Set
   End Property

   Friend ReadOnly Property Entries As EntityList(Of DocumentationEntry)
      Get
         Return m_Entries
      End Get
   End Property
End Class

Friend MustInherit Class DocumentationEntry
   Inherits ComponentEntity

   <EntityProperty()>
   Protected m_Name As String = String.Empty

   <ChildEntityList()>
   Protected ReadOnly m_Entries As New EntityList(Of DocumentationEntry)

   Friend Property Name As String
      Get
         Return m_Name
      End Get
      Set(pValue As String)
         m_Name = pValue
      End Set
   End Property

   Friend ReadOnly Property Entries As EntityList(Of DocumentationEntry)
      Get
         Return m_Entries
      End Get
   End Property
End Class

Friend Class DocumentationFolder
   Inherits DocumentationEntry
End Class

''' <summary>
''' Topics add a key and HTML content, while folders add nothing beyond the shared name and entries.
''' </summary>
Friend Class DocumentationTopic
   Inherits DocumentationEntry

   <EntityProperty()>
   Protected m_Key As String = String.Empty

   <EntityProperty()>
   Protected m_HtmlContent As String = String.Empty

   Friend Property Key As String
      Get
         Return m_Key
      End Get
      Set(pValue As String)
         m_Key = pValue
      End Set
   End Property

   Friend Property HtmlContent As String
      Get
         Return m_HtmlContent
      End Get
      Set(pValue As String)
         m_HtmlContent = pValue
      End Set
   End Property
End Class
End Namespace
