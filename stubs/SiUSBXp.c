/*
 * Stand-in for SiUSBXp.DLL, the DPC-11 USB bridge, and for the servo behind it, on machines
 * other than Windows. src/App.config maps "SiUSBXp.DLL" to this library with os="!windows".
 * Only the calls the program makes, with the sizes of modSiUSBXp's declares (Integer 32 bits,
 * Long 64 bits, ByRef a pointer).
 *
 * The servo starts in its application, where it takes only ":B". ":B" puts it in its bootloader
 * and answers "b". In the bootloader: ":I" answers the "E" frame that Check_Product_Info reads;
 * ":E" offset length (2 bytes each, little-endian) erases that range of its flash to FF and
 * answers "e"; ".:W" offset length data writes it and answers "w"; ":A" runs the application.
 * Settings (environment):
 *   SIUSBXP_FLASH           the file that holds its 64 KiB flash (default: SiUSBXp_flash.bin
 *                           in TMPDIR or /tmp); all FF while missing
 *   SIUSBXP_BOOTLOADER_ID   the bootloader ID that ":I" reports (default 2)
 *   SIUSBXP_SERVO=off       no servo on the line: the bytes written reach nothing
 *   SIUSBXP_BRIDGE=off      the DPC-11 is unplugged: SI_GetNumDevices reports no device
 *   SIUSBXP_DEVICES         how many bridges are attached (default 1); the DPC-11 is the last,
 *                           the others have another product string and no servo behind them
 * The last three are read on each call, so they take effect while the program runs.
 * An answer arrives once the command's bytes have crossed the line at the baud rate set and
 * the servo's own time has passed. Each command taken is logged on stderr, but for the
 * ":B" that the bootloader only answers, which Send EnterSign repeats without pause.
 */
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define SI_SUCCESS 0
#define SI_DEVICE_NOT_FOUND 0xFF
#define FLASH_SIZE 65536
#define RX_SIZE 4096
#define PENDING_SIZE 8192

static const char product[] = "valdania_bl_servo_interface_model_#_001";
static const char other_product[] = "other_usb_bridge";

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static int baud = 115200;
static double line_free;                   /* when the line to the servo is free, in us */
static double last_answer;                 /* answers leave the servo in order */
static unsigned char pending[PENDING_SIZE]; /* answer bytes on their way, with arrival times */
static double pending_at[PENDING_SIZE];
static int pending_head, pending_count;
static unsigned char rx[RX_SIZE];          /* the bridge's receive queue */
static int rx_head, rx_count;
static int in_bootloader;
static unsigned char cmd[7 + FLASH_SIZE];  /* the command being received */
static unsigned char flash[FLASH_SIZE];    /* as last read from its file */
static int cmd_len;

static int is_off(const char *name)
{
    const char *s = getenv(name);
    return s && strcmp(s, "off") == 0;
}

/* How many bridges are attached; the DPC-11 is the last, its handle the count. */
static int devices(void)
{
    const char *s = getenv("SIUSBXP_DEVICES");
    return is_off("SIUSBXP_BRIDGE") ? 0 : s && *s ? atoi(s) : 1;
}

static double now_us(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1e6 + t.tv_nsec / 1e3;
}

/* Moves the answer bytes that have arrived into the receive queue; a full queue drops them. */
static void deliver(void)
{
    double t = now_us();
    while (pending_count > 0 && pending_at[pending_head] <= t) {
        if (rx_count < RX_SIZE) rx[(rx_head + rx_count++) % RX_SIZE] = pending[pending_head];
        pending_head = (pending_head + 1) % PENDING_SIZE;
        pending_count--;
    }
}

static void answer(const unsigned char *a, int n, double cmd_end, int blocks)
{
    double t = cmd_end + 1000 + 20000.0 * blocks;
    if (t < last_answer) t = last_answer;
    last_answer = t;
    for (int i = 0; i < n && pending_count < PENDING_SIZE; i++) {
        int k = (pending_head + pending_count++) % PENDING_SIZE;
        pending[k] = a[i];
        pending_at[k] = t;
    }
}

static const char *flash_path(void)
{
    static char path[4096];
    const char *p = getenv("SIUSBXP_FLASH");
    if (p && *p) return p;
    const char *tmp = getenv("TMPDIR");
    snprintf(path, sizeof path, "%s/SiUSBXp_flash.bin", tmp && *tmp ? tmp : "/tmp");
    return path;
}

