' Holds one immutable patch operation (add, replace or remove) on a property path, and writes it
' as the engine's qOp/qPath/qValue object. Instances come only from the three factories, since the
' constructor is private.
Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model
  Friend Class QsNxPatch

#Region "Properties"
    Private _Operation As QsNxPatchOperation = QsNxPatchOperation.Add
    Friend ReadOnly Property Operation As QsNxPatchOperation
      Get
        Return _Operation
      End Get
    End Property
    Private _Path As String = String.Empty
    Friend ReadOnly Property Path As String
      Get
        Return _Path
      End Get
    End Property
    Private _Value As String = String.Empty
    Friend ReadOnly Property Value As String
      Get
        Return _Value
      End Get
    End Property
#End Region

#Region "Construction"
    Private Sub New(ByVal pOperation As QsNxPatchOperation, ByVal pPath As String, ByVal pValue As String)
      _Operation = pOperation
      _Path = pPath
      _Value = pValue
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Path and value are stored as given, without checks.
    ''' </summary>
    Friend Shared Function FromAdd(ByVal pPath As String, ByVal pValue As String) As QsNxPatch
      Return New QsNxPatch(QsNxPatchOperation.Add, pPath, pValue)
    End Function
    Friend Shared Function FromReplace(ByVal pPath As String, ByVal pValue As String) As QsNxPatch
      Return New QsNxPatch(QsNxPatchOperation.Replace, pPath, pValue)
    End Function
    Friend Shared Function FromRemove(ByVal pPath As String) As QsNxPatch
      ' A remove carries an empty value, which ToJsonObject still writes as qValue.
      Return New QsNxPatch(QsNxPatchOperation.Remove, pPath, String.Empty)
    End Function
    Friend Function ToJsonObject() As JsonObject
      Dim lObject As New JsonObject()
      Select Case Operation
        ' Each enum member maps to its lower-case operation name; any other value of the enum
        ' throws instead of writing an unknown qOp.
        Case QsNxPatchOperation.Add : lObject("qOp") = "add"
        Case QsNxPatchOperation.Replace : lObject("qOp") = "replace"
        Case QsNxPatchOperation.Remove : lObject("qOp") = "remove"
        Case Else : Throw New Exception("The patch operation '" & Operation.ToString & "' is not supported.")
      End Select
      lObject("qPath") = Path
      lObject("qValue") = Value
      Return lObject
    End Function
#End Region

  End Class
End Namespace
