' Holds the outcome of one compilation. This is either a loaded assembly or two parallel lists:
' error texts and their 1-based line numbers. The failure constructor leaves the assembly Nothing,
' and the caller fills both lists afterward through the read-only properties.
Imports System.Reflection

Namespace Compilers
  Friend Class VbNetCompilerResult

#Region "Fields"

    Private _Assembly As Assembly = Nothing
    Private _Errors As New List(Of String)
    Private _ErrorLineNumbers As New List(Of Integer)

#End Region

#Region "Properties"

    Friend ReadOnly Property Assembly As Assembly
      Get
        Return Me._Assembly
      End Get
    End Property

    Friend ReadOnly Property HasErrors As Boolean
      Get
        ' Only the error list is checked, so an assembly can be present or absent whatever this
        ' returns.
        If Me.Errors.Count = 0 Then
          Return False
        Else
          Return True
        End If
      End Get
    End Property

    Friend ReadOnly Property Errors As List(Of String)
      Get
        Return Me._Errors
      End Get
    End Property

    Friend ReadOnly Property ErrorLineNumbers As List(Of Integer)
      Get
        Return Me._ErrorLineNumbers
      End Get
    End Property

#End Region

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Friend Sub New(ByVal pAssembly As Assembly)
      Me._Assembly = pAssembly
    End Sub

  End Class
End Namespace
