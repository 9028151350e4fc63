''' <summary>
''' Checks that Allocation never falls below the second constructor argument, 12: a lower
''' constructor value reads back as 12, setting 12 works, and setting 11 throws and keeps 12.
''' </summary>
Public Class PostofficeAllocationTests
    <Fact>
    Public Sub AllocationIsNeverBelowConsumption()
        Assert.Equal(12, New PostofficeAllocation("Main", 12, 5).Allocation)

        Dim Allocation As New PostofficeAllocation("Main", 12, 20)
        Allocation.Allocation = 12
        Assert.Equal(12, Allocation.Allocation)

        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() Allocation.Allocation = 11)
        Assert.Equal("Cannot set allocation below consumption.", ex.Message)
        Assert.Equal(12, Allocation.Allocation)
    End Sub
End Class
