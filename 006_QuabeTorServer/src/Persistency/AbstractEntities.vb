Imports System.Reflection
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.EntityModel

Namespace Persistency
''' <summary>
''' Represents an independent entity with its properties.
''' </summary>
Friend Class AbstractEntity
   ''' <summary>
   ''' Gets or sets the ID of the entity.
   ''' </summary>
   Friend Property Id As Guid = Guid.Empty

   ''' <summary>
   ''' Gets the type name of the entity.
   ''' </summary>
   Friend ReadOnly Property TypeName As String = String.Empty

   ''' <summary>
   ''' Gets the properties of the entity.
   ''' </summary>
   Friend ReadOnly Property Properties As New List(Of AbstractEntityProperty)

   ''' <summary>
   ''' Gets the child entity lists of the entity.
   ''' </summary>
   Friend ReadOnly Property ChildEntityLists As New List(Of ChildAbstractEntityList)

   ''' <summary>
   ''' Creates a new instance of <see cref="AbstractEntity"/>.
   ''' </summary>
   Friend Sub New(pId As Guid, pTypeName As String)
      Id = pId
      _TypeName = pTypeName
   End Sub

   ''' <summary>
   ''' Checks whether the entity has a property with the specified name.
   ''' </summary>
   Friend Function HasProperty(pName As String) As Boolean
      ' Linear scan by exact name. With duplicate names, this and the other lookups only see the
      ' first entry.
      For Each propertyItem In Properties
         If propertyItem.Name = pName Then
            Return True
         End If
      Next

      Return False
   End Function

   ''' <summary>
   ''' Returns the property with the specified name or <c>Nothing</c> if no such property is found.
   ''' </summary>
   Friend Function GetProperty(pName As String) As AbstractEntityProperty
      For Each propertyItem In Properties
         If propertyItem.Name = pName Then
            Return propertyItem
         End If
      Next

      Return Nothing
   End Function

   ''' <summary>
   ''' Returns the value of the property with the specified name.
   ''' </summary>
   Friend Function GetPropertyValue(pName As String) As Object
      ' Returns Nothing both for a missing property and for one stored as Nothing; use HasProperty
      ' to tell them apart.
      For Each propertyItem In Properties
         If propertyItem.Name = pName Then
            Return propertyItem.Value
         End If
      Next

      Return Nothing
   End Function

   ''' <summary>
   ''' Returns the value of the property with the specified name as a value of the specific type.
   ''' </summary>
   Friend Function GetPropertyValueAs(Of T)(pName As String) As T
      ' Convert.ChangeType throws on Nothing for value types and on values that cannot be
      ' converted; for reference types Nothing passes through.
      Return CType(Convert.ChangeType(GetPropertyValue(pName), GetType(T)), T)
   End Function

   ''' <summary>
   ''' Checks whether the entity has a child entity list with the specified name.
   ''' </summary>
   Friend Function HasChildEntityList(pName As String) As Boolean
      For Each childList In ChildEntityLists
         If childList.Name = pName Then
            Return True
         End If
      Next

      Return False
   End Function

   ''' <summary>
   ''' Returns the child entity list with the specified name or <c>Nothing</c> if no such list is found.
   ''' </summary>
   Friend Function GetChildEntityList(pName As String) As ChildAbstractEntityList
      For Each childList In ChildEntityLists
         If childList.Name = pName Then
            Return childList
         End If
      Next

      Return Nothing
   End Function

