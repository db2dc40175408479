' A class with no state or behavior beyond a public parameterless constructor.
Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On

Namespace Execution

  Friend Class SkippedExecution

#Region "Constructors / Destructors"

    Public Sub New()

    End Sub

#End Region

  End Class

End Namespace
