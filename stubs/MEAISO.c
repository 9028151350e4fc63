/*
 * Stand-in for MEAISO.dll, the maker's native licensing library, which can't be had here.
 * It is a licence check, so it always refuses: no product is ever activated, no key activates,
 * validation fails, and nothing is stored. Built with cc as a shared library named MEAISO.dll.
 * Strings come in as char buffers that a function may write into; Boolean is a 4-byte int.
 */
#include <stdio.h>

/* A result code that License does not map to a message of its own. */
#define REFUSED -1

int IsLicenseActivated(const char *ProductName, int *LoadResult)
{
    *LoadResult = REFUSED;
    return 0;
}

int ActivateLicenseKey(const char *ProductName, const char *LicenseId, const char *AccountName, const char *AccountPassword)
{
    return REFUSED;
}

int ValidateProductLicense(const char *ProductName, int Edition, int UpdateLicenseDetailsFromServer, char *Message, int MessageBufferSize)
{
    if (MessageBufferSize > 0)
        snprintf(Message, (size_t)MessageBufferSize, "%s is not licensed on this machine.", ProductName);
    return 0;
}

int License_getLicenseId(const char *ProductName, char *LicenseId, int LicenseIdBufferSize) { return 0; }
int License_getAccountName(const char *ProductName, char *AccountName, int AccountNameBufferSize) { return 0; }
int License_getExpiry(const char *ProductName) { return 0; }
int License_getQuotaAllowance(const char *ProductName) { return 0; }
int License_getQuotaConsumption(const char *ProductName) { return 0; }
int License_getPostofficeAllocationEnabled(const char *ProductName) { return 0; }
int License_setPostofficeAllocationEnabled(const char *ProductName, int PostofficeAllocationEnabled) { return REFUSED; }

int License_getPostofficeAllocation(const char *ProductName, const char *PostofficeName, int *Allocation, int *Consumption)
{
    return 0;
}

int License_setPostofficeAllocation(const char *ProductName, const char *PostofficeName, int Allocation) { return REFUSED; }
int License_getIsEvaluation(const char *ProductName) { return 0; }