static void load_flash(void)
{
    memset(flash, 0xFF, FLASH_SIZE);
    FILE *f = fopen(flash_path(), "rb");
    if (f) {
        if (fread(flash, 1, FLASH_SIZE, f) == 0) memset(flash, 0xFF, FLASH_SIZE);
        fclose(f);
    }
}

static void save_flash(void)
{
    FILE *f = fopen(flash_path(), "wb");
    if (f) {
        fwrite(flash, 1, FLASH_SIZE, f);
        fclose(f);
    }
}

/* Erases (data NULL) or writes a range of the flash; returns the 1024-byte blocks touched. */
static int program_flash(int offset, int length, const unsigned char *data)
{
    load_flash();
    if (offset + length > FLASH_SIZE) length = FLASH_SIZE - offset;
    if (data) memcpy(flash + offset, data, length);
    else memset(flash + offset, 0xFF, length);
    save_flash();
    return (length + 1023) / 1024;
}

static void product_info(double cmd_end)
{
    unsigned char frame[25];
    const char *s = getenv("SIUSBXP_BOOTLOADER_ID");
    unsigned long id = s && *s ? strtoul(s, NULL, 0) : 2;
    unsigned char add = 0, xor1 = 0, xor2 = 0;
    int valid = 0;
    load_flash();
    frame[0] = 'S';
    memcpy(frame + 1, flash, 16);
    for (int i = 0; i < 16; i++) valid |= flash[i] != 0xFF;
    frame[17] = valid;
    frame[18] = id & 0xFF;
    frame[19] = (id >> 8) & 0xFF;
    frame[20] = (id >> 16) & 0xFF;
    for (int i = 0; i < 21; i++) {
        add += frame[i];
        xor1 ^= frame[i];
        xor2 ^= frame[i];
        xor2 = (unsigned char)(xor2 << 1 | xor2 >> 7);
    }
    frame[21] = add;
    frame[22] = xor1;
    frame[23] = xor2;
    frame[24] = 'E';
    answer(frame, 25, cmd_end, 0);
    fprintf(stderr, "servo: :I, bootloader ID %lu, app %s\n", id, valid ? "valid" : "not valid");
}

/* Acts on a whole command in cmd; in its application the servo takes only ":B". */
static void run_command(double cmd_end)
{
    char c = cmd[0] == '.' ? 'W' : cmd[1];
    int h = c == 'W' ? 3 : 2; /* where offset and length start */
    int offset = cmd[h] | cmd[h + 1] << 8, length = cmd[h + 2] | cmd[h + 3] << 8;
    if (c == 'B') {
        if (!in_bootloader) fprintf(stderr, "servo: :B, enters its bootloader\n");
        in_bootloader = 1;
        answer((const unsigned char *)"b", 1, cmd_end, 0);
    } else if (!in_bootloader) {
        return;
    } else if (c == 'I') {
        product_info(cmd_end);
    } else if (c == 'E') {
        fprintf(stderr, "servo: :E, erases %d bytes at %d\n", length, offset);
        answer((const unsigned char *)"e", 1, cmd_end, program_flash(offset, length, NULL));
    } else if (c == 'W') {
        fprintf(stderr, "servo: .:W, writes %d bytes at %d\n", length, offset);
        answer((const unsigned char *)"w", 1, cmd_end, program_flash(offset, length, cmd + 7));
    } else if (c == 'A') {
        fprintf(stderr, "servo: :A, leaves its bootloader and runs its application\n");
        in_bootloader = 0;
    }
}

/* The length a command has once its first bytes are known, 0 for no command. */
static int command_length(void)
{
    if (cmd[0] == ':') {
        if (cmd_len < 2) return 2;
        if (cmd[1] == 'B' || cmd[1] == 'I' || cmd[1] == 'A') return 2;
        return cmd[1] == 'E' ? 6 : 0;
    }
    if (cmd[0] != '.') return 0;
    if (cmd_len >= 2 && cmd[1] != ':') return 0;
    if (cmd_len >= 3 && cmd[2] != 'W') return 0;
    return cmd_len < 7 ? 7 : 7 + (cmd[5] | cmd[6] << 8);
}

