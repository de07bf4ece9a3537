/*
 * Stand-in for FTDI's D2XX driver (FTD2XX.DLL) and the USB GPS logger behind it, neither of which
 * exists here. It offers only the driver calls that src/D2XX.vb declares, and behind them one
 * simulated logger that reads the frames written to it (FF, length = total less 2, command,
 * data, XOR checksum of bytes 1 to the one before last) and answers as Calmeren expects, from
 * its own state. Settings, read from the environment when they are used:
 *   D2XX_STUB_DEVICES   devices attached (1); the logger is the last of them
 *   D2XX_STUB_SERIAL    the logger's serial number (TS755401)
 *   D2XX_STUB_FIRMWARE  firmware version, major.hundredths (6.01)
 *   D2XX_STUB_BATTERY   the raw battery byte (90)
 *   D2XX_STUB_RECORDS   a file of 34-byte record frames loaded into memory at each open (none)
 * Build: gcc -shared -fPIC -o libftd2xx.so ftd2xx.c
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

enum { FT_OK, FT_INVALID_HANDLE, FT_DEVICE_NOT_FOUND, FT_DEVICE_NOT_OPENED, FT_IO_ERROR,
       FT_INVALID_PARAMETER = 6, FT_INVALID_BAUD_RATE };
#define FT_LIST_NUMBER_ONLY 0x80000000u
#define FT_LIST_BY_INDEX 0x40000000u
#define FT_OPEN_BY_SERIAL_NUMBER 1u
#define HANDLE 1
#define RECORD 34
#define CAPACITY 16000
#define NAME_LENGTH 20

static int opened;
static unsigned char records[CAPACITY][RECORD];
static int record_count;
/* What was last set: the name, the time difference (0 hours), power mode and record mode. */
static unsigned char name[NAME_LENGTH] = "GPS LOGGER          ";
static unsigned char time_difference = 128, power_mode, interval = 1, wobble = 7, sensitivity = 20;
static int baud = 9600;
static unsigned char in[64];
static int in_length;
/* The reply: out_released bytes of it have arrived on the line, out_read of them were read. */
static unsigned char *out;
static int out_length, out_released, out_read;

static const char *setting(const char *key, const char *fallback)
{
    const char *value = getenv(key);
    return value && *value ? value : fallback;
}

static void send_bytes(const unsigned char *bytes, int count)
{
    if (count == 0)
        return;
    out = realloc(out, out_length + count);
    memcpy(out + out_length, bytes, count);
    out_length += count;
}

static unsigned char checksum(const unsigned char *frame, int length)
{
    unsigned char sum = 0;
    for (int i = 1; i < length - 1; i++)
        sum ^= frame[i];
    return sum;
}

/* Sends FF, length, command, data, checksum; with no data it is the 4-byte acknowledgement. */
static void reply(unsigned char command, const unsigned char *data, int count)
{
    unsigned char frame[64] = { 0xFF, (unsigned char)(count + 2), command };
    memcpy(frame + 3, data, count);
    frame[count + 3] = checksum(frame, count + 4);
    send_bytes(frame, count + 4);
}

static void answer(const unsigned char *frame, int length)
{
    unsigned char data[NAME_LENGTH];
    double firmware;
    time_t now;
    struct tm *utc;

    if (length < 4 || checksum(frame, length) != frame[length - 1]) {
        reply(0xA1, NULL, 0);
        return;
    }
    switch (frame[2]) {
    case 0x80:
        data[0] = record_count >> 7;
        data[1] = record_count & 127;
        reply(0x80, data, 2);
        break;
    case 0x81:
        send_bytes(records[0], record_count * RECORD);
        reply(0xA0, NULL, 0);
        break;
    case 0x82:
        record_count = 0;
        reply(0x82, NULL, 0);
        break;
    case 0x84:
        data[0] = atoi(setting("D2XX_STUB_BATTERY", "90"));
        reply(0x84, data, 1);
        break;
    case 0x85:
        time_difference = frame[3];
        reply(0x85, NULL, 0);
        break;
    case 0x86:
        reply(0x86, &time_difference, 1);
        break;
    case 0x87:
        power_mode = frame[3];
        reply(0x87, NULL, 0);
        break;
    case 0x88:
        reply(0x88, &power_mode, 1);
        break;
    case 0x8C:
        /* The current location is the last logged record, answering 8C. */
        if (record_count == 0) {
            reply(0xA1, NULL, 0);
            break;
        }
        reply(0x8C, records[record_count - 1] + 3, RECORD - 4);
        break;
    case 0x8D:
        now = time(NULL);
        utc = gmtime(&now);
        data[0] = 0;
        data[1] = utc->tm_year - 100;
        data[2] = utc->tm_mon + 1;
        data[3] = utc->tm_mday;
        data[4] = utc->tm_hour;
        data[5] = utc->tm_min;
        data[6] = utc->tm_sec;
        reply(0x8D, data, 7);
        break;
    case 0x8E:
        interval = frame[3];
        wobble = frame[4];
        sensitivity = frame[5];
        reply(0x8E, NULL, 0);
        break;
    case 0x8F:
        data[0] = interval;
        data[1] = wobble;
        data[2] = sensitivity;
        reply(0x8F, data, 3);
        break;
    case 0x90:
        memcpy(name, frame + 3, NAME_LENGTH);
        reply(0x90, NULL, 0);
        break;
    case 0x91:
        reply(0x91, name, NAME_LENGTH);
        break;
    case 0x92:
        firmware = atof(setting("D2XX_STUB_FIRMWARE", "6.01"));
        data[0] = (int)firmware;
        data[1] = (int)((firmware - (int)firmware) * 100 + 0.5);
        reply(0x92, data, 2);
        break;
    case 0xA0:
        reply(0xA0, NULL, 0);
        break;
    default:
        reply(0xA1, NULL, 0);
    }
}

