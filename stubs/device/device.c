/* Stand-in for the device's OS libraries (coredll, cellcore) of the Windows Mobile terminal.
 * Only what imeiWindowsMobileDLL.DeviceInfo and tecladoNumericoIntermec.CN50KeyboardPlane call:
 * one TAPI line device whose identity comes from environment variables, and the keypad driver
 * "KBD1:" with its three input planes. Built as libcoredll.so and libcellcore.so. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

static const char *identity[5] = {
    "DEVICE_MANUFACTURER", "DEVICE_MODEL", "DEVICE_REVISION", "DEVICE_SERIAL_NUMBER", "DEVICE_SUBSCRIBER_ID"};

int lineInitializeEx(void **app, void *inst, void *cb, const char *name, int *devs, int *ver, void *params)
{
    *app = (void *)1;
    *devs = 1;
    return 0;
}

int lineNegotiateAPIVersion(void *app, int dev, int low, int high, int *ver, void *ext[4])
{
    if (dev != 0) return -1;
    *ver = high;
    memset(ext, 0, 4 * sizeof(void *));
    return 0;
}

int lineOpen(void *app, int dev, void **line, int ver, int extver, void *inst, int priv, int media, void *params)
{
    if (dev != 0) return -1;
    *line = (void *)1;
    return 0;
}

/* Decodes UTF-8 into null-terminated UTF-16; returns the bytes written, or needed when out is NULL. */
static int utf16(const char *s, uint8_t *out)
{
    int n = 0;
    while (*s) {
        unsigned c = (uint8_t)*s++;
        if (c >= 0xE0 && s[0] && s[1]) { c = ((c & 0x0F) << 12) | ((s[0] & 0x3F) << 6) | (s[1] & 0x3F); s += 2; }
        else if (c >= 0xC0 && s[0]) { c = ((c & 0x1F) << 6) | (s[0] & 0x3F); s += 1; }
        if (out) { out[n] = c & 0xFF; out[n + 1] = c >> 8; }
        n += 2;
    }
    if (out) { out[n] = 0; out[n + 1] = 0; }
    return n + 2;
}

/* LINEGENERALINFO: total, needed and used size, then a size/offset pair for each identity string. */
int lineGetGeneralInfo(void *line, uint8_t *buf)
{
    int32_t *head = (int32_t *)buf;
    int32_t total = head[0], needed = 13 * 4, used = 13 * 4;
    for (int i = 0; i < 5; i++) {
        const char *v = getenv(identity[i]);
        if (v) needed += utf16(v, NULL);
    }
    for (int i = 0; i < 5; i++) {
        const char *v = getenv(identity[i]);
        int size = v ? utf16(v, NULL) : 0;
        head[3 + 2 * i] = 0;
        head[4 + 2 * i] = 0;
        if (size == 0 || needed > total) continue;
        utf16(v, buf + used);
        head[3 + 2 * i] = size;
        head[4 + 2 * i] = used;
        used += size;
    }
    head[1] = needed;
    head[2] = used;
    return 0;
}

int lineClose(void *line) { return 0; }
int lineShutdown(void *app) { return 0; }

#define KEYPAD_HANDLE 7
#define IOCTL_SET_VK_KEYDOWN 0x00220400
#define IOCTL_SET_VK_KEYUP 0x00220404
#define IOCTL_KPD_GET_INPUT_PLANE 0x00222008
#define VK_FN 153

static int plane = 0, fn_down = 0;

int CreateFile(const char *name, unsigned access, unsigned share, void *sec, unsigned disp, unsigned flags, void *tmpl)
{
    return strcmp(name, "KBD1:") == 0 ? KEYPAD_HANDLE : -1;
}

int DeviceIoControl(int dev, int code, uint8_t *in, int in_size, uint8_t *out, int out_size, int *returned, void *ov)
{
    if (dev != KEYPAD_HANDLE) return 0;
    *returned = 0;
    switch (code) {
    case IOCTL_KPD_GET_INPUT_PLANE:
        if (out_size < 1) return 0;
        out[0] = (uint8_t)plane;
        *returned = 1;
        return 1;
    case IOCTL_SET_VK_KEYDOWN:
        if (in_size >= 1 && in[0] == VK_FN) fn_down = 1;
        return 1;
    case IOCTL_SET_VK_KEYUP:
        if (in_size >= 1 && in[0] == VK_FN && fn_down) { fn_down = 0; plane = (plane + 1) % 3; }
        return 1;
    }
    return 0;
}

int CloseHandle(int handle) { return handle == KEYPAD_HANDLE; }
