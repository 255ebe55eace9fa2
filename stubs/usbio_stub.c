/*
 * Stand-in for the Windows HID functions that ioCtl.vb calls (kernel32, hid.dll, setupapi.dll)
 * and for the USB I/O boards behind them. It is not the Windows API and no board's firmware:
 * it only lets ioCtl's own code run on a machine with neither. Built as libkernel32.so, with
 * libhid.so and libsetupapi.so linked to it, so that all three share one state.
 *
 * USBIO_STUB_DEVICES  boards as hex vendor:product pairs, comma-separated, read at the first
 *                     scan; unset: one board 1352:0110, empty: none.
 * USBIO_STUB_SIGNAL   text file, one sample a line, the 10-bit levels of channels 1, 2, ...;
 *                     read at each scan; unset: all levels 0.
 * USBIO_STUB_TRACE    file to which each request and answer report is appended as hex.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <errno.h>
#include <time.h>

#pragma pack(push, 1)
typedef struct { int32_t Data1; int16_t Data2, Data3; uint8_t Data4[8]; } GUID;
typedef struct { int32_t Size; int16_t VendorID, ProductID, VersionNumber; } HIDD_ATTRIBUTES;
typedef struct {
    int16_t Usage, UsagePage, InputReportByteLength, OutputReportByteLength, FeatureReportByteLength;
    int16_t Reserved[17];
    int16_t Counts[10];
} HIDP_CAPS;
typedef struct { int32_t cbSize; GUID InterfaceClassGuid; int32_t Flags; void *Reserved; } SP_DEVICE_INTERFACE_DATA;
#pragma pack(pop)

#define REPORT_LEN 65
#define MAX_BOARDS 16
#define HANDLE_BASE 0x100
#define CHANNELS 8

typedef struct {
    int vendor, product;
    uint8_t port[5];                    /* output latches of ports 1-4, read back as inputs */
    uint8_t property[63], serial[63];   /* blocks in reply bytes 1-62 */
    uint8_t pwm_period[63], pwm_duty[63], pwm_on;
    uint8_t osc[11];                    /* period in bytes 1-2, slots in bytes 3-10 */
    uint32_t count[2], in_count[2];
    uint8_t answer[REPORT_LEN];
    int pending;
} Board;

static Board boards[MAX_BOARDS];
static int board_count = -1;
static int (*signal_lines)[CHANNELS];
static int signal_count, signal_pos;

static void path_of(int i, char *path) { sprintf(path, "usbio-stub-%d", i); }

static Board *board_of(int handle)
{
    int i = handle - HANDLE_BASE;
    return i >= 0 && i < board_count ? &boards[i] : NULL;
}

static void trace(const uint8_t *report)
{
    const char *name = getenv("USBIO_STUB_TRACE");
    FILE *f;
    int i;
    if (!name || !(f = fopen(name, "a")))
        return;
    for (i = 0; i < REPORT_LEN; i++)
        fprintf(f, i ? " %02x" : "%02x", report[i]);
    fputc('\n', f);
    fclose(f);
}

static void read_devices(void)
{
    const char *list = getenv("USBIO_STUB_DEVICES");
    unsigned vendor, product;
    int used;
    board_count = 0;
    if (!list)
        list = "1352:0110";
    while (board_count < MAX_BOARDS && sscanf(list, " %x:%x%n", &vendor, &product, &used) == 2) {
        boards[board_count].vendor = (int)vendor;
        boards[board_count++].product = (int)product;
        list += used;
        if (*list++ != ',')
            break;
    }
}

static void read_signal(void)
{
    const char *name = getenv("USBIO_STUB_SIGNAL");
    char line[512], *p, *end;
    FILE *f;
    int c;
    free(signal_lines);
    signal_lines = NULL;
    signal_count = signal_pos = 0;
    if (!name || !(f = fopen(name, "r")))
        return;
    while (fgets(line, sizeof line, f)) {
        signal_lines = realloc(signal_lines, (signal_count + 1) * sizeof *signal_lines);
        memset(signal_lines[signal_count], 0, sizeof *signal_lines);
        for (c = 0, p = line; c < CHANNELS; c++, p = end) {
            long level = strtol(p, &end, 10);
            if (end == p)
                break;
            signal_lines[signal_count][c] = (int)level;
        }
        signal_count++;
    }
    fclose(f);
}

