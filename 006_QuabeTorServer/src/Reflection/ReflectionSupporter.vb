' Collects a type's inheritance chain and that chain's properties, ordered from the base type down
' to the given type; GetPropertyInfos depends on GetTypeHierarchy's base-first order.
Imports System.Reflection

Namespace Reflection

  Friend Class ReflectionSupporter

    Friend Shared Function GetTypeHierarchy(pType As Type) As IEnumerable(Of Type)

      GetTypeHierarchy = ReflectionSupporter.GetTypeHierarchy(pType, GetType(Object))

    End Function

    Friend Shared Function GetTypeHierarchy(pType As Type, pBaseType As Type) As IEnumerable(Of Type)

      Dim lCurrentType As Type
      Dim lTypes As New List(Of Type)

      lCurrentType = pType

      ' Inserting at the front yields base-first order, e.g. String gives Object, String;
      ' pBaseType must be pType or one of its ancestors.
      Do
        lTypes.Insert(0, lCurrentType)
        If lCurrentType Is pBaseType Then Exit Do
        lCurrentType = lCurrentType.BaseType
      Loop

      Return lTypes

    End Function

    Friend Shared Function GetPropertyInfos(pType As Type, pBindingFlags As BindingFlags) As IEnumerable(Of PropertyInfo)

      Dim lInfo As PropertyInfo
      Dim lPropertyInfos As New List(Of PropertyInfo)
      Dim lType As Type

      For Each lType In GetTypeHierarchy(pType)
        For Each lInfo In lType.GetProperties(pBindingFlags)
          ' The DeclaringType filter stops inherited properties from being added again at each
          ' derived level.
          If lInfo.DeclaringType Is lType Then
            lPropertyInfos.Add(lInfo)
          End If
        Next
      Next

      Return lPropertyInfos

    End Function

  End Class

End Namespace
