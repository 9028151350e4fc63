''' <summary>
''' Holds one post office's consumption and allocation and keeps the allocation at or above the
''' consumption: the constructor raises a lower value to match, while the Allocation setter throws.
''' Name and consumption cannot change after construction.
''' </summary>
Public Class PostofficeAllocation
    Public Sub New(ByVal PostofficeName As String, ByVal Consumption As Integer, Optional ByVal Allocation As Integer = 0)
        Me.PostofficeName = PostofficeName
        Me.Consumption = Consumption
        ' For example, allocation 3 with consumption 7 is stored as 7, and the default of 0
        ' becomes the consumption whenever that is positive.
        If Allocation < Consumption Then Allocation = Consumption
        Me.Allocation = Allocation
    End Sub

    Private _PostofficeName As String
    Public Property PostofficeName As String
        Get
            Return _PostofficeName
        End Get
        Private Set(value As String)
            _PostofficeName = value
        End Set
    End Property

    Private _Allocation As Integer
    Public Property Allocation As Integer
        Get
            Return _Allocation
        End Get
        Set(value As Integer)
            If value >= Consumption Then
                _Allocation = value
            Else
                Throw New Exception("Cannot set allocation below consumption.")
            End If
        End Set
    End Property

    Private _Consumption As Integer
    Public Property Consumption As Integer
        Get
            Return _Consumption
        End Get
        Private Set(value As Integer)
            _Consumption = value
        End Set
    End Property

End Class
