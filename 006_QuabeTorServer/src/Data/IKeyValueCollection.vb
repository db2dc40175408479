' Contract for a store keyed by Object: test a key, add, add or overwrite, remove returning a
' Boolean, or read with a fallback default.
Namespace Data
Friend Interface IKeyValueCollection
  Function ContainsKey(ByVal pKey As Object) As Boolean
  Sub Add(ByVal pKey As Object, ByVal pValue As Object)
  Sub AddOrReplace(ByVal pKey As Object, ByVal pValue As Object)
  Function Remove(ByVal pKey As Object) As Boolean
  Function GetValue(ByVal pKey As Object, Optional ByVal pDefaultValue As Object = Nothing) As Object
End Interface
End Namespace
