/* Stand-in for the Windows HID, SetupAPI, user32 and kernel32 calls that the library imports, and
   for the devices: HID_DEVICES, read at each enumeration (see README). Mono sends kernel32.dll
   calls to the process's own symbols, where CreateFile stands once hid.dll is loaded. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>

#define HANDLE_BASE 0x7E000000 /* above any file descriptor */

typedef struct { unsigned vid, pid, held; char path[40]; } Device;
static Device present[64];
static int count;

static Device *device(intptr_t handle) {
    intptr_t i = handle - HANDLE_BASE;
    return i >= 0 && i < count ? &present[i] : NULL;
}

void HidD_GetHidGuid(void *guid) {
    memcpy(guid, "\xB2\x55\x1E\x4D\x6F\xF1\xCF\x11\x88\xCB\x00\x11\x11\x00\x00\x30", 16);
}

intptr_t SetupDiGetClassDevs(void *guid, void *enumerator, void *window, unsigned flags) {
    const char *list = getenv("HID_DEVICES");
    int n;
    for (count = 0; list && count < 64 && sscanf(list, "%4x:%4x%n", &present[count].vid, &present[count].pid, &n) == 2; count++) {
        list += n;
        present[count].held = *list == '!';
        sprintf(present[count].path, "\\\\?\\hid#vid_%04x&pid_%04x#%d", present[count].vid, present[count].pid, count);
        list = strchr(list, ',');
        if (list) list++;
    }
    return 1;
}

/* The device's index travels in the Flags member of SP_DEVICE_INTERFACE_DATA. */
int SetupDiEnumDeviceInterfaces(intptr_t set, void *info, void *guid, int index, char *data) {
    memcpy(data + 20, &index, 4);
    return index < count;
}

int SetupDiGetDeviceInterfaceDetail(intptr_t set, char *data, char *detail, unsigned size, unsigned *required, void *info) {
    const char *path = present[*(int *)(data + 20)].path;
    *required = 5 + strlen(path);
    if (size < *required) return 0;
    strcpy(detail + 4, path);
    return 1;
}

int SetupDiDestroyDeviceInfoList(intptr_t set) { return 1; }

intptr_t CreateFile(const char *path, unsigned access, unsigned share, void *security, unsigned disposition, unsigned flags, void *template) {
    fprintf(stderr, "stub: CreateFile %s access 0x%X\n", path, access);
    for (int i = 0; i < count; i++)
        if (!strcmp(path, present[i].path) && !(access && present[i].held)) return HANDLE_BASE + i;
    return -1; /* INVALID_HANDLE_VALUE */
}

int HidD_GetAttributes(intptr_t handle, uint16_t *attributes) {
    Device *d = device(handle);
    if (!d) return 0;
    attributes[2] = d->vid;
    attributes[3] = d->pid;
    return 1;
}

int HidD_GetPreparsedData(intptr_t handle, void **data) { return (*data = device(handle)) != NULL; }

int HidD_FreePreparsedData(void *data) { return 1; }

/* A plain vendor-defined device: usage page 0xFF00, usage 1, 64-byte reports after the report ID. */
int HidP_GetCaps(void *data, uint16_t *caps) {
    uint16_t plain[5] = {1, 0xFF00, 65, 65, 0};
    memset(caps, 0, 64);
    memcpy(caps, plain, sizeof plain);
    return 0x110000; /* HIDP_STATUS_SUCCESS */
}

int HidD_FlushQueue(intptr_t handle) {
    fprintf(stderr, "stub: HidD_FlushQueue 0x%lX\n", (long)handle);
    return device(handle) != NULL;
}

intptr_t RegisterDeviceNotification(void *window, void *filter, unsigned flags) {
    fprintf(stderr, "stub: RegisterDeviceNotification window %p\n", window);
    return window ? 0x7D000001 : 0;
}

int UnregisterDeviceNotification(intptr_t handle) {
    fprintf(stderr, "stub: UnregisterDeviceNotification 0x%lX\n", (long)handle);
    return handle != 0;
}
