' Base for the pieces an expression is built from; each renders itself back to code text.
Option Explicit On
Option Infer Off
Option Strict On


Namespace Persistency.Entities

	Friend MustInherit Class ExpressionPortion
		Inherits ComponentEntity

		Friend MustOverride Function ToCode() As String

		Protected Sub New()
		End Sub

	End Class 'ExpressionPortion

End Namespace
