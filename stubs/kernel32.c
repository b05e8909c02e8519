/* Stand-in for kernel32.dll's GetNativeSystemInfo, the one Windows call the launcher makes.
   Mono maps kernel32.dll to its own process, so this library is loaded with LD_PRELOAD.
   It fills Form1.SYSTEM_INFO from this machine: architecture from uname, page size and
   processor count from sysconf, the other fields zero. */
#include <stdint.h>
#include <string.h>
#include <sys/utsname.h>
#include <unistd.h>

typedef struct {
    uint16_t wProcessorArchitecture;
    uint16_t wReserved;
    uint32_t dwPageSize;
    void *lpMinimumApplicationAddress;
    void *lpMaximumApplicationAddress;
    uintptr_t dwActiveProcessorMask;
    uint32_t dwNumberOfProcessors;
    uint32_t dwProcessorType;
    uint32_t dwAllocationGranularity;
    uint16_t wProcessorLevel;
    uint16_t wProcessorRevision;
} SYSTEM_INFO;

static uint16_t architecture(const char *machine)
{
    if (strcmp(machine, "x86_64") == 0)
        return 9;
    if (strcmp(machine, "ia64") == 0)
        return 6;
    if (machine[0] == 'i' && machine[1] >= '3' && machine[1] <= '6' && strcmp(machine + 2, "86") == 0)
        return 0;
    if (strcmp(machine, "aarch64") == 0)
        return 12;
    if (strncmp(machine, "arm", 3) == 0)
        return 5;
    return 0xFFFF;
}

void GetNativeSystemInfo(SYSTEM_INFO *info)
{
    struct utsname name;
    memset(info, 0, sizeof *info);
    info->wProcessorArchitecture = uname(&name) == 0 ? architecture(name.machine) : 0xFFFF;
    info->dwPageSize = (uint32_t)sysconf(_SC_PAGESIZE);
    info->dwNumberOfProcessors = (uint32_t)sysconf(_SC_NPROCESSORS_ONLN);
}