#Region "CONVERSION"
   ''' <summary>
   ''' Creates a new instance of <see cref="AbstractEntity"/> from the given <see cref="Entity"/>.
   ''' </summary>
   ''' <param name="pEntity">The <see cref="Entity"/> to convert into an <see cref="AbstractEntity"/>.</param>
   Friend Shared Function FromEntity(pEntity As Entity) As AbstractEntity
      Dim resultEntity As AbstractEntity = Nothing

      ' Top-level Nothing maps to Nothing, so a Nothing child entry becomes a Nothing entry in the
      ' child list.
      If pEntity Is Nothing Then
         Return Nothing
      End If

      ' Only the short runtime class name is kept; ToEntity rebuilds the object from this name
      ' alone.
      resultEntity = New AbstractEntity(pEntity.Id, pEntity.GetType().Name)

      'Create the properties
      For Each entityPropertyItem In pEntity.GetProperties()
         ' Checked first so that none of the GetType calls below run on Nothing.
         If entityPropertyItem.Value Is Nothing Then
            resultEntity.Properties.Add(New AbstractEntityProperty(entityPropertyItem.Name, Nothing))
         ElseIf EntityModel.IsEntityType(entityPropertyItem.Type) Then
            resultEntity.Properties.Add(New AbstractEntityProperty(entityPropertyItem.Name, FromEntity(entityPropertyItem.Value)))
         ElseIf entityPropertyItem.Value.GetType().IsArray AndAlso entityPropertyItem.Value.GetType().GetElementType().IsEnum() Then
            resultEntity.Properties.Add(New AbstractEntityProperty(entityPropertyItem.Name, DataSupporter.ConvertToArray(entityPropertyItem.Value, entityPropertyItem.Value.GetType().GetElementType().GetEnumUnderlyingType())))
         ElseIf entityPropertyItem.Value.GetType().IsEnum() Then
            ' A scalar enum is stored as its underlying value, e.g. an Integer-backed enum member
            ' becomes that Integer.
            resultEntity.Properties.Add(New AbstractEntityProperty(entityPropertyItem.Name, Convert.ChangeType(entityPropertyItem.Value, entityPropertyItem.Value.GetType().GetEnumUnderlyingType())))
         Else
            resultEntity.Properties.Add(New AbstractEntityProperty(entityPropertyItem.Name, entityPropertyItem.Value))
         End If
      Next

      'Create the child entity lists
      For Each childList In pEntity.GetChildEntityLists()
         resultEntity.ChildEntityLists.Add(New ChildAbstractEntityList(childList.Name))

         ' Last() is the list added just above.
         With resultEntity.ChildEntityLists.Last().Entities
            For Each childEntity In childList.Entities
               .Add(FromEntity(childEntity))
            Next
         End With
      Next

      Return resultEntity
   End Function

   ''' <summary>
   ''' Converts this <see cref="AbstractEntity"/> to an <see cref="Entity"/>.
   ''' </summary>
   Friend Function ToEntity() As Entity
      Dim resultEntity As Entity = Nothing

      ' The entity is created empty from TypeName, and PatchEntity then copies the stored values
      ' into it.
      resultEntity = CreateEntity(TypeName)
      PatchEntity(resultEntity)

      Return resultEntity
   End Function

   ''' <summary>
   ''' Sets the values of the given entity properties to the values of this instance.
   ''' </summary>
   ''' <param name="pEntity"></param>
   Friend Sub PatchEntity(pEntity As Entity)
      ' Only properties present here are set. Entity properties missing here keep their current
      ' values, and stored properties with no matching entity property are ignored.
      Dim propertyValue As Object = Nothing
      Dim childEntities As EntityList(Of Entity) = Nothing

      'Process the properties
      For Each entityPropertyItem In pEntity.GetProperties()
         If HasProperty(entityPropertyItem.Name) Then
            propertyValue = GetPropertyValue(entityPropertyItem.Name)

            If propertyValue Is Nothing Then
               pEntity.SetProperty(entityPropertyItem.Name, propertyValue)
            ElseIf entityPropertyItem.Type.IsEnum Then
               pEntity.SetProperty(entityPropertyItem.Name, [Enum].ToObject(entityPropertyItem.Type, propertyValue))
            ElseIf entityPropertyItem.Type.IsArray AndAlso entityPropertyItem.Type.GetElementType().IsEnum() Then
               ' The reverse of FromEntity: the integral array is converted to an array of the
               ' enum element type.
               pEntity.SetProperty(entityPropertyItem.Name, DataSupporter.ConvertToArray(propertyValue, entityPropertyItem.Type.GetElementType()))
            ElseIf TypeOf propertyValue Is AbstractEntity Then
               pEntity.SetProperty(entityPropertyItem.Name, DirectCast(propertyValue, AbstractEntity).ToEntity())
            Else
               pEntity.SetProperty(entityPropertyItem.Name, propertyValue)
            End If
         End If
      Next

      'Process the child entity lists
      For Each childEntityListField In pEntity.GetChildEntityLists
         ' Lists missing here keep their current contents. Reference types other than Root and
         ' Component are not restored.
         Select Case childEntityListField.Attribute.ReferenceType
            Case EntityReferenceType.Root
               If HasChildEntityList(childEntityListField.Name) Then
                  childEntities = New EntityList(Of Entity)()

                  ' Root entries are converted without a Nothing check, so they must not be
                  ' Nothing.
                  For Each entry In GetChildEntityList(childEntityListField.Name).Entities
                     childEntities.Add(entry.ToEntity())
                  Next

                  pEntity.SetChildEntityList(childEntityListField.Name, childEntities)
               End If
            Case EntityReferenceType.Component
               If HasChildEntityList(childEntityListField.Name) Then
                  childEntities = New EntityList(Of Entity)()

                  ' Component lists keep Nothing entries in their original positions.
                  For Each entry In GetChildEntityList(childEntityListField.Name).Entities
                     If entry Is Nothing Then
                        childEntities.Add(Nothing)
                     Else
                        childEntities.Add(entry.ToEntity())
                     End If
                  Next

                  pEntity.SetChildEntityList(childEntityListField.Name, childEntities)
               End If
         End Select
      Next
   End Sub
#End Region

#Region "RELATIONSHIPS"
   ''' <summary>
   ''' Gets an <see cref="AbstractEntity"/> in this <see cref="AbstractEntity"/> and its related <see cref="AbstractEntity"/>s or <c>Nothing</c> if no such <see cref="AbstractEntity"/> is found.
   ''' </summary>
   Friend Function GetAbstractEntity(pId As Guid) As AbstractEntity
      ' Searches self first, then related entities depth-first, and returns the first Id match.
      For Each relatedEntity In GetRelatedAbstractEntitiesAndSelf()
         If relatedEntity.Id = pId Then
            Return relatedEntity
         End If
      Next

      Return Nothing
   End Function

   ''' <summary>
   ''' Gets the related <see cref="AbstractEntity">abstract entities</see> recursively starting at the abstract entities referenced in this <see cref="AbstractEntity"/>.
   ''' </summary>
   Friend Function GetRelatedAbstractEntitiesAndSelf() As IEnumerable(Of AbstractEntity)
      ' Self comes first, followed by a depth-first walk. An entity reachable along two paths
      ' appears twice.
      Dim relatedEntities As New List(Of AbstractEntity)

      relatedEntities.Add(Me)

      CollectRelatedAbstractEntities(Me, relatedEntities)

      Return relatedEntities
   End Function

   Private Shared Sub CollectRelatedAbstractEntities(pAbstractEntity As AbstractEntity, pRelatedAbstractEntities As List(Of AbstractEntity))
      For Each entityPropertyItem In pAbstractEntity.Properties
         If entityPropertyItem.Value IsNot Nothing AndAlso TypeOf entityPropertyItem.Value Is AbstractEntity Then
            pRelatedAbstractEntities.Add(DirectCast(entityPropertyItem.Value, AbstractEntity))
            CollectRelatedAbstractEntities(DirectCast(entityPropertyItem.Value, AbstractEntity), pRelatedAbstractEntities)
         End If
      Next

      For Each childList In pAbstractEntity.ChildEntityLists
         For Each childEntity In childList.Entities
            If childEntity IsNot Nothing Then
               pRelatedAbstractEntities.Add(childEntity)
               CollectRelatedAbstractEntities(childEntity, pRelatedAbstractEntities)
            End If
         Next
      Next
   End Sub
#End Region

#Region "DUMP"
   ''' <summary>
   ''' Writes a debug view of the whole graph and replaces any existing file at pFilePath.
   ''' </summary>
   Friend Sub DumpToHtml(pFilePath As String)
      Dim html As New Text.StringBuilder

      html.AppendLine("<html><body>")
      DumpToHtmlTable(html)
      html.AppendLine("</body></html>")

      IO.File.WriteAllText(pFilePath, html.ToString())
   End Sub

   ''' <summary>
   ''' Nested entities are rendered as tables nested inside the value cell of their row.
   ''' </summary>
   Private Sub DumpToHtmlTable(pHtmlBuilder As System.Text.StringBuilder)
      With pHtmlBuilder
         .AppendLine("<table style='font-family:Segoe UI;width:100%;border-style:solid;border-color:white;border-width:2px;border-collapse:collapse;border-style:solid;'>")

         For Each entityPropertyItem In Properties
            .Append("<tr>")
            .Append("<td style='padding:5px;background-color:#F2F8FF;vertical-align:top;border-color:white;border-width:2px;border-collapse:collapse;border-style:solid;'>")
            .Append("<b>" & entityPropertyItem.Name & "</b>")
            .Append("</td>")
            .Append("<td style='padding:5px;background-color:#F2F8FF;border-color:white;border-width:2px;border-collapse:collapse;border-style:solid;'>")

            If entityPropertyItem.Value Is Nothing Then
               .Append("<i>Nothing</i>")
            ElseIf TypeOf entityPropertyItem.Value Is AbstractEntity Then
               DirectCast(entityPropertyItem.Value, AbstractEntity).DumpToHtmlTable(pHtmlBuilder)
            Else
               .Append(entityPropertyItem.Value.ToString() & "<br>" & "<i>" & entityPropertyItem.Value.GetType().Name & "</i>")
            End If

            .Append("</td>")
            .Append("</tr>")
         Next

         For Each childList In ChildEntityLists
            .Append("<tr>")
            .Append("<td style='padding:5px;background-color:#EAFFDD;vertical-align:top;border-color:white;border-width:2px;border-collapse:collapse;border-style:solid;'>")
            .Append("<b>" & childList.Name & "</b>")
            .Append("</td>")
            .Append("<td style='padding:5px;background-color:#EAFFDD;border-color:white;border-width:2px;border-collapse:collapse;border-style:solid;'>")

            For Each childEntity In childList.Entities
               If childEntity Is Nothing Then
                  .Append("<table style='font-family:Segoe UI;width:100%;border-style:solid;border-color:white;border-width:2px;border-collapse:collapse;border-style:solid;'>")
                  .Append("<tr>")
                  .Append("<td style='padding:5px;background-color:#E0E1FF;border-color:white;border-width:2px;border-collapse:collapse;border-style:solid;'>")
                  .Append("<i>Nothing</i>")
                  .Append("</td>")
                  .Append("</tr>")
                  .Append("</table>")
               Else
                  childEntity.DumpToHtmlTable(pHtmlBuilder)
               End If
            Next

            .Append("</td>")
            .Append("</tr>")
         Next

         .AppendLine("</table>")
      End With
   End Sub
#End Region
End Class

''' <summary>
''' Represents a property of a <see cref="AbstractEntity"/> instance.
''' </summary>
Friend Class AbstractEntityProperty
   Friend Property Name As String = String.Empty

   ''' <summary>
   ''' Holds Nothing, a plain value, an integral array for enum arrays, or a nested AbstractEntity,
   ''' as produced by FromEntity.
   ''' </summary>
   Friend Property Value As Object = Nothing

   ''' <summary>
   ''' Creates a new instance of <see cref="AbstractEntityProperty"/>.
   ''' </summary>
   Friend Sub New()
      Me.New(String.Empty, Nothing)
   End Sub

   ''' <summary>
   ''' Creates a new instance of <see cref="AbstractEntityProperty"/>.
   ''' </summary>
   Friend Sub New(pName As String, pValue As Object)
      Name = pName
      Value = pValue
   End Sub
