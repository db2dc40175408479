Imports Xunit

''' <summary>
''' The licence key page accepts no key: the product's key for them is not part of this build.
''' </summary>
Public Class LicenceTests

    <Fact>
    Public Sub AnyKey_IsRefused()
        Assert.Null(LicenseInfo.TryLoad("MDAzMDAyYWJjUEFZTE9BRHh5"))
        Assert.Null(LicenseInfo.TryLoad(String.Empty))
    End Sub
End Class
