' Returns every value of the enum T as a typed array. A non-enum T throws.
Namespace Data

  Friend Class EnumSupporter

    Friend Shared Function GetAllValues(Of T)() As T()
      Return System.Enum.GetValues(GetType(T)).Cast(Of T)().ToArray
    End Function

  End Class

End Namespace
