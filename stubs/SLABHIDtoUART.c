/*
 * Stand-in, written for this project's tests and trials, for the Silicon Labs HID-to-UART library
 * (SLABHIDtoUART.dll, a Windows DLL) and for the meter behind the bridge. Built as
 * libSLABHIDtoUART.so it answers SiliconLabHIDConnection's HidUart_* calls; built with
 * -DPTY_SERVER as meter-pty it serves the same simulated meter on a pseudo-terminal.
 *
 * The meter is read from the file that TELDALOR_METER_FILE names, a line each:
 *   model 4222                 its model number
 *   vid 10C4 / pid EA80        its USB IDs (these are the defaults)
 *   A5 18 07 09 78 50 48 00    a record, the 8 bytes that the meter classes decode, oldest first
 * With no file there is no device. While the process runs the meter keeps its memory (model word
 * at 0x02, count at 0x3A, newest slot at 0x3C, oldest at 0x3E, records from 0x0400 in 8-byte
 * slots) and its clock as state. A 3018 answers only the memory protocol; every other model the
 * checksummed commands of AbstractMeter, and a 4255 reports its count less one (65535 for none).
 */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define MAX_RECORDS 351
#define SLOTS MAX_RECORDS /* slots 0 to 350, the ring that Td3018_527 reads */
#define A_MODEL 0x02
#define A_COUNT 0x3a
#define A_NEWEST 0x3c
#define A_OLDEST 0x3e
#define A_RECORDS 0x400

#define HID_UART_SUCCESS 0x00
#define HID_UART_DEVICE_NOT_FOUND 0x01
#define HID_UART_INVALID_HANDLE 0x02
#define HID_UART_READ_TIMED_OUT 0x12

static char path[4096];
static int model, in_len, out_len, out_pos, opened;
static unsigned vid, pid;
static time_t clock_offset;
static unsigned char mem[A_RECORDS + SLOTS * 8], in[8], out[8];

static unsigned word(unsigned a) { return mem[a] | mem[a + 1] << 8; }

static void set_word(unsigned a, unsigned value)
{
    mem[a] = value & 0xff;
    mem[a + 1] = value >> 8 & 0xff;
}

static void add_record(const unsigned char *record)
{
    unsigned count = word(A_COUNT), newest = count ? (word(A_NEWEST) + 1) % SLOTS : 0;

    memcpy(mem + A_RECORDS + newest * 8, record, 8);
    /* once the ring has wrapped, the oldest record is the one after the newest */
    set_word(A_OLDEST, count && (newest == 0 || word(A_OLDEST) != 0) ? (newest + 1) % SLOTS : 0);
    set_word(A_NEWEST, newest);
    set_word(A_COUNT, count < MAX_RECORDS ? count + 1 : count);
}

/* Loads the meter when TELDALOR_METER_FILE names another file; says whether there is one. */
static int meter_present(void)
{
    const char *name = getenv("TELDALOR_METER_FILE");
    char line[256];
    unsigned char r[8];
    FILE *file;

    if (!name || !*name)
        return 0;
    if (strcmp(name, path) == 0)
        return 1;
    if (!(file = fopen(name, "r")))
        return 0;
    snprintf(path, sizeof path, "%s", name);
    memset(mem, 0, sizeof mem);
    model = in_len = out_len = out_pos = 0;
    vid = 0x10c4;
    pid = 0xea80;
    clock_offset = 0;
    while (fgets(line, sizeof line, file))
        if (sscanf(line, " model %d", &model) != 1 && sscanf(line, " vid %x", &vid) != 1 && sscanf(line, " pid %x", &pid) != 1
            && sscanf(line, " %2hhx %2hhx %2hhx %2hhx %2hhx %2hhx %2hhx %2hhx", r, r + 1, r + 2, r + 3, r + 4, r + 5, r + 6, r + 7) == 8)
            add_record(r);
    fclose(file);
    set_word(A_MODEL, model);
    return 1;
}

static unsigned char sum(const unsigned char *bytes, int length)
{
    unsigned total = 0;
    while (length--)
        total += *bytes++;
    return total & 0xff;
}

/* Date and time as a record's first four bytes hold them. */
static void put_time(unsigned char *d, time_t t)
{
    struct tm tm;
    localtime_r(&t, &tm);
    d[0] = tm.tm_mday | (tm.tm_mon + 1) << 5;
    d[1] = (tm.tm_mon + 1) >> 3 | (tm.tm_year - 100) << 1;
    d[2] = tm.tm_min;
    d[3] = tm.tm_hour;
}

static time_t get_time(const unsigned char *d)
{
    struct tm tm = { 0 };
    tm.tm_mday = d[0] & 0x1f;
    tm.tm_mon = (d[0] >> 5 | (d[1] & 1) << 3) - 1;
    tm.tm_year = (d[1] >> 1) + 100;
    tm.tm_min = d[2] & 0x3f;
    tm.tm_hour = d[3] & 0x1f;
    tm.tm_isdst = -1;
    return mktime(&tm);
}

