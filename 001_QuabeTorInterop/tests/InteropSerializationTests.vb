Imports QuabeTor.Interop
Imports Xunit

Public Class InteropSerializationTests

    <Fact>
    Public Sub StructureWithReferencesAndCollectionsIsReadBack()
        Dim lAction As New FilterDynamicDatasourceFieldsActionStructure With {.HasCustomCaption = True, .CustomCaption = "Filter", .FieldNamesFieldName = "Names", .InvertFilter = True}
        Dim lContainer As New ContainerActionStructure
        lContainer.Actions.Add(lAction)
        lContainer.Actions.Add(New ActivateCultureActionStructure With {.CultureName = New ExpressionStructure("=""de-DE""")})

        Dim lRead = InteropContext.DeserializeStructure(Of ContainerActionStructure)(lContainer.Serialize())

        Assert.Equal(2, lRead.Actions.Count)
        Dim lFilter = Assert.IsType(Of FilterDynamicDatasourceFieldsActionStructure)(lRead.Actions(0))
        Assert.Equal("Filter", lFilter.CustomCaption)
        Assert.Equal("Names", lFilter.FieldNamesFieldName)
        Assert.True(lFilter.InvertFilter)
        Assert.Equal("=""de-DE""", DirectCast(lRead.Actions(1), ActivateCultureActionStructure).CultureName.Code)
    End Sub

    <Fact>
    Public Sub ValidationResponseKeepsItsArrays()
        Dim lResponse As New ExpressionSyntaxValidationResponse With {.ModulesCode = "Module M", .ErrorMessages = {"a", "b"}, .ErrorMessageLineNumbers = {3, 7}}

        Dim lRead = DirectCast(InteropContext.Deserialize(lResponse.Serialize()), ExpressionSyntaxValidationResponse)

        Assert.False(lRead.Success)
        Assert.Equal({"a", "b"}, lRead.ErrorMessages)
        Assert.Equal({3, 7}, lRead.ErrorMessageLineNumbers)
    End Sub

    <Fact>
    Public Sub JsonWithoutInteropTypeIsRefused()
        Dim lError = Assert.ThrowsAny(Of Exception)(Function() InteropContext.Deserialize("{""Value"":1}"))
        Assert.Contains("$interoptype", lError.Message)
    End Sub

End Class
