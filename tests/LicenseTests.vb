''' <summary>
''' Checks a License for a product never activated: activation and validation are refused, details
''' are empty, and allocations stay cached per post office name until updated.
''' </summary>
Public Class LicenseTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test starts from a fresh License.
    ''' </summary>
    Private ReadOnly Product As New License("CylaTia Test")

    <Fact>
    Public Sub ActivationStateIsRefused()
        ' The message reports a successful load until IsActivated is queried, and afterwards reads
        ' Not Activated.
        Assert.Equal("License information loaded successfully.", Product.LoadResultMessage)
        Assert.False(Product.IsActivated)
        Assert.Equal("Not Activated", Product.LoadResultMessage)
    End Sub

    <Fact>
    Public Sub ActivationIsRefused()
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() Product.Activate("KEY-1", "account", "secret"))
        Assert.Equal("License activation failure.", ex.Message)
        Assert.False(Product.IsActivated)
    End Sub

    <Fact>
    Public Sub ValidationIsRefused()
        Dim Message As String = Nothing
        Assert.False(Product.Validate(1, False, Message))
        Assert.Equal("CylaTia Test is not licensed on this machine.", Message)
    End Sub

    <Fact>
    Public Sub DetailsOfAProductNotActivatedAreEmpty()
        Assert.True(String.IsNullOrEmpty(Product.LicenseId))
        Assert.True(String.IsNullOrEmpty(Product.AccountName))
        Assert.Equal(0, Product.QuotaAllowance)
        Assert.False(Product.IsEvaluation)
    End Sub

    <Fact>
    Public Sub PostofficeAllocationsAreCachedUntilUpdated()
        Dim Unknown As PostofficeAllocation = Product.GetPostofficeAllocationSettings("North")
        Assert.Equal("North", Unknown.PostofficeName)
        Assert.Equal(0, Unknown.Allocation)
        Assert.Equal(0, Unknown.Consumption)
        ' An unknown name yields a new zeroed object on each call until one is stored with
        ' SetPostofficeAllocationSettings.
        Assert.NotSame(Unknown, Product.GetPostofficeAllocationSettings("North"))

        Product.SetPostofficeAllocationSettings(Unknown)
        Assert.Same(Unknown, Product.GetPostofficeAllocationSettings("North"))
        Dim Replacement As New PostofficeAllocation("North", 0, 7)
        ' Storing an allocation under an existing name replaces the cached one instead of adding
        ' another, so Count stays 1.
        Product.SetPostofficeAllocationSettings(Replacement)
        Assert.Same(Replacement, Product.GetPostofficeAllocationSettings("North"))
        Assert.Equal(1, Product.PostofficeAllocations.Count)

        Product.PostofficeAllocationEnabled = True
        Product.SavePostofficeAllocation()

        ' Updating the settings empties the cache, even after a save.
        Product.UpdatePostofficeAllocationSettings()
        Assert.Empty(Product.PostofficeAllocations)
    End Sub
End Class