static int level(int channel)
{
    return signal_count && channel >= 1 && channel <= CHANNELS ? signal_lines[signal_pos][channel - 1] : 0;
}

static void next_sample(void)
{
    if (signal_count)
        signal_pos = (signal_pos + 1) % signal_count;
}

/* Port 1 pins 0 and 1 drive counters 1 and 2 while their property byte (15, 16) has IO_CNTR_ON. */
static void set_port(Board *b, int port, uint8_t data)
{
    uint8_t old;
    int n;
    if (port < 1 || port > 4)
        return;
    old = b->port[port];
    b->port[port] = data;
    for (n = 0; n < 2 && port == 1; n++) {
        uint8_t mode = b->property[15 + n], was = old & (1 << n), now = data & (1 << n);
        if (!(mode & 0x01) || was == now)
            continue;
        b->in_count[n]++;
        if ((mode & 0x02) ? !now : now)
            b->count[n]++;
    }
}

static void wait_ms(int ms)
{
    struct timespec left = { ms / 1000, (ms % 1000) * 1000000L };
    while (nanosleep(&left, &left) != 0 && errno == EINTR)
        ;
}

static void put_levels(Board *b, uint8_t *reply)
{
    memcpy(reply + 1, b->port + 1, 4);
}

static void apply_pairs(Board *b, const uint8_t *cmd)
{
    int k;
    for (k = 1; k + 1 <= 62; k += 2)
        set_port(b, cmd[k], cmd[k + 1]);
}

static int slot_size(uint8_t slot)
{
    return (slot & 0x80) ? 2 : (slot & 0x60) ? 1 : 0;
}

static int port_level(Board *b, int port)
{
    return port >= 1 && port <= 4 ? b->port[port] : 0;
}

/* As many whole samples as fit in 60 bytes, each slot by slot: AD10 two bytes, AD08 one, DI one. */
static void put_samples(Board *b, uint8_t *reply)
{
    int size = 0, i, n, at = 2;
    for (i = 3; i <= 10; i++)
        size += slot_size(b->osc[i]);
    for (n = size ? 60 / size : 0; n > 0; n--, next_sample()) {
        for (i = 3; i <= 10; i++) {
            uint8_t slot = b->osc[i];
            if (slot & 0x80) {
                reply[at++] = level(slot & 0x0F) & 0xFF;
                reply[at++] = level(slot & 0x0F) >> 8;
            } else if (slot & 0x40) {
                reply[at++] = level(slot & 0x0F) >> 2;
            } else if (slot & 0x20) {
                reply[at++] = port_level(b, slot & 0x0F);
            }
        }
    }
    reply[1] = at - 2;
}

static void put_u32(uint8_t *at, uint32_t value)
{
    int i;
    for (i = 0; i < 4; i++)
        at[i] = value >> (8 * i);
}

/* cmd[k] is ioCtl's sendData(k); reply[k] becomes its rcvData(k). */
static void answer(Board *b, const uint8_t *cmd, uint8_t *reply)
{
    int k, n;
    reply[0] = cmd[0];
    switch (cmd[0]) {
    case 0x21: apply_pairs(b, cmd); put_levels(b, reply); break;
    case 0x20: put_levels(b, reply); apply_pairs(b, cmd); break;
    case 0x22:
        for (k = 1; k + 3 <= 62; k += 4) {
            set_port(b, cmd[k], cmd[k + 1]);
            wait_ms(cmd[k + 2] + cmd[k + 3] * 256);
        }
        break;
    case 0x2A:
        for (k = 0; 3 + 3 * k <= 62; k++) {
            int channel = cmd[1 + 3 * k];
            if (channel >= 1 && channel <= CHANNELS) {
                reply[2 + 3 * k] = level(channel) & 0xFF;
                reply[3 + 3 * k] = level(channel) >> 8;
            }
        }
        next_sample();
        break;
    case 0x40: memcpy(b->pwm_period + 1, cmd + 1, 62); break;
    case 0x41: memcpy(b->pwm_duty + 1, cmd + 1, 62); break;
    case 0x42: b->pwm_on = cmd[1]; break;
    case 0x44: memcpy(b->osc + 1, cmd + 1, 10); break;
    case 0x45: put_samples(b, reply); break;
    case 0x4A:
        for (n = 0; n < 2; n++) {
            put_u32(reply + 1 + 8 * n, b->count[n]);
            put_u32(reply + 5 + 8 * n, b->in_count[n]);
        }
        break;
    case 0xF8: memcpy(reply + 1, b->property + 1, 62); break;
    case 0xF0: memcpy(reply + 1, b->serial + 1, 62); break;
    case 0xF9: memcpy(b->property + 1, cmd + 1, 62); break;
    case 0xF1: memcpy(b->serial + 1, cmd + 1, 62); break;
    default: reply[1] = 't';
    }
}

