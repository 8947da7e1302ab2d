/* Device stand-in (not the real hid.dll / setupapi.dll / kernel32): a plain native library for Mono
 * that answers the Windows calls 001_ARDOPWin1/src/CMedia.vb makes with one present CM108-type USB
 * sound adapter (vendor 0D8C, product 000C). Every WriteFile to it (a PTT report) is recorded as a
 * line of hex bytes appended to the file named by CMEDIA_PTT_LOG, or printed to stdout if unset.
 * Signatures follow CMedia.vb's declarations (handles as int, strings as char* under Mono).
 * Build: gcc -shared -fPIC -o stubs/CMediaDevice/libCMediaDevice.so stubs/CMediaDevice/CMediaDevice.c */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define DEVICE_SET 0x10
#define DEVICE_HANDLE 0x20
static const char *DevicePath =
    "\\\\?\\hid#vid_0d8c&pid_000c&mi_03#7&1d7e4b1c&0&0000#{4d1e55b2-f16f-11cf-88cb-001111000030}";

typedef struct { unsigned int Data1; unsigned short Data2, Data3; unsigned char Data4[8]; } GUID;
typedef struct { int cbSize; GUID InterfaceClassGuid; int Flags; int Reserved; } SP_DEVICE_INTERFACE_DATA;
typedef struct { int Size; short VendorID, ProductID, VersionNumber; } HIDD_ATTRIBUTES;
static const GUID HidGuid = {0x4d1e55b2, 0xf16f, 0x11cf, {0x88, 0xcb, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30}};

void HidD_GetHidGuid(GUID *guid) { *guid = HidGuid; }

int HidD_GetAttributes(int device, HIDD_ATTRIBUTES *attributes)
{
    if (device != DEVICE_HANDLE) return 0;
    attributes->VendorID = 0x0d8c;
    attributes->ProductID = 0x000c;
    attributes->VersionNumber = 0x0100;
    return 1;
}

void *SetupDiGetClassDevs(GUID *guid, const char *enumerator, int parent, int flags) { return (void *)DEVICE_SET; }

int SetupDiEnumDeviceInterfaces(void *set, int info, GUID *guid, int index, SP_DEVICE_INTERFACE_DATA *data)
{
    if (set != (void *)DEVICE_SET || index != 0) return 0;
    data->InterfaceClassGuid = HidGuid;
    data->Flags = 1;
    return 1;
}

int SetupDiGetDeviceInterfaceDetail(void *set, SP_DEVICE_INTERFACE_DATA *data, char *detail, int size, int *required, void *info)
{
    int need = 4 + (int)strlen(DevicePath) + 1;
    if (required) *required = need;
    if (!detail || size < need) return 0;
    strcpy(detail + 4, DevicePath);
    return 1;
}

int SetupDiDestroyDeviceInfoList(void *set) { return 1; }

int CreateFile(const char *name, int access, int share, void *security, int disposition, int flags, int template_file)
{
    return strcmp(name, DevicePath) == 0 ? DEVICE_HANDLE : -1;
}

int CloseHandle(int handle) { return handle == DEVICE_HANDLE; }

int WriteFile(void *file, const unsigned char *buffer, int count, int *written, void *overlapped)
{
    const char *path = getenv("CMEDIA_PTT_LOG");
    FILE *log;
    int i;
    if ((long)file != DEVICE_HANDLE) return 0;
    log = path ? fopen(path, "a") : stdout;
    if (!log) return 0;
    for (i = 0; i < count; i++) fprintf(log, i ? " %02X" : "%02X", buffer[i]);
    fputc('\n', log);
    if (path) fclose(log); else fflush(log);
    *written = count;
    return 1;
}