static int load_records(void)
{
    const char *path = setting("D2XX_STUB_RECORDS", NULL);
    FILE *file;

    record_count = 0;
    if (!path)
        return FT_OK;
    if (!(file = fopen(path, "rb")))
        return FT_IO_ERROR;
    while (record_count < CAPACITY && fread(records[record_count], RECORD, 1, file) == 1)
        record_count++;
    fclose(file);
    return FT_OK;
}

static int bad(int handle)
{
    return !opened || handle != HANDLE;
}

int FT_ListDevices(void *arg1, void *arg2, unsigned int flags)
{
    unsigned int devices = atoi(setting("D2XX_STUB_DEVICES", "1"));
    unsigned int index = (unsigned int)(uintptr_t)arg1;

    if (flags & FT_LIST_NUMBER_ONLY) {
        *(unsigned int *)arg1 = devices;
        return FT_OK;
    }
    if (!(flags & FT_LIST_BY_INDEX))
        return FT_INVALID_PARAMETER;
    if (index >= devices)
        return FT_DEVICE_NOT_FOUND;
    if (index == devices - 1)
        strcpy(arg2, setting("D2XX_STUB_SERIAL", "TS755401"));
    else
        sprintf(arg2, "FT%06u", index + 1);
    return FT_OK;
}

int FT_OpenEx(const char *serial, unsigned int flags, int *handle)
{
    int status;

    if (flags != FT_OPEN_BY_SERIAL_NUMBER)
        return FT_INVALID_PARAMETER;
    if (atoi(setting("D2XX_STUB_DEVICES", "1")) < 1 || strcmp(serial, setting("D2XX_STUB_SERIAL", "TS755401")))
        return FT_DEVICE_NOT_FOUND;
    if (opened)
        return FT_DEVICE_NOT_OPENED;
    if ((status = load_records()) != FT_OK)
        return status;
    opened = 1;
    in_length = out_length = out_released = out_read = 0;
    *handle = HANDLE;
    return FT_OK;
}

int FT_Close(int handle)
{
    if (bad(handle))
        return FT_INVALID_HANDLE;
    opened = 0;
    return FT_OK;
}

int FT_Purge(int handle, unsigned int mask)
{
    if (bad(handle))
        return FT_INVALID_HANDLE;
    if (mask & 1)
        out_length = out_released = out_read = 0;
    if (mask & 2)
        in_length = 0;
    return FT_OK;
}

int FT_SetBaudRate(int handle, unsigned int rate)
{
    if (bad(handle))
        return FT_INVALID_HANDLE;
    if (rate < 300)
        return FT_INVALID_BAUD_RATE;
    baud = rate;
    return FT_OK;
}

int FT_SetDataCharacteristics(int handle, unsigned char length, unsigned char stop, unsigned char parity)
{
    return bad(handle) ? FT_INVALID_HANDLE : FT_OK;
}

int FT_SetFlowControl(int handle, unsigned short flow, unsigned char xon, unsigned char xoff)
{
    return bad(handle) ? FT_INVALID_HANDLE : FT_OK;
}

int FT_SetTimeouts(int handle, unsigned int read, unsigned int write)
{
    return bad(handle) ? FT_INVALID_HANDLE : FT_OK;
}

int FT_SetEventNotification(int handle, unsigned int mask, int event)
{
    return bad(handle) ? FT_INVALID_HANDLE : FT_OK;
}

/* Bytes before an FF are dropped; a frame is answered once its length byte is reached. */
int FT_Write(int handle, const unsigned char *buffer, unsigned int count, unsigned int *written)
{
    if (bad(handle))
        return FT_INVALID_HANDLE;
    for (unsigned int i = 0; i < count; i++) {
        if (in_length == 0 && buffer[i] != 0xFF)
            continue;
        in[in_length++] = buffer[i];
        if (in_length == 2 && (in[1] < 2 || in[1] + 2 > (int)sizeof in))
            in_length = 0;
        else if (in_length > 2 && in_length == in[1] + 2) {
            out_length = out_released = out_read = 0;
            answer(in, in_length);
            in_length = 0;
        }
    }
    *written = count;
    return FT_OK;
}

/* A reply arrives as a 10-bit-per-byte line at the baud rate carries it in 50 ms, one such chunk
   each time the last one has been read. */
int FT_GetStatus(int handle, unsigned int *rx, unsigned int *tx, unsigned int *events)
{
    int chunk = baud / 200;

    if (bad(handle))
        return FT_INVALID_HANDLE;
    if (out_read == out_released)
        out_released = out_released + chunk < out_length ? out_released + chunk : out_length;
    *rx = out_released - out_read;
    *tx = 0;
    *events = 0;
    return FT_OK;
}

int FT_Read(int handle, unsigned char *buffer, unsigned int count, unsigned int *read)
{
    unsigned int available;

    if (bad(handle))
        return FT_INVALID_HANDLE;
    available = out_released - out_read;
    *read = count < available ? count : available;
    memcpy(buffer, out + out_read, *read);
    out_read += *read;
    return FT_OK;
}