End Class

''' <summary>
''' Represents a child entity list, which is a list that shows the child entities of a <see cref="AbstractEntity"/> instance.
''' </summary>
Friend Class ChildAbstractEntityList
   ''' <summary>
   ''' Must match the child entity list name on the entity type, or PatchEntity skips the list.
   ''' </summary>
   Friend Property Name As String = String.Empty

   ''' <summary>
   ''' Gets the entries of the child entity list.
   ''' </summary>
   Friend ReadOnly Property Entities As New List(Of AbstractEntity)

   ''' <summary>
   ''' Creates a new instance of <see cref="ChildAbstractEntityList"/>.
   ''' </summary>
   Friend Sub New(pName As String)
      Name = pName
   End Sub
End Class

''' <summary>
''' Represents an <see cref="AbstractEntity"/> list.
''' </summary>
Friend Class AbstractEntityList
   Inherits ObservableList(Of AbstractEntity)

   ''' <summary>
   ''' Checks whether the list contains an <see cref="AbstractEntity"/> with the given entity id.
   ''' </summary>
   Friend Function ContainsId(pAbstractEntity As AbstractEntity) As Boolean
      ' Compares by Id only; pAbstractEntity must not be Nothing.
      Return ContainsId(pAbstractEntity.Id)
   End Function

   ''' <summary>
   ''' Checks whether the list contains an <see cref="AbstractEntity"/> with the given id.
   ''' </summary>
   Friend Function ContainsId(pId As Guid) As Boolean
      For Each entry In Me
         If entry.Id = pId Then
            Return True
         End If
      Next

      Return False
   End Function
End Class
End Namespace
