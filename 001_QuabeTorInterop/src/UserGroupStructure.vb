''' <summary>
''' Named group of users, with its members held in a read-only collection of UserStructure.
''' </summary>
Public Class UserGroupStructure
	Inherits UserContainerStructure

	<InteropStructureProperty>
	Public Property Name As String = String.Empty

	<InteropStructureProperty>
	Public ReadOnly Property Users As New InteropStructureCollection(Of UserStructure)


End Class
