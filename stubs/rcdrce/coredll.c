/* Stand-in for Windows CE's CoreDll.dll, for running the program on Linux
 * under Mono (loaded as libCoreDll.so).  Only KernelIoControl with
 * IOCTL_HAL_GET_DEVICEID: the device ID is made from /etc/machine-id (first
 * 8 bytes the platform part, last 8 the unique part), or from the host name
 * where that file is missing.  Errors are reported through errno, which is
 * what Marshal.GetLastWin32Error reads under Mono. */

#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <unistd.h>

#define IOCTL_HAL_GET_DEVICEID 0x01010054
#define ERROR_NOT_SUPPORTED 50
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_INVALID_PARAMETER 87
#define HEADER 20           /* five int32s: size, platform offset/size, unique offset/size */
#define PART 8

static int hexval(int c)
{
    return c >= '0' && c <= '9' ? c - '0' : c >= 'a' && c <= 'f' ? c - 'a' + 10
         : c >= 'A' && c <= 'F' ? c - 'A' + 10 : -1;
}

/* 16 ID bytes: /etc/machine-id, else two FNV-1a hashes of the host name. */
static void device_id(unsigned char id[2 * PART])
{
    char line[64] = "", host[256] = "";
    FILE *f = fopen("/etc/machine-id", "r");
    int i, ok = 0;
    if (f) {
        ok = fgets(line, sizeof line, f) != NULL;
        fclose(f);
        for (i = 0; ok && i < 2 * PART; i++) {
            int hi = hexval(line[2 * i]), lo = hi < 0 ? -1 : hexval(line[2 * i + 1]);
            if (lo < 0) ok = 0;
            else id[i] = (unsigned char)(hi << 4 | lo);
        }
    }
    if (ok) return;
    gethostname(host, sizeof host - 1);
    for (int half = 0; half < 2; half++) {
        uint64_t h = 0xcbf29ce484222325ULL ^ (uint64_t)half;
        for (const char *p = host; *p; p++) h = (h ^ (unsigned char)*p) * 0x100000001b3ULL;
        for (i = 0; i < PART; i++) id[half * PART + i] = (unsigned char)(h >> (8 * i));
    }
}

static void put32(unsigned char *p, uint32_t v) { p[0] = v; p[1] = v >> 8; p[2] = v >> 16; p[3] = v >> 24; }

int KernelIoControl(int code, void *inBuf, int inSize, unsigned char *outBuf, int outSize,
                    int *bytesReturned)
{
    const int need = HEADER + 2 * PART;
    (void)inBuf; (void)inSize;
    if ((uint32_t)code != IOCTL_HAL_GET_DEVICEID) { errno = ERROR_NOT_SUPPORTED; return 0; }
    if (!outBuf) { errno = ERROR_INVALID_PARAMETER; return 0; }
    if (outSize < need) {
        if (outSize >= 4) put32(outBuf, need);
        errno = ERROR_INSUFFICIENT_BUFFER;
        return 0;
    }
    put32(outBuf, need);
    put32(outBuf + 4, HEADER);
    put32(outBuf + 8, PART);
    put32(outBuf + 12, HEADER + PART);
    put32(outBuf + 16, PART);
    device_id(outBuf + HEADER);
    if (bytesReturned) *bytesReturned = need;
    return 1;
}
