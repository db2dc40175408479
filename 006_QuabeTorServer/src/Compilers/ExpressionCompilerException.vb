' Carries the source text and the compiler's error texts and line numbers out of a failed
' expression compilation as read-only properties. The inner exception joins every error text with
' newlines, so a plain exception dump still shows them.
Namespace Compilers
  Friend Class ExpressionCompilerException
    Inherits Exception

#Region "Fields"

    Private _Code As String = String.Empty
    Private _ErrorMessages As String() = Nothing
    Private _ErrorMessageLineNumbers As Integer() = Nothing

#End Region

#Region "Properties"

    Friend ReadOnly Property Code As String
      Get
        Return Me._Code
      End Get
    End Property

    Friend ReadOnly Property ErrorMessages As String()
      Get
        Return Me._ErrorMessages
      End Get
    End Property

    Friend ReadOnly Property ErrorMessageLineNumbers As Integer()
      Get
        Return Me._ErrorMessageLineNumbers
      End Get
    End Property

#End Region

    Friend Sub New(ByVal pCode As String, ByVal pErrorMessages As String(), ByVal pErrorMessageLineNumbers As Integer())
      ' String.Join throws on a Nothing array, so callers must pass an error array, even an empty
      ' one.
      MyBase.New("The compilation of an expression has failed.", New Exception(String.Join(Environment.NewLine, pErrorMessages)))
      Me._Code = pCode
      Me._ErrorMessages = pErrorMessages
      Me._ErrorMessageLineNumbers = pErrorMessageLineNumbers
    End Sub

  End Class
End Namespace
