' Keeps a process-wide map from simple type name to each concrete QsVisualization type in the
' executing assembly. Initialize fills the map and TryGetType reads it.
Namespace Connectors.QlikSense.Model
  Friend Class QsModel

#Region "Properties"
    Private Shared _TypesByName As New Dictionary(Of String, Type)
    Private Shared ReadOnly Property TypesByName As Dictionary(Of String, Type)
      Get
        Return _TypesByName
      End Get
    End Property
#End Region

#Region "Methods"
    Friend Shared Sub Initialize()
      For Each lType As Type In System.Reflection.Assembly.GetExecutingAssembly().GetTypes()
        If Not lType.IsAbstract Then
          If lType Is GetType(QsVisualization) OrElse lType.IsSubclassOf(GetType(QsVisualization)) Then
            ' Add throws on a repeated name, so Initialize may run only once, and no two
            ' visualization types may share a simple name.
            TypesByName.Add(lType.Name, lType)
          End If
        End If
      Next
    End Sub

    Friend Shared Function TryGetType(ByVal pName As String, ByRef pType As Type) As Boolean
      Return TypesByName.TryGetValue(pName, pType)
    End Function
#End Region

  End Class
End Namespace
