' Holds four integer crop margins, one per edge, each starting at zero.
Namespace Data
	Friend Class CroppingData

#Region "Properties"

		Friend Property Top As Integer = 0
		Friend Property Bottom As Integer = 0
		Friend Property Left As Integer = 0
		Friend Property Right As Integer = 0

#End Region

	End Class
End Namespace
