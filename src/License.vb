''' <summary>
''' Wraps a native licensing library for one product name, reading license details through lazily
''' cached properties and writing post office allocations back. Each getter calls the library only
''' while its backing field is empty, and most of them only when IsActivated is true. Reading
''' IsActivated also records the load result code that LoadResultMessage reports. Validate and
''' Activate reset the cached details so later reads go back to the library. Allocation edits are
''' staged in a dictionary and reach the library only when SavePostofficeAllocation runs.
''' </summary>
Public Class License

    ''' <summary>
    ''' Result codes from the native load and activation calls; GetResultMessage maps codes 0 to 7
    ''' to text, and any other value gets the caller's fallback message.
    ''' </summary>
    Private Const QuotaAccountingMechanism_Success As Integer = 0
    Private Const QuotaAccountingMechanism_Failure_MSXMLVersion As Integer = 1
    Private Const QuotaAccountingMechanism_Failure_MSXMLError As Integer = 2
    Private Const QuotaAccountingMechanism_Failure_MalformedData As Integer = 3
    Private Const QuotaAccountingMechanism_Failure_Write As Integer = 4
    Private Const QuotaAccountingMechanism_Failure_Read As Integer = 5
    Private Const QuotaAccountingMechanism_Failure_MissingData As Integer = 6
    Private Const QuotaAccountingMechanism_Failure_Crypt As Integer = 7

    ''' <summary>
    ''' A ByVal String in these Declare statements lets native writes show up after the call, which
    ''' is why callers pass NUL-filled strings together with their length.
    ''' </summary>
    Private Declare Function IsLicenseActivated Lib "MEAISO.dll" (ByVal ProductName As String, ByRef LoadResult As Integer) As Boolean
    Private Declare Function ActivateLicenseKey Lib "MEAISO.dll" (ByVal ProductName As String, ByVal LicenseId As String, ByVal AccountName As String, ByVal AccountPassword As String) As Integer
    Private Declare Function ValidateProductLicense Lib "MEAISO.dll" (ByVal ProductName As String, ByVal Edition As Integer, ByVal UpdateLicenseDetailsFromServer As Boolean, ByVal Message As String, ByVal MessageBufferSize As Integer) As Boolean

    Private Declare Function License_getLicenseId Lib "MEAISO.dll" (ByVal ProductName As String, ByVal LicenseId As String, ByVal LicenseIdBufferSize As Integer) As Integer
    Private Declare Function License_getAccountName Lib "MEAISO.dll" (ByVal ProductName As String, ByVal AccountName As String, ByVal AccountNameBufferSize As Integer) As Integer
    Private Declare Function License_getExpiry Lib "MEAISO.dll" (ByVal ProductName As String) As Integer
    Private Declare Function License_getQuotaAllowance Lib "MEAISO.dll" (ByVal ProductName As String) As Integer
    Private Declare Function License_getQuotaConsumption Lib "MEAISO.dll" (ByVal ProductName As String) As Integer
    Private Declare Function License_getPostofficeAllocationEnabled Lib "MEAISO.dll" (ByVal ProductName As String) As Boolean
    Private Declare Function License_setPostofficeAllocationEnabled Lib "MEAISO.dll" (ByVal ProductName As String, ByVal PostofficeAllocationEnabled As Boolean) As Integer
    Private Declare Function License_getPostofficeAllocation Lib "MEAISO.dll" (ByVal ProductName As String, ByVal PostofficeName As String, ByRef Allocation As Integer, ByRef Consumption As Integer) As Boolean
    Private Declare Function License_setPostofficeAllocation Lib "MEAISO.dll" (ByVal ProductName As String, ByVal PostofficeName As String, ByVal Allocation As Integer) As Integer
    Private Declare Function License_getIsEvaluation Lib "MEAISO.dll" (ByVal ProductName As String) As Boolean

    ''' <summary>
    ''' Nothing or an empty string marks a detail as not yet loaded; ClearCachedLicenseDetails puts
    ''' most of these back into that state.
    ''' </summary>
    Private _ProductName As String
    Private _IsActivated As Boolean?
    ''' <summary>
    ''' Written only through IsLicenseActivated's ByRef argument, so it stays 0, the success code,
    ''' until IsActivated is first read.
    ''' </summary>
    Private _LoadResultCode As Integer = QuotaAccountingMechanism_Success
    Private _IsEvaluation As Boolean?
    Private _LicenseId As String
    Private _AccountName As String
    Private _Expiry As DateTime?
    Private _QuotaAllowance As Integer?
    Private _QuotaConsumption As Integer?
    Private _PostofficeAllocationEnabled As Boolean?
    Private _PostofficeAllocations As Dictionary(Of String, PostofficeAllocation) = New Dictionary(Of String, PostofficeAllocation)

    Public Sub New(ByVal ProductName As String)
        Me.ProductName = ProductName
    End Sub

    Public Property ProductName As String
        Get
            Return _ProductName
        End Get
        Private Set(value As String)
            _ProductName = value
        End Set
    End Property

    Public ReadOnly Property IsActivated As Boolean
        Get
            If Not _IsActivated.HasValue Then
                ' The load code comes only from this first call, because later reads return the
                ' cached flag.
                _IsActivated = IsLicenseActivated(ProductName, _LoadResultCode)
            End If
            Return _IsActivated
        End Get
    End Property

    Public ReadOnly Property LoadResultMessage As String
        Get
            ' An unread IsActivated leaves code 0, which gives the success text; a code outside 0
            ' to 7 gives "Not Activated".
            Return GetResultMessage(_LoadResultCode, "License information loaded successfully.", "Not Activated")
        End Get
    End Property

    Public ReadOnly Property IsEvaluation As Boolean?
        Get
            If Not _IsEvaluation.HasValue Then
                _IsEvaluation = License_getIsEvaluation(ProductName)
            End If
            Return _IsEvaluation
        End Get
    End Property

    Public Property LicenseId As String
        Get
            If String.IsNullOrEmpty(_LicenseId) And IsActivated Then
                ' The native call writes into this 1024-character buffer and is told its size, and
                ' NonCString turns the result into the stored value.
                Dim LicenseIdBuffer As String = New String(Chr(0), 1024)
                License_getLicenseId(ProductName, LicenseIdBuffer, 1024)
                Me._LicenseId = CylaTia.Administration.NonCString(LicenseIdBuffer)
            End If
            Return _LicenseId
        End Get
        Private Set(value As String)
            _LicenseId = value
        End Set
    End Property

    Public Property AccountName As String
        Get
            If String.IsNullOrEmpty(_AccountName) And IsActivated Then
                Dim AccountNameBuffer As String = New String(Chr(0), 1024)
                License_getAccountName(ProductName, AccountNameBuffer, 1024)
                Me._AccountName = CylaTia.Administration.NonCString(AccountNameBuffer)
            End If
            Return _AccountName
        End Get
        Private Set(value As String)
            _AccountName = value
        End Set
    End Property


    Public Property Expiry As DateTime
        Get
            ' The native integer is read as seconds since 1 January 1970.
            If Not _Expiry.HasValue And IsActivated Then
                _Expiry = ConvertUnixTimeToDateTime(License_getExpiry(ProductName))
            End If
            Return _Expiry
        End Get
        Private Set(value As DateTime)
            _Expiry = value
        End Set
    End Property

    Public Property QuotaAllowance As Integer
        Get
            ' Nothing is fetched while the license is not activated, and the getter then returns 0
            ' rather than Nothing.
            If Not _QuotaAllowance.HasValue And IsActivated Then
                _QuotaAllowance = License_getQuotaAllowance(ProductName)
            End If
            Dim Value As Integer = 0
            If _QuotaAllowance.HasValue Then Value = _QuotaAllowance.Value

            Return Value
        End Get
        Private Set(value As Integer)
            _QuotaAllowance = value
        End Set
    End Property

    Public Property QuotaConsumption As Integer
        Get
            If Not _QuotaConsumption.HasValue And IsActivated Then
                _QuotaConsumption = License_getQuotaConsumption(ProductName)
            End If
            Return _QuotaConsumption
        End Get
        Private Set(value As Integer)
            _QuotaConsumption = value
        End Set
    End Property

    ''' <summary>
    ''' Only the consumption is dropped, so the next QuotaConsumption read fetches a fresh value
    ''' while the other details stay cached.
    ''' </summary>
    Public Sub UpdateQuotaConsumption()
        _QuotaConsumption = Nothing
    End Sub

    Public Property PostofficeAllocationEnabled As Boolean
        Get
            Dim Value As Boolean = False
            ' Returns False if the license is not activated and the flag was never set; a value
            ' assigned through the setter is never replaced by a fetch.
            If Not _PostofficeAllocationEnabled.HasValue And IsActivated Then
                _PostofficeAllocationEnabled = License_getPostofficeAllocationEnabled(ProductName)
            End If
            If _PostofficeAllocationEnabled.HasValue Then Value = _PostofficeAllocationEnabled.Value

            Return Value
        End Get
        Set(value As Boolean)
            _PostofficeAllocationEnabled = value
        End Set
    End Property

    Public ReadOnly Property PostofficeAllocations As Dictionary(Of String, PostofficeAllocation)
        Get
            Return _PostofficeAllocations
        End Get
    End Property

    ''' <summary>
    ''' A staged entry takes precedence. Otherwise the object is built from the library but not
    ''' staged, so edits to it are saved only after it is passed to SetPostofficeAllocationSettings.
    ''' </summary>
    Public Function GetPostofficeAllocationSettings(ByVal PostofficeName As String) As PostofficeAllocation
        Dim Allocation As PostofficeAllocation = Nothing
        If PostofficeAllocations.ContainsKey(PostofficeName) Then
            Allocation = PostofficeAllocations.Item(PostofficeName)
        Else
            ' Both start at 0, so if the native call writes nothing the result holds allocation 0
            ' and consumption 0.
            Dim _Allocation As Integer = 0
            Dim _Consumption As Integer = 0
            License_getPostofficeAllocation(ProductName, PostofficeName, _Allocation, _Consumption)
            Allocation = New PostofficeAllocation(PostofficeName, _Consumption, _Allocation)
        End If
        Return Allocation
    End Function

    ''' <summary>
    ''' Discards the staged entries without saving them, so later lookups read from the library
    ''' again.
    ''' </summary>
    Public Sub UpdatePostofficeAllocationSettings()
        PostofficeAllocations.Clear()
    End Sub

    Public Sub SetPostofficeAllocationSettings(ByVal Allocation As PostofficeAllocation)
        ' Remove followed by Add replaces a staged entry of the same name, so the last call for a
        ' post office wins.
        If PostofficeAllocations.ContainsKey(Allocation.PostofficeName) Then
            PostofficeAllocations.Remove(Allocation.PostofficeName)
        End If
        PostofficeAllocations.Add(Allocation.PostofficeName, Allocation)
    End Sub

    ''' <summary>
    ''' Writes the enabled flag first, loading it from the library if it was never read or set, then
    ''' writes each staged allocation; the dictionary keeps its entries afterwards.
    ''' </summary>
    Public Sub SavePostofficeAllocation()
        License_setPostofficeAllocationEnabled(ProductName, PostofficeAllocationEnabled)
        For Each Allocation As PostofficeAllocation In PostofficeAllocations.Values
            Dim PostofficeName As String = Allocation.PostofficeName
            License_setPostofficeAllocation(ProductName, PostofficeName, Allocation.Allocation)
        Next
    End Sub

    ''' <summary>
    ''' If the native call throws, Result stays False and Message carries the exception text instead
    ''' of the native message.
    ''' </summary>
    Public Function Validate(ByVal ProductEdition As Integer, ByVal UpdateLicenseDetailsFromServer As Boolean, ByRef Message As String) As Boolean
        Dim Result As Boolean = False
        Try
            Dim _Message As String = New String(Chr(0), 1024)
            Result = ValidateProductLicense(ProductName, ProductEdition, UpdateLicenseDetailsFromServer, _Message, 1024)
            ' The cache is cleared so that later reads pick up any details that validation
            ' updated.
            ClearCachedLicenseDetails()
            Message = CylaTia.Administration.NonCString(_Message)
        Catch ex As Exception
            Message = String.Format("Error accessing license details. Ensure you have adequate permissions (Run as Administrator). Message: {0}", ex.Message)
        End Try
        Return Result
    End Function

    Public Sub Activate(ByVal LicenseId As String, ByVal AccountName As String, ByVal AccountPassword As String)
        Dim Result As Integer = ActivateLicenseKey(ProductName, LicenseId, AccountName, AccountPassword)
        If Result = QuotaAccountingMechanism_Success Then
            ' The cache is cleared before the new values are stored, because clearing afterwards
            ' would wipe them. With the fields set, the getters return the values passed in
            ' without a native call.
            ClearCachedLicenseDetails()
            _IsActivated = True
            Me.LicenseId = LicenseId
            Me.AccountName = AccountName
        Else
            Throw New Exception(GetResultMessage(Result, "License activation succeeded.", "License activation failure."))
        End If
    End Sub

    ''' <summary>
    ''' Every branch assigns Message, so its initial value is only a default. For example, code 4
    ''' yields the write-failure text and code 12 yields UnknownMessage.
    ''' </summary>
    Private Function GetResultMessage(ByVal ResultCode As Integer, ByVal SuccessMessage As String, ByVal UnknownMessage As String) As String
        Dim Message As String = SuccessMessage
        Select Case ResultCode
            Case QuotaAccountingMechanism_Success
                Message = SuccessMessage
            Case QuotaAccountingMechanism_Failure_MSXMLVersion
                Message = "MSXML version not supported."
            Case QuotaAccountingMechanism_Failure_MSXMLError
                Message = "MSXML library error."
            Case QuotaAccountingMechanism_Failure_MalformedData
                Message = "Malformed data."
            Case QuotaAccountingMechanism_Failure_Write
                Message = "File write failure; check the permissions on the CylaTia configuration directory, or try closing this application and launching it as Administrator (right-click the application icon, and select ""Run as administrator"")."
            Case QuotaAccountingMechanism_Failure_Read
                Message = "File read failure."
            Case QuotaAccountingMechanism_Failure_MissingData
                Message = "Data missing."
            Case QuotaAccountingMechanism_Failure_Crypt
                Message = "Cryptographic failure."
            Case Else
                Message = UnknownMessage
        End Select
        Return Message
    End Function

    ''' <summary>
    ''' The post office enabled flag and the staged allocations are left untouched.
    ''' </summary>
    Private Sub ClearCachedLicenseDetails()
        _IsActivated = Nothing
        _IsEvaluation = Nothing
        _LicenseId = String.Empty
        _AccountName = String.Empty
        _Expiry = Nothing
        _QuotaAllowance = Nothing
        _QuotaConsumption = Nothing
    End Sub

    Private Function ConvertUnixTimeToDateTime(ByVal UnixTime As Integer) As DateTime
        ' The result has an unspecified DateTimeKind; for example 86400 gives 2 January 1970
        ' 00:00.
        Return New DateTime(1970, 1, 1).AddSeconds(UnixTime)
    End Function
End Class
