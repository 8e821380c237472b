/* STAND-IN for ntdll.dll (Windows): the one call CAMServer.CAMProductProvider makes, built as
 * libntdll.so, which Mono finds beside the calling assembly. */
#include <stdint.h>
#include <unistd.h>

#define STATUS_SUCCESS 0
#define STATUS_INVALID_INFO_CLASS ((int32_t)0xC0000003)
#define STATUS_INFO_LENGTH_MISMATCH ((int32_t)0xC0000004)

typedef struct {
    void *Reserved1;
    void *PebBaseAddress;
    void *Reserved2[2];
    uintptr_t UniqueProcessId;
    uintptr_t InheritedFromUniqueProcessId;
} PROCESS_BASIC_INFORMATION;

/* ProcessBasicInformation (class 0) of the calling process, whatever handle is given: the only
 * caller asks about itself. */
int32_t NtQueryInformationProcess(void *process, int32_t infoClass, PROCESS_BASIC_INFORMATION *info,
                                  uint32_t length, uint32_t *returnLength)
{
    (void)process;
    if (infoClass != 0)
        return STATUS_INVALID_INFO_CLASS;
    if (returnLength)
        *returnLength = sizeof *info;
    if (length < sizeof *info)
        return STATUS_INFO_LENGTH_MISMATCH;
    info->Reserved1 = 0;
    info->PebBaseAddress = 0;
    info->Reserved2[0] = info->Reserved2[1] = 0;
    info->UniqueProcessId = (uintptr_t)getpid();
    info->InheritedFromUniqueProcessId = (uintptr_t)getppid();
    return STATUS_SUCCESS;
}
