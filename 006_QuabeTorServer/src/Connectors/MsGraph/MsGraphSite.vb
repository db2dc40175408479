' Immutable pairing of a Graph site's id and name; FromSite is the only way to create one.
Imports Microsoft.Graph

Namespace Connectors.MsGraph
	Friend Class MsGraphSite

		Private _Id As String = String.Empty
		Friend ReadOnly Property Id As String
			Get
				Return Me._Id
			End Get
		End Property

		Private _Name As String = String.Empty
		Friend ReadOnly Property Name As String
			Get
				Return Me._Name
			End Get
		End Property

		Private Sub New(pId As String, pName As String)
			Me._Id = pId
			' A null name becomes empty, so Name is never null; Id is kept as given.
			Me._Name = If(pName Is Nothing, String.Empty, pName)
		End Sub

		Friend Shared Function FromSite(pSite As Microsoft.Graph.Site) As MsGraphSite
			Return New MsGraphSite(pSite.Id, pSite.Name)
		End Function

	End Class
End Namespace
