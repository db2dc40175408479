Imports Xunit

''' <summary>
''' The checks the Windows account page runs before it stores the accounts.
''' </summary>
Public Class AccountChecksTests

    <Fact>
    Public Sub ServiceAccount_EmptyNameOrPassword_IsRefused()
        Assert.Equal("Please enter a user name.", Assert.Throws(Of Exception)(Sub() SetupState.EnsureServiceAccount("", "secret")).Message)
        Assert.Equal("Please enter a password.", Assert.Throws(Of Exception)(Sub() SetupState.EnsureServiceAccount("HOST\service", "")).Message)
    End Sub

    <Fact>
    Public Sub AccountNameWithoutContext_IsRefused()
        Assert.Contains("CONTEXT\accountname", Assert.Throws(Of Exception)(Sub() SetupState.EnsureServiceAccount("service", "secret")).Message)
        Assert.Contains("CONTEXT\accountname", Assert.Throws(Of Exception)(Sub() SetupState.CheckLocalCredentials("admin", "secret")).Message)
    End Sub

    <Fact>
    Public Sub ServerMode_RequiresNameAndPassword()
        Assert.Throws(Of Exception)(Sub() SetupState.RequireNonEmptyCredentials("admin", ""))
        SetupState.RequireNonEmptyCredentials("admin", "secret")
    End Sub
End Class