/* The servo takes one byte that has crossed the line at time t. */
static void servo_receive(unsigned char b, double t)
{
    if (cmd_len == 0 && b != ':' && b != '.') return;
    cmd[cmd_len++] = b;
    int n = command_length();
    if (n == 0) {
        cmd_len = 0;
        if (b == ':' || b == '.') cmd[cmd_len++] = b;
    } else if (cmd_len == n) {
        run_command(t);
        cmd_len = 0;
    }
}

int SI_GetNumDevices(int32_t *NumDevices)
{
    *NumDevices = devices();
    return SI_SUCCESS;
}

int SI_GetProductString(int32_t DeviceNum, char *DeviceString, int32_t Options)
{
    if (DeviceNum < 0 || DeviceNum >= devices()) return SI_DEVICE_NOT_FOUND;
    if (DeviceNum == devices() - 1) memcpy(DeviceString, product, sizeof product);
    else memcpy(DeviceString, other_product, sizeof other_product);
    return SI_SUCCESS;
}

int SI_Open(int32_t DeviceNum, int32_t *cyHandle)
{
    if (DeviceNum < 0 || DeviceNum >= devices()) return SI_DEVICE_NOT_FOUND;
    *cyHandle = DeviceNum + 1;
    return SI_SUCCESS;
}

int SI_Close(int32_t cyHandle) { return SI_SUCCESS; }

int SI_SetBaudRate(int32_t cyHandle, int32_t dwBaudRate)
{
    pthread_mutex_lock(&lock);
    if (dwBaudRate > 0) baud = dwBaudRate;
    pthread_mutex_unlock(&lock);
    return SI_SUCCESS;
}

int SI_SetTimeouts(int32_t ReadTimeout, int32_t WriteTimeout) { return SI_SUCCESS; }

int SI_SetFlowControl(int32_t cyHandle, int32_t bCTS_MaskCode, int32_t bRTS_MaskCode,
                      int32_t bDTR_MaskCode, int32_t bDSRMaskCode, int32_t bDCD_MaskCode,
                      int32_t bFlowXonXoff)
{
    return SI_SUCCESS;
}

int SI_GetDLLVersion(int32_t *highVersion, int32_t *lowVersion)
{
    *highVersion = 1;
    *lowVersion = 0;
    return SI_SUCCESS;
}

int SI_Write(int32_t cyHandle, const unsigned char *lpBuffer, int32_t dwBytesToWrite,
             int32_t *lpdwBytesWritten, int32_t lpOverlapped)
{
    pthread_mutex_lock(&lock);
    deliver();
    double t = now_us();
    int servo = !is_off("SIUSBXP_SERVO") && cyHandle == devices();
    if (line_free < t) line_free = t;
    for (int i = 0; i < dwBytesToWrite; i++) {
        line_free += 10e6 / baud;
        if (servo) servo_receive(lpBuffer[i], line_free);
    }
    *lpdwBytesWritten = dwBytesToWrite;
    pthread_mutex_unlock(&lock);
    return SI_SUCCESS;
}

int SI_CheckRXQueue(int32_t cyHandle, int64_t *NumBytesInQueue, int32_t *QueueStatus)
{
    pthread_mutex_lock(&lock);
    deliver();
    *NumBytesInQueue = rx_count;
    *QueueStatus = rx_count > 0 ? 2 : 0;
    pthread_mutex_unlock(&lock);
    return SI_SUCCESS;
}

int SI_Read(int32_t cyHandle, unsigned char *lpBuffer, int32_t dwBytesToRead,
            int32_t *lpdwBytesReturned, int32_t lpOverlapped)
{
    pthread_mutex_lock(&lock);
    deliver();
    int n = 0;
    for (; n < dwBytesToRead && rx_count > 0; n++, rx_count--) {
        lpBuffer[n] = rx[rx_head];
        rx_head = (rx_head + 1) % RX_SIZE;
    }
    *lpdwBytesReturned = n;
    pthread_mutex_unlock(&lock);
    return SI_SUCCESS;
}

int SI_FlushBuffers(int32_t cyHandle, unsigned char FlushTransmit, unsigned char FlushReceive)
{
    pthread_mutex_lock(&lock);
    deliver();
    if (FlushReceive) rx_count = 0;
    pthread_mutex_unlock(&lock);
    return SI_SUCCESS;
}
