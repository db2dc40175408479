' Root entity that groups users. Subclasses supply a name and a user list. ContainsUser walks that
' list and matches users by Id, not by reference.
Namespace Persistency.Entities
  Friend MustInherit Class UserContainer
    Inherits RootEntity

#Region "Interface"
#Region "Methods"
    Friend Function ContainsUser(pUser As User) As Boolean
      For Each User In Me.GetUsers
        If User.Id = pUser.Id Then Return True
      Next

      Return False
    End Function
#End Region
#End Region

#Region "Abstracts"
    Friend MustOverride Function GetName() As String

    Friend MustOverride Function GetUsers() As IEnumerable(Of User)
#End Region
  End Class
End Namespace
