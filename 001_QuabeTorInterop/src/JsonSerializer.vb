' Converts interop structures and structure collections to and from JSON text through Newtonsoft
' JObject trees. Every structure object carries a $interoptype field with its class's short name,
' which InteropContext uses on the way back to pick the class. Collections are wrapped as objects
' with a $interoptype of InteropStructureCollection, a $iteminteroptype and an Items array.
' Writing and reading walk the same GetProperties and GetCollectionPropertyInfos lists, so a
' property must carry the attribute to survive a round trip.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Friend Class JsonSerializer
    ''' <summary>
    ''' One shared serializer is used for scalar values in both directions, so dates are written and
    ''' read under the same time-zone setting.
    ''' </summary>
    Private Shared ReadOnly Property Serializer As Newtonsoft.Json.JsonSerializer = _
        Newtonsoft.Json.JsonSerializer.Create(New JsonSerializerSettings With {.DateTimeZoneHandling = DateTimeZoneHandling.Unspecified})

    Friend Shared Function SerializeToJson(ByVal pObject As IInteropObject) As String
        Dim _JsonObject As JObject = Nothing

        If TypeOf pObject Is InteropStructure Then
            _JsonObject = ConvertToJsonObject(DirectCast(pObject, InteropStructure))
        End If
        If TypeOf pObject Is IInteropStructureCollection Then
            _JsonObject = ConvertToJsonObject(DirectCast(pObject, IInteropStructureCollection))
        End If

        Return _JsonObject.ToString
    End Function

    Private Shared Function ConvertToJsonObject(ByVal pObject As InteropStructure) As JObject
        Dim _Result As New JObject

        ' Plain values are written in GetProperties order, with a null reference written as JSON
        ' null, then each collection. For LibraryReportDocumentStructure, Users comes out as
        ' {"$interoptype":"InteropStructureCollection","$iteminteroptype":"UserStructure","Items":[...]}.
        _Result.Add("$interoptype", pObject.GetType.Name)
        For Each _Property In pObject.GetProperties
            If _Property.IsReference Then
                If _Property.Value Is Nothing Then
                    _Result.Add(_Property.Name, Nothing)
                Else
                    _Result.Add(_Property.Name, ConvertToJsonObject(DirectCast(_Property.Value, InteropStructure)))
                End If
            Else
                _Result.Add(_Property.Name, If(_Property.Value Is Nothing, Nothing, JToken.FromObject(_Property.Value, Serializer)))
            End If
        Next
        For Each _CollectionProperty In pObject.GetCollectionPropertyInfos
            _Result.Add(_CollectionProperty.Name, ConvertToJsonObject(DirectCast(_CollectionProperty.GetValue(pObject), IInteropStructureCollection)))
        Next

        Return _Result
    End Function
    Private Shared Function ConvertToJsonObject(ByVal pObject As IInteropStructureCollection) As JObject
        Dim _Result As JObject

        _Result = New JObject
        _Result.Add("$interoptype", "InteropStructureCollection")
        ' The item type name comes from the single generic argument, while each item inside Items
        ' still carries its own $interoptype.
        _Result.Add("$iteminteroptype", pObject.GetType.GetGenericArguments.First.Name)
        _Result.Add("Items", ConvertToJsonArray(pObject))

        Return _Result
    End Function

    Private Shared Function ConvertToJsonArray(ByVal pObjects As IEnumerable(Of InteropStructure)) As JArray
        Dim _Result As New JArray
        For Each _Object In pObjects
            If _Object Is Nothing Then
                _Result.Add(Nothing)
            Else
                _Result.Add(ConvertToJsonObject(_Object))
            End If
        Next
        Return _Result
    End Function

    Friend Shared Function DeserializeFromJson(ByVal pJsonCode As String) As IInteropObject
        ' The text must hold a JSON object at its root, since the parsed token is passed on as a
        ' JObject.
        Return ConvertToInteropObject(JsonConvert.DeserializeObject(pJsonCode))
    End Function

    Private Shared Function ConvertToInteropObject(ByVal pObject As JObject) As IInteropObject
        Dim _InteropType As String = String.Empty

        'get interop type
        _InteropType = pObject.Value(Of String)("$interoptype")
        If _InteropType Is Nothing OrElse _InteropType = String.Empty Then Throw New Exception("The '$interoptype' property is missing in the JSON object.")

        'check collection
        If _InteropType.ToLower = "interopstructurecollection" Then
            Return ConvertToInteropStructureCollection(pObject)
        Else
            Return ConvertToInteropStructure(pObject)
        End If
    End Function

    Private Shared Function ConvertToInteropStructure(ByVal pObject As JObject) As InteropStructure
        Dim _Result As InteropStructure = Nothing
        Dim _PropertyCollection As IInteropStructureCollection

        'create an output instance
        _Result = InteropContext.CreateInteropStructureTypeInstance(pObject.Value(Of String)("$interoptype"))

        'copy values for each property (primitive, references, and collections)
        For Each _Property In _Result.GetProperties
            ' A reference property is assigned only when its token exists and is not JSON null;
            ' otherwise the constructor's value stays.
            If _Property.IsReference Then
                If pObject.GetValue(_Property.Name) IsNot Nothing AndAlso pObject.GetValue(_Property.Name).Type <> JTokenType.Null Then
                    _Property.Value = ConvertToInteropStructure(DirectCast(pObject.GetValue(_Property.Name), JObject))
                End If
            Else
                ' Unlike references, an explicit null is applied: for LanguageStructure, "Code":
                ' null sets Code to Nothing, while a missing Code key keeps the constructor's
                ' String.Empty.
                If pObject.GetValue(_Property.Name) IsNot Nothing Then _Property.Value = pObject.GetValue(_Property.Name).ToObject(_Property.PropertyInfo.PropertyType, Serializer)
            End If
        Next
        For Each _PropertyInfo In _Result.GetCollectionPropertyInfos

            'clear
            _PropertyCollection = _PropertyInfo.GetValue(_Result)
            ' The constructor-made collection is kept and refilled, since collection properties
            ' may have no setter; a missing key leaves it empty.
            _PropertyCollection.Clear()

            'add each item
            If pObject.GetValue(_PropertyInfo.Name) IsNot Nothing Then
                For Each _Item In ConvertToInteropStructureCollection(DirectCast(pObject.GetValue(_PropertyInfo.Name), JObject))
                    _PropertyCollection.Add(_Item)
                Next
            End If

            'release
            _PropertyCollection = Nothing
        Next

        Return _Result
    End Function
    Private Shared Function ConvertToInteropStructureCollection(ByVal pObject As JObject) As IInteropStructureCollection
        Dim _ItemInteropType As Type = Nothing
        Dim _Result As IInteropStructureCollection = Nothing

        _ItemInteropType = InteropContext.GetInteropStructureType(pObject.GetValue("$iteminteroptype").ToString)
        _Result = Activator.CreateInstance(GetType(InteropStructureCollection(Of )).MakeGenericType({_ItemInteropType}))

        ' Each item is decoded through its own $interoptype, so items may be subclasses of the
        ' item type. Null tokens become Nothing entries, which keeps item positions intact.
        For Each _ItemValue In pObject.GetValue("Items")
            If _ItemValue.Type = JTokenType.Null Then
                _Result.Add(Nothing)
            Else
                _Result.Add(ConvertToInteropObject(DirectCast(_ItemValue, JObject)))
            End If
        Next

        Return _Result
    End Function
End Class
