/* Stand-in for the VCI device with its two drivers, directlcvci.dll and lcvci32.dll: built as
 * libdirectlcvci.so and shipped again as liblcvci32.so.
 *
 * The device is connected only while the environment variable VCI_STATE names an existing state
 * file: plain text, a line per application with its version in hex ("LCVCI 100B", "STBOOT 0102",
 * "EOLTST 0100", and "ST 0201" for the slave processor). A state file not seen before is a device
 * just powered on: it runs LCVCI. Frames both ways are [0]=0x7E, [1..2]=the count of bytes from [3]
 * up to the checksum, [3]=4, [4]=protocol (0 main, 1 slave), [5]=command, data from [6], the last
 * byte a checksum. A frame whose count is wrong is dropped unanswered.
 *
 * The real images' layout is not known, so this stand-in has its own rule for versions after a
 * flash: a sector written at address 0 while Ez-FOS runs is a directory sector holding the image's
 * version in bytes 0-1 and its application's name from byte 2; the first sector written after
 * ERASE_FLASH while STBOOT runs holds the slave's version in bytes 0-1. A changed version is
 * written back to the state file. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

enum { FOS, LCVCI, STBOOT, EOLTST, ST, APPS };
static const char *apps[APPS] = { "Ez-FOS", "LCVCI", "STBOOT", "EOLTST", "ST" };
static unsigned versions[APPS];
static int running = LCVCI, erased;
static char state_path[4096];
static unsigned char ram[512];
static unsigned char replies[16][64];
static int reply_length[16], first, waiting;

static int app_named(const char *name)
{
    for (int i = 0; i < APPS; i++)
        if (!strcmp(apps[i], name)) return i;
    return -1;
}

static int connected(void)
{
    const char *path = getenv("VCI_STATE");
    char name[32];
    unsigned version;
    FILE *f = path ? fopen(path, "r") : NULL;
    if (!f) return 0;
    if (strcmp(path, state_path)) {
        snprintf(state_path, sizeof state_path, "%s", path);
        running = LCVCI;
        waiting = 0;
    }
    memset(versions, 0, sizeof versions);
    int app;
    while (fscanf(f, "%31s %x", name, &version) == 2)
        if ((app = app_named(name)) >= 0) versions[app] = version;
    fclose(f);
    return 1;
}

static void set_version(int app, const unsigned char *bytes)
{
    versions[app] = bytes[0] << 8 | bytes[1];
    FILE *f = fopen(state_path, "w");
    for (int i = LCVCI; i < APPS; i++) fprintf(f, "%s %04X\n", apps[i], versions[i]);
    fclose(f);
}

static unsigned char *reply(int protocol, int command, int length)
{
    int slot = (first + waiting++) % 16;
    unsigned char *r = replies[slot];
    memset(r, 0, sizeof replies[0]);
    r[0] = 0x7E;
    r[2] = length - 4;
    r[3] = 4;
    r[4] = protocol;
    r[5] = command;
    reply_length[slot] = length;
    return r;
}

/* CRC-16 of the sector RAM as Module1.UpdateRAMDataChecksum computes it. */
static unsigned ram_crc(int length)
{
    unsigned crc = 0;
    for (int i = 0; i < length; i++) {
        crc ^= ram[i] << 8;
        for (int bit = 0; bit < 8; bit++) crc = crc & 0x8000 ? crc << 1 ^ 0x1021 : crc << 1;
        crc &= 0xFFFF;
    }
    return crc;
}

unsigned char USB_Initialize_Hardware(void)
{
    return connected() ? 0 : 1;
}

unsigned char USB_Restore_Hardware(void)
{
    return 0;
}

unsigned char USB_Transmit_Message(int count, const unsigned char *m)
{
    unsigned char *r;
    unsigned crc;
    int app, offset, length;
    if ((m[1] << 8 | m[2]) != count - 4) return 0;
    switch (m[5]) {
    case 33: /* CHANGE_CHAN_ADD */
        if ((app = app_named((const char *)m + 6)) >= 0) running = app;
        break;
    case 11: /* READ_VERSION */
        app = m[4] == 1 ? ST : running;
        r = reply(m[4], 11, m[4] == 1 ? 11 : 12 + strlen(apps[app]));
        r[8] = versions[app] >> 8;
        r[9] = versions[app];
        if (m[4] != 1) strcpy((char *)r + 10, apps[app]);
        break;
    case 80: /* GET_STORAGE_INFO: 128 sectors of 512 bytes */
        r = reply(0, 80, 11);
        r[7] = 128;
        r[8] = 2;
        break;
    case 87: /* INIT_RAM */
        memset(ram, m[6], sizeof ram);
        break;
    case 0x53: /* WRITE_RAM */
        offset = m[6] << 8 | m[7];
        length = count - 9;
        if (offset + length <= (int)sizeof ram) memcpy(ram + offset, m + 8, length);
        r = reply(0, 0x53, 9);
        r[6] = length >> 8;
        r[7] = length;
        break;
    case 85: /* WRITE_SECTOR */
        length = m[11] << 8 | m[12];
        crc = ram_crc(length);
        r = reply(0, 88, 10);
        r[7] = crc >> 8;
        r[8] = crc;
        if (running == FOS && !(m[7] | m[8] | m[9] | m[10]) && (app = app_named((const char *)ram + 2)) >= 0)
            set_version(app, ram);
        else if (running == STBOOT && erased)
            set_version(ST, ram);
        erased = 0;
        break;
    case 81: /* ERASE_FLASH */
        erased = 1;
        break;
    }
    return 0;
}

unsigned char USB_Receive_Message(int *length, unsigned char *message)
{
    *length = 0;
    if (waiting) {
        unsigned char *r = replies[first], sum = 255;
        *length = reply_length[first];
        for (int i = 3; i < *length - 1; i++) sum -= r[i];
        r[*length - 1] = sum;
        memcpy(message, r, *length);
        first = (first + 1) % 16;
        waiting--;
    }
    return 0;
}

static void text64(char *buffer, const char *text)
{
    memset(buffer, ' ', 64);
    memcpy(buffer, text, strlen(text));
}

/* The VCI answers to the blank name, narrow text of spaces; any other name is no device here. */
unsigned PassThruOpen(const char *name, unsigned *deviceId)
{
    if (!connected() || !*name || name[strspn(name, " ")]) return 8; /* ERR_DEVICE_NOT_CONNECTED */
    *deviceId = 1;
    return 0;
}

unsigned PassThruReadVersion(unsigned deviceId, char *firmware, char *dll, char *api)
{
    unsigned v = versions[LCVCI];
    char text[32];
    snprintf(text, sizeof text, "%u.%u.%u.%u", v >> 12 & 15, v >> 8 & 15, v >> 4 & 15, v & 15);
    text64(firmware, text);
    text64(dll + 14, "1.0.0.0");
    text64(api, "04.04");
    return 0;
}

unsigned PassThruClose(unsigned deviceId)
{
    return 0;
}