/* 51 cmd d0 d1 d2 d3 A3 sum, answered in the same form; d0 d1 carry a record index. */
static void command(void)
{
    unsigned count = word(A_COUNT), index = in[2] | in[3] << 8;
    unsigned char *d = out + 2, *record = mem + A_RECORDS + (word(A_NEWEST) + SLOTS - index % SLOTS) % SLOTS * 8;

    memcpy(out, in, 8);
    switch (in[1]) {
    case 0x24: /* model number */
        d[0] = model & 0xff;
        d[1] = model >> 8;
        break;
    case 0x2b: /* record count */
        if (model == 4255)
            count = count ? count - 1 : 0xffff;
        d[0] = count & 0xff;
        d[1] = count >> 8;
        break;
    case 0x25: /* a record's date and time */
    case 0x26: /* its values */
        if (index >= count)
            return;
        memcpy(d, record + (in[1] == 0x26 ? 4 : 0), 4);
        break;
    case 0x23: /* clock */
        put_time(d, time(NULL) + clock_offset);
        break;
    case 0x33: /* set clock */
        clock_offset = get_time(d) - time(NULL);
        break;
    case 0x52: /* clear */
        set_word(A_COUNT, 0);
        set_word(A_NEWEST, 0xffff);
        set_word(A_OLDEST, 0xffff);
        break;
    default:
        return;
    }
    out[7] = sum(out, 7);
    out_len = 8;
}

/* Memory protocol: 51 22 lo hi 00 00 A3 reads the word at hi:lo into bytes 4 and 5 of the echo;
   51 32 lo hi w0 w1 A3 writes it. */
static void memory(void)
{
    unsigned a = in[2] | in[3] << 8;

    if (a + 1 >= sizeof mem || (in[1] != 0x22 && in[1] != 0x32))
        return;
    if (in[1] == 0x32)
        set_word(a, in[4] | in[5] << 8);
    memcpy(out, in, 7);
    out[4] = mem[a];
    out[5] = mem[a + 1];
    out_len = 7;
}

static void receive(unsigned char b)
{
    int frame = model == 3018 ? 7 : 8;

    if (in_len == 0 && b != 0x51) /* waits for the start of a frame */
        return;
    in[in_len++] = b;
    if (in_len < frame)
        return;
    in_len = out_len = out_pos = 0;
    if (in[6] != 0xa3)
        return;
    if (frame == 7)
        memory();
    else if (in[7] == sum(in, 7))
        command();
}

static int matches(uint16_t v, uint16_t p) { return meter_present() && v == vid && p == pid; }

static int check(void *device) { return device == &opened && opened ? HID_UART_SUCCESS : HID_UART_INVALID_HANDLE; }

int HidUart_GetNumDevices(uint32_t *numDevices, uint16_t v, uint16_t p)
{
    *numDevices = matches(v, p);
    return HID_UART_SUCCESS;
}

int HidUart_Open(void **device, uint32_t deviceNum, uint16_t v, uint16_t p)
{
    if (deviceNum != 0 || !matches(v, p))
        return HID_UART_DEVICE_NOT_FOUND;
    in_len = out_len = out_pos = 0;
    opened = 1;
    *device = &opened;
    return HID_UART_SUCCESS;
}

int HidUart_Close(void *device)
{
    int status = check(device);
    opened = 0;
    return status;
}

int HidUart_SetUartConfig(void *device, uint32_t baudRate, uint8_t dataBits, uint8_t parity, uint8_t stopBits, uint8_t flowControl)
{
    return check(device);
}

int HidUart_SetTimeouts(void *device, uint32_t readTimeout, uint32_t writeTimeout) { return check(device); }

int HidUart_Write(void *device, const unsigned char *buffer, uint32_t numBytesToWrite, uint32_t *numBytesWritten)
{
    uint32_t i;
    if (check(device) != HID_UART_SUCCESS)
        return HID_UART_INVALID_HANDLE;
    for (i = 0; i < numBytesToWrite; i++)
        receive(buffer[i]);
    *numBytesWritten = numBytesToWrite;
    return HID_UART_SUCCESS;
}

/* A reply is complete as soon as its command is: what is missing now would never come. */
int HidUart_Read(void *device, unsigned char *buffer, uint32_t numBytesToRead, uint32_t *numBytesRead)
{
    if (check(device) != HID_UART_SUCCESS)
        return HID_UART_INVALID_HANDLE;
    for (*numBytesRead = 0; *numBytesRead < numBytesToRead && out_pos < out_len; )
        buffer[(*numBytesRead)++] = out[out_pos++];
    return *numBytesRead == numBytesToRead ? HID_UART_SUCCESS : HID_UART_READ_TIMED_OUT;
}

#ifdef PTY_SERVER
#include <fcntl.h>
#include <termios.h>
#include <unistd.h>

/* meter-pty LINK: serves the meter on a pseudo-terminal, which LINK (for example COM7) names. */
int main(int argc, char **argv)
{
    int master = posix_openpt(O_RDWR | O_NOCTTY), slave;
    struct termios raw;
    unsigned char b;

    if (argc != 2 || master < 0 || grantpt(master) || unlockpt(master) || !meter_present())
        return 1;
    slave = open(ptsname(master), O_RDWR | O_NOCTTY); /* kept open, so the pty outlives each client */
    tcgetattr(slave, &raw);
    cfmakeraw(&raw);
    tcsetattr(slave, TCSANOW, &raw);
    unlink(argv[1]);
    if (symlink(ptsname(master), argv[1]))
        return 1;
    while (read(master, &b, 1) == 1) {
        receive(b);
        if (out_len && write(master, out, out_len) == out_len)
            out_len = 0;
    }
    return 0;
}
#endif
