' Usage: Example.exe ProductName LicenseId AccountName Password PostofficeName Allocation ServiceUrl
Module Program
    ''' <summary>
    ''' Takes seven positional arguments in the usage order; with fewer, the first missing Args
    ''' index throws and ends the run.
    ''' </summary>
    Sub Main(ByVal Args As String())
        Dim Product As New License(Args(0))
        Console.WriteLine("IsActivated: {0} ({1})", Product.IsActivated, Product.LoadResultMessage)
        Console.WriteLine("IsEvaluation: {0}, LicenseId: '{1}', AccountName: '{2}', QuotaAllowance: {3}",
                          Product.IsEvaluation, Product.LicenseId, Product.AccountName, Product.QuotaAllowance)

        ' A failed activation is only printed, so validation and the allocation steps below still
        ' run.
        Try
            Product.Activate(Args(1), Args(2), Args(3))
            Console.WriteLine("Activate: activated")
        Catch ex As Exception
            Console.WriteLine("Activate: {0}", ex.Message)
        End Try

        Dim Message As String = Nothing
        ' Message is read only after Validate returns, so it prints whatever text Validate left in
        ' it.
        Console.WriteLine("Validate: {0} ({1})", Product.Validate(1, False, Message), Message)

        Dim Allocation As PostofficeAllocation = Product.GetPostofficeAllocationSettings(Args(4))
        Console.WriteLine("Post office {0}: allocation {1}, consumption {2}", Allocation.PostofficeName, Allocation.Allocation, Allocation.Consumption)
        ' A non-numeric Args(5) makes CInt throw, and a value below consumption is refused; either
        ' way the earlier allocation is the one saved.
        Try
            Allocation.Allocation = CInt(Args(5))
        Catch ex As Exception
            Console.WriteLine("Allocation: {0}", ex.Message)
        End Try
        Product.SetPostofficeAllocationSettings(Allocation)
        Product.PostofficeAllocationEnabled = True
        Product.SavePostofficeAllocation()
        Console.WriteLine("SavePostofficeAllocation: {0}, allocation {1}", Allocation.PostofficeName, Allocation.Allocation)

        Dim Context As New LicenseActivationContext With {
            .AccountName = Args(2), .Password = Args(3), .ProductName = Args(0), .Url = Args(6)}
        ' Arguments are evaluated left to right, so LicenseCount is read after RequestLicenses has
        ' run.
        Console.WriteLine("RequestLicenses: {0}, LicenseCount: {1}", Context.RequestLicenses(), Context.LicenseCount)
    End Sub
End Module
