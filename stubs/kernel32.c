/*
 * STAND-IN for KERNEL32.DLL, of which the C# code calls only GetDiskFreeSpaceExW
 * (002_WinImage/src/WinImageHelpers.cs). Mono maps kernel32 to itself, so WinImage.dll.config
 * maps it to this libkernel32.so. The free space comes from statvfs on the UTF-16 path.
 */
#include <stddef.h>
#include <stdint.h>
#include <sys/statvfs.h>

int GetDiskFreeSpaceExW(const uint16_t *dir, uint64_t *freeUser, uint64_t *total, uint64_t *totalFree)
{
    char path[4096];
    size_t j = 0;
    struct statvfs s;
    for (; dir && *dir && j + 4 < sizeof path; dir++) {
        unsigned c = *dir;
        if (c < 0x80)
            path[j++] = c;
        else if (c < 0x800)
            path[j++] = 0xC0 | c >> 6, path[j++] = 0x80 | (c & 0x3F);
        else
            path[j++] = 0xE0 | c >> 12, path[j++] = 0x80 | ((c >> 6) & 0x3F), path[j++] = 0x80 | (c & 0x3F);
    }
    path[j] = 0;
    if (!j || statvfs(path, &s))
        return 0;
    if (freeUser)
        *freeUser = (uint64_t)s.f_bavail * s.f_frsize;
    if (total)
        *total = (uint64_t)s.f_blocks * s.f_frsize;
    if (totalFree)
        *totalFree = (uint64_t)s.f_bfree * s.f_frsize;
    return 1;
}
