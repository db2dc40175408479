' Data holder for one dataset's id, name and ConfiguredBy, filled by PowerBiHelper.
Namespace Connectors.PowerBi
	<System.Diagnostics.DebuggerDisplay("PowerBiDataset: {Name}, {ConfiguredBy}")>
	Public Class PowerBiDataset

		Public Property Id As String
		Public Property Name As String
		Public Property ConfiguredBy As String

	End Class
End Namespace
