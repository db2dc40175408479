' Lets an object test or cast its own runtime type; CastAs throws InvalidCastException when the
' instance is not a T.
Namespace Data
	Friend Class BaseObject

#Region "Properties"

#End Region

#Region "Methods"

#Region "BaseObject - IsType"
		Friend Function IsType(Of T)() As Boolean
			Return TypeOf (Me) Is T
		End Function
#End Region
#Region "BaseObject - CastAs"
		Friend Function CastAs(Of T As BaseObject)() As T
			Return CType(Me, T)
		End Function
#End Region

#End Region

	End Class

End Namespace
