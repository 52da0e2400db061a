/* Stand-in for Windows' setupapi.dll (built as libsetupapi.so), with only what CUsbChecker calls.
 * The present USB devices are the folders of /sys/bus/usb/devices, or of the folder that
 * SETUPAPI_USB_ROOT names, that hold idVendor and idProduct files. Each gets the instance id
 * USB\VID_xxxx&PID_xxxx\<serial>: the text of its serial file, else the folder's name. */
#include <dirent.h>
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef struct { unsigned cbSize; unsigned char classGuid[16]; unsigned devInst; void *reserved; } SP_DEVINFO_DATA;
typedef struct { int count; char ids[100][256]; } DeviceList;

static int read_line(const char *dir, const char *name, const char *file, char *text, int size)
{
    char path[4096];
    snprintf(path, sizeof path, "%s/%s/%s", dir, name, file);
    FILE *f = fopen(path, "r");
    if (!f) return 0;
    if (!fgets(text, size, f)) text[0] = 0;
    fclose(f);
    text[strcspn(text, "\r\n")] = 0;
    return 1;
}

void *SetupDiGetClassDevs(const void *classGuid, const char *enumerator, int hwndParent, int flags)
{
    const char *root = getenv("SETUPAPI_USB_ROOT");
    struct dirent **names;
    char vid[16], pid[16], serial[200];
    if (!root) root = "/sys/bus/usb/devices";
    DeviceList *list = calloc(1, sizeof *list);
    int n = scandir(root, &names, NULL, alphasort);
    for (int i = 0; i < n; i++) {
        const char *name = names[i]->d_name;
        if (list->count < 100 && read_line(root, name, "idVendor", vid, sizeof vid) && read_line(root, name, "idProduct", pid, sizeof pid)) {
            if (!read_line(root, name, "serial", serial, sizeof serial)) snprintf(serial, sizeof serial, "%s", name);
            snprintf(list->ids[list->count++], 256, "USB\\VID_%04lX&PID_%04lX\\%s", strtoul(vid, NULL, 16), strtoul(pid, NULL, 16), serial);
        }
        free(names[i]);
    }
    if (n >= 0) free(names);
    return list;
}

int SetupDiEnumDeviceInfo(DeviceList *list, int memberIndex, SP_DEVINFO_DATA *data)
{
    if (data->cbSize != sizeof *data) {
        errno = 1784; /* ERROR_INVALID_USER_BUFFER */
        return 0;
    }
    if (memberIndex >= list->count) {
        errno = 259; /* ERROR_NO_MORE_ITEMS */
        return 0;
    }
    data->devInst = memberIndex;
    return 1;
}

int SetupDiGetDeviceInstanceId(DeviceList *list, SP_DEVINFO_DATA *data, char *buffer, int bufferSize, int *requiredSize)
{
    const char *id = list->ids[data->devInst];
    *requiredSize = strlen(id) + 1;
    if (bufferSize < *requiredSize) {
        errno = 122; /* ERROR_INSUFFICIENT_BUFFER */
        return 0;
    }
    strcpy(buffer, id);
    return 1;
}

int SetupDiDestroyDeviceInfoList(DeviceList *list)
{
    free(list);
    return 1;
}