int CloseHandle(int handle)
{
    return board_of(handle) != NULL;
}

int CreateFileA(const char *name, int access, int share, void *security, int disposition, int flags, int template_file)
{
    char path[32];
    int i;
    for (i = 0; i < board_count; i++) {
        path_of(i, path);
        if (strcmp(name, path) == 0)
            return HANDLE_BASE + i;
    }
    return -1;
}

int WriteFile(int handle, const uint8_t *report, int length, int *written, int overlapped)
{
    Board *b = board_of(handle);
    *written = 0;
    if (!b || length < REPORT_LEN)
        return 0;
    trace(report);
    memset(b->answer, 0, REPORT_LEN);
    answer(b, report + 1, b->answer + 1);
    b->answer[64] = report[64];
    b->pending = 1;
    trace(b->answer);
    *written = length;
    return 1;
}

int ReadFile(int handle, uint8_t *report, int length, int *read, int overlapped)
{
    Board *b = board_of(handle);
    *read = 0;
    if (!b || length < REPORT_LEN)
        return 0;
    if (b->pending)
        memcpy(report, b->answer, REPORT_LEN);
    else
        memset(report, 0, REPORT_LEN);
    b->pending = 0;
    *read = REPORT_LEN;
    return 1;
}

void RtlMoveMemory(void *destination, const void *source, short length)
{
    memmove(destination, source, (size_t)length);
}

int HidD_GetHidGuid(GUID *guid)
{
    static const GUID hid = { 0x4D1E55B2, (int16_t)0xF16F, 0x11CF, { 0x88, 0xCB, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30 } };
    *guid = hid;
    return 1;
}

int HidD_GetAttributes(int handle, HIDD_ATTRIBUTES *attributes)
{
    Board *b = board_of(handle);
    if (!b)
        return 0;
    attributes->VendorID = (int16_t)b->vendor;
    attributes->ProductID = (int16_t)b->product;
    attributes->VersionNumber = 1;
    return 1;
}

int HidD_GetPreparsedData(int handle, int *preparsed)
{
    *preparsed = handle;
    return board_of(handle) != NULL;
}

int HidD_FreePreparsedData(int preparsed)
{
    return board_of(preparsed) != NULL;
}

int HidP_GetCaps(int preparsed, HIDP_CAPS *caps)
{
    memset(caps, 0, sizeof *caps);
    caps->InputReportByteLength = REPORT_LEN;
    caps->OutputReportByteLength = REPORT_LEN;
    return 0x00110000;  /* HIDP_STATUS_SUCCESS */
}

int SetupDiGetClassDevsA(const GUID *guid, const char *enumerator, int parent, int flags)
{
    if (board_count < 0)
        read_devices();
    read_signal();
    return 1;
}

int SetupDiDestroyDeviceInfoList(int set)
{
    return set == 1;
}

int SetupDiEnumDeviceInterfaces(int set, int info, const GUID *guid, int index, SP_DEVICE_INTERFACE_DATA *data)
{
    if (index < 0 || index >= board_count)
        return 0;
    data->InterfaceClassGuid = *guid;
    data->Flags = 1;
    data->Reserved = (void *)(intptr_t)(index + 1);
    return 1;
}

int SetupDiGetDeviceInterfaceDetailA(int set, const SP_DEVICE_INTERFACE_DATA *data, uint8_t *detail, int size, int *required, int info)
{
    char path[32];
    int need;
    path_of((int)(intptr_t)data->Reserved - 1, path);
    need = 4 + (int)strlen(path) + 1;
    if (required)
        *required = need;
    if (!detail || size < need)
        return 0;
    strcpy((char *)detail + 4, path);
    return 1;
}
