/*
 * Stand-in for the C-7000 meter and its USB library SkCommIo.dll, built with gcc so that
 * C7000_SDK.dll runs off Windows. It also stands in for kernel32's RtlMoveMemory, which the SDK
 * takes from Windows, and for the Windows device-manager calls (setupapi, cfgmgr32) that the
 * companion's USB probe makes. No real meter or driver is behind it.
 *
 * The meter it stands for is read from the key=value file named by C7000_STANDIN_METER at every
 * command, so it can change while a program runs. Keys (defaults in brackets):
 *   connected [1]  model [C-7000]  firmware [25]  state [idle|outofrange|dark|hwerror]
 *   ring [low|unpositioned|cal|high]  measuring_ms [1500]  usb [ready|missing|problem|absent]
 *   lux [500]  cct [6504]  duv [0.0032]  x [0.3127]  y [0.3290]  ra [97]  ri [ra; one value or
 *   15 comma-separated]  dwl [482]  purity [1.5]  ppfd [9.2]  rf [96]  rg [101]  ssit [74]
 *   ssid [89]  tlci [97]  ssi1, ssi2, tlmf [no data unless given]
 * X, Y, Z, u', v' and foot-candles are derived from x, y and lux; both spectra are a Planck curve
 * at the CCT scaled with the lux; the TM-30 hue bins are a circle scaled by Rg.
 */
#include <errno.h>
#include <math.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define STATUS_SUCCESS 0
#define STATUS_NO_DEVICE 0x20210002
#define ACK 0x06
#define NAK 0x15
#define NR_LENGTH 2380
#define NE_LENGTH 385

typedef struct {
    int connected, firmware, state, ring, measuring_ms, usb;
    char model[64];
    double lux, cct, duv, x, y, ra, ri[15], dwl, purity, ppfd, rf, rg, ssit, ssid, ssi1, ssi2, tlci, tlmf;
    int has_ssi1, has_ssi2, has_tlmf;
} meter_t;

enum { STATE_IDLE, STATE_OUT_OF_RANGE, STATE_DARK, STATE_HW_ERROR };
enum { USB_READY, USB_MISSING, USB_PROBLEM, USB_ABSENT };

/* What the meter keeps between commands of one process. */
static int remote_mode, view_angle, measuring_mode, exposure, shutter = 1, method;
static double measuring_since = -1;
static unsigned char pending[2][4160];
static int pending_length[2], pending_count;

static double now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000.0 + t.tv_nsec / 1e6;
}

static int pick(const char *value, const char *const *words, int count, int fallback)
{
    for (int i = 0; i < count; i++)
        if (strcmp(value, words[i]) == 0) return i;
    return fallback;
}

static void read_meter(meter_t *m)
{
    static const char *const states[] = {"idle", "outofrange", "dark", "hwerror"};
    static const char *const rings[] = {"unpositioned", "cal", "low", "high"};
    static const char *const usbs[] = {"ready", "missing", "problem", "absent"};
    int ri_given = 0;
    memset(m, 0, sizeof *m);
    m->connected = 1; m->firmware = 25; m->ring = 2; m->measuring_ms = 1500;
    strcpy(m->model, "C-7000");
    m->lux = 500; m->cct = 6504; m->duv = 0.0032; m->x = 0.3127; m->y = 0.3290; m->ra = 97;
    m->dwl = 482; m->purity = 1.5; m->ppfd = 9.2; m->rf = 96; m->rg = 101; m->ssit = 74; m->ssid = 89; m->tlci = 97;

    const char *path = getenv("C7000_STANDIN_METER");
    FILE *file = path ? fopen(path, "r") : NULL;
    char line[512];
    while (file && fgets(line, sizeof line, file)) {
        char *eq = strchr(line, '=');
        if (line[0] == '#' || !eq) continue;
        *eq = 0;
        char *key = line, *value = eq + 1;
        value[strcspn(value, "\r\n")] = 0;
        while (*value == ' ') value++;
        key[strcspn(key, " ")] = 0;
        double number = atof(value);
        if (!strcmp(key, "connected")) m->connected = atoi(value);
        else if (!strcmp(key, "model")) snprintf(m->model, sizeof m->model, "%s", value);
        else if (!strcmp(key, "firmware")) m->firmware = atoi(value);
        else if (!strcmp(key, "state")) m->state = pick(value, states, 4, STATE_IDLE);
        else if (!strcmp(key, "ring")) m->ring = pick(value, rings, 4, 2);
        else if (!strcmp(key, "measuring_ms")) m->measuring_ms = atoi(value);
        else if (!strcmp(key, "usb")) m->usb = pick(value, usbs, 4, USB_READY);
        else if (!strcmp(key, "lux")) m->lux = number;
        else if (!strcmp(key, "cct")) m->cct = number;
        else if (!strcmp(key, "duv")) m->duv = number;
        else if (!strcmp(key, "x")) m->x = number;
        else if (!strcmp(key, "y")) m->y = number;
        else if (!strcmp(key, "ra")) m->ra = number;
        else if (!strcmp(key, "dwl")) m->dwl = number;
        else if (!strcmp(key, "purity")) m->purity = number;
        else if (!strcmp(key, "ppfd")) m->ppfd = number;
        else if (!strcmp(key, "rf")) m->rf = number;
        else if (!strcmp(key, "rg")) m->rg = number;
        else if (!strcmp(key, "ssit")) m->ssit = number;
        else if (!strcmp(key, "ssid")) m->ssid = number;
        else if (!strcmp(key, "tlci")) m->tlci = number;
        else if (!strcmp(key, "ssi1")) { m->ssi1 = number; m->has_ssi1 = 1; }
        else if (!strcmp(key, "ssi2")) { m->ssi2 = number; m->has_ssi2 = 1; }
        else if (!strcmp(key, "tlmf")) { m->tlmf = number; m->has_tlmf = 1; }
        else if (!strcmp(key, "ri")) {
            char *part = value;
            for (int i = 0; i < 15; i++) {
                m->ri[i] = atof(part);
                char *comma = strchr(part, ',');
                if (comma) part = comma + 1;
            }
            ri_given = 1;
        }
    }
    if (file) fclose(file);
    for (int i = 0; !ri_given && i < 15; i++) m->ri[i] = m->ra;
    if (!m->connected) remote_mode = 0; /* a meter that went away comes back out of remote mode */
}

/* Values travel most significant byte first. */
static void put_float(unsigned char *buffer, int offset, double value)
{
    float f = (float)value;
    uint32_t bits;
    memcpy(&bits, &f, 4);
    for (int i = 0; i < 4; i++) buffer[offset + i] = (unsigned char)(bits >> (24 - 8 * i));
}

static void put_double(unsigned char *buffer, int offset, double value)
{
    uint64_t bits;
    memcpy(&bits, &value, 8);
    for (int i = 0; i < 8; i++) buffer[offset + i] = (unsigned char)(bits >> (56 - 8 * i));
}

static double planck(double nanometers, double kelvin)
{
    double metres = nanometers * 1e-9;
    return 1.0 / (pow(metres, 5) * (exp(1.4387769e-2 / (metres * kelvin)) - 1.0));
}

static double spectrum(const meter_t *m, double nanometers)
{
    return m->lux * 1e-3 * planck(nanometers, m->cct) / planck(555, m->cct);
}

static int measuring(const meter_t *m)
{
    return measuring_since >= 0 && now_ms() - measuring_since < m->measuring_ms;
}

static void queue(const unsigned char *bytes, int length)
{
    memcpy(pending[pending_count], bytes, length);
    pending_length[pending_count++] = length;
}

static void nak(char digit)
{
    unsigned char reply[2] = {NAK, (unsigned char)digit};
    queue(reply, 2);
}

static void respond(const meter_t *m, const char *command, unsigned char *reply, int length)
{
    static const unsigned char ack[2] = {ACK, '0'};
    unsigned char sta1 = 0x40, sta2 = 0;
    if (m->state == STATE_HW_ERROR) sta1 = 0x10;
    else if (measuring(m)) { sta1 = 0x01; sta2 = 0x08; }
    else if (m->state == STATE_DARK) { sta1 = 0x01; sta2 = 0x04; }
    else if (m->state == STATE_OUT_OF_RANGE) sta1 = 0x08;
    if (remote_mode) sta1 |= 0x02;
    reply[0] = (unsigned char)command[0];
    reply[1] = (unsigned char)command[1];
    reply[2] = sta1;
    reply[3] = sta2;
    reply[4] = (unsigned char)(m->ring << 5);
    queue(ack, 2);
    queue(reply, length);
}

static int text_reply(const meter_t *m, const char *command, const char *text)
{
    unsigned char reply[64] = {0};
    int length = 5 + (int)strlen(text);
    memcpy(reply + 5, text, strlen(text));
    respond(m, command, reply, length);
    return STATUS_SUCCESS;
}

static void measurement_reply(const meter_t *m, const char *command)
{
    unsigned char reply[NR_LENGTH] = {0};
    double Y = m->lux, X = m->x / m->y * Y, Z = (1 - m->x - m->y) / m->y * Y;
    double denominator = -2 * m->x + 12 * m->y + 3;
    put_float(reply, 0x32, m->cct);
    put_float(reply, 0x37, m->duv);
    put_float(reply, 0x10F, m->lux);
    put_float(reply, 0x114, m->lux / 10.764);
    put_double(reply, 0x119, X);
    put_double(reply, 0x122, Y);
    put_double(reply, 0x12B, Z);
    put_float(reply, 0x134, m->x);
    put_float(reply, 0x139, m->y);
    put_float(reply, 0x148, 4 * m->x / denominator);
    put_float(reply, 0x14D, 9 * m->y / denominator);
    put_float(reply, 0x152, m->dwl);
    put_float(reply, 0x157, m->purity);
    put_float(reply, 0x15C, m->ra);
    for (int i = 0; i < 15; i++) put_float(reply, 0x161 + i * 5, m->ri[i]);
    for (int i = 0; i < 81; i++) put_float(reply, 0x1AC + i * 4, spectrum(m, 380 + 5 * i));
    for (int i = 0; i < 401; i++) put_float(reply, 0x2F1 + i * 4, spectrum(m, 380 + i));
    put_float(reply, 0x948, m->ppfd);
    respond(m, command, reply, NR_LENGTH);
}

static void extended_reply(const meter_t *m, const char *command)
{
    unsigned char reply[NE_LENGTH] = {0};
    put_float(reply, 0x5, m->rf);
    put_float(reply, 0xA, m->rg);
    for (int i = 0; i < 16; i++) {
        double angle = (i + 0.5) * 2 * M_PI / 16;
        put_float(reply, i * 0x14 + 0xF, cos(angle));
        put_float(reply, i * 0x14 + 0x14, sin(angle));
        put_float(reply, i * 0x14 + 0x19, cos(angle) * m->rg / 100);
        put_float(reply, i * 0x14 + 0x1E, sin(angle) * m->rg / 100);
    }
    put_float(reply, 0x14F, m->ssit);
    put_float(reply, 0x154, m->ssid);
    reply[0x159] = m->has_ssi1 ? '1' : '0';
    put_float(reply, 0x15B, m->ssi1);
    reply[0x160] = m->has_ssi2 ? '1' : '0';
    put_float(reply, 0x162, m->ssi2);
    put_float(reply, 0x167, m->tlci);
    reply[0x16C] = m->has_tlmf ? '1' : '0';
    put_float(reply, 0x16E, m->tlmf);
    respond(m, command, reply, NE_LENGTH);
}

int SkCommIo_OpenDevice(int *handle, int *target_driver)
{
    meter_t m;
    (void)target_driver;
    read_meter(&m);
    if (!m.connected) return STATUS_NO_DEVICE;
    *handle = 1;
    pending_count = 0;
    return STATUS_SUCCESS;
}

int SkCommIo_CloseDevice(int handle)
{
    (void)handle;
    pending_count = 0;
    return STATUS_SUCCESS;
}

int SkCommIo_SendData(int handle, unsigned char *buffer, int *length, int timeout)
{
    char command[80] = {0}, text[32];
    meter_t m;
    (void)timeout;
    read_meter(&m);
    if (!m.connected || handle != 1) return STATUS_NO_DEVICE;
    memcpy(command, buffer, *length < 79 ? *length : 79);
    pending_count = 0;

    if (!strcmp(command, "MN")) return text_reply(&m, command, m.model);
    if (!strcmp(command, "FV")) {
        snprintf(text, sizeof text, "MAIN VER%02d", m.firmware % 100);
        return text_reply(&m, command, text);
    }
    if (!strcmp(command, "ST")) return text_reply(&m, command, "");
    if (!strcmp(command, "RT0") || !strcmp(command, "RT1")) {
        remote_mode = command[2] == '1';
        return text_reply(&m, command, "");
    }
    if (!strncmp(command, "SC", 2) && m.firmware < 25) { nak('4'); return STATUS_SUCCESS; }
    struct { const char *name; int *value; } settings[] = {
        {"AG", &view_angle}, {"MM", &measuring_mode}, {"AM", &exposure}, {"SC", &method}};
    for (int i = 0; i < 4; i++) {
        if (strncmp(command, settings[i].name, 2) != 0) continue;
        if (command[2] == 'w' && command[3] == ',') *settings[i].value = atoi(command + 4);
        else if (command[2] != 'r') break;
        snprintf(text, sizeof text, i == 3 ? "%d,00000" : "%d", *settings[i].value);
        return text_reply(&m, command, command[2] == 'r' ? text : "");
    }
    if (!strcmp(command, "SSr")) {
        snprintf(text, sizeof text, "0,%02d", shutter);
        return text_reply(&m, command, text);
    }
    if (!strncmp(command, "SSw,0,", 6)) {
        shutter = atoi(command + 6);
        return text_reply(&m, command, "");
    }
    if (!strcmp(command, "RM0")) {
        measuring_since = now_ms();
        return text_reply(&m, command, "");
    }
    if (!strcmp(command, "RM1")) {
        measuring_since = -1;
        return text_reply(&m, command, "");
    }
    if (!strcmp(command, "NR")) { measurement_reply(&m, command); return STATUS_SUCCESS; }
    if (!strcmp(command, "NE") && m.firmware >= 25) { extended_reply(&m, command); return STATUS_SUCCESS; }
    nak('1');
    return STATUS_SUCCESS;
}

int SkCommIo_RecvData(int handle, unsigned char *buffer, int *length, int timeout)
{
    meter_t m;
    (void)timeout;
    read_meter(&m);
    if (!m.connected || handle != 1) return STATUS_NO_DEVICE;
    if (pending_count == 0) { *length = 0; return STATUS_SUCCESS; }
    int n = pending_length[0] < *length ? pending_length[0] : *length;
    memcpy(buffer, pending[0], n);
    *length = n;
    memmove(pending[0], pending[1], pending_length[1]);
    pending_length[0] = pending_length[1];
    pending_count--;
    return STATUS_SUCCESS;
}

/* kernel32 */
void RtlMoveMemory(void *destination, const void *source, short length)
{
    memmove(destination, source, (unsigned short)length);
}

/* setupapi and cfgmgr32: one C-7000 on USB unless usb=absent. */
typedef struct { uint32_t size; unsigned char class_guid[16]; uint32_t dev_inst; void *reserved; } device_info_t;

void *SetupDiGetClassDevs(void *class_guid, const char *enumerator, void *parent, unsigned flags)
{
    (void)class_guid; (void)enumerator; (void)parent; (void)flags;
    return (void *)1;
}

int SetupDiEnumDeviceInfo(void *set, unsigned index, device_info_t *data)
{
    meter_t m;
    (void)set;
    read_meter(&m);
    if (index > 0 || m.usb == USB_ABSENT) { errno = 259; return 0; }
    data->dev_inst = 1;
    return 1;
}

int SetupDiDestroyDeviceInfoList(void *set)
{
    (void)set;
    return 1;
}

int CM_Get_Device_ID(unsigned dev_inst, char *buffer, int length, int flags)
{
    (void)dev_inst; (void)flags;
    snprintf(buffer, length, "USB\\VID_0A41&PID_7003\\STANDIN0001");
    return 0;
}

int CM_Get_DevNode_Status(unsigned *status, unsigned *problem, unsigned dev_inst, int flags)
{
    meter_t m;
    (void)dev_inst; (void)flags;
    read_meter(&m);
    *status = 0;
    *problem = m.usb == USB_MISSING ? 28 : m.usb == USB_PROBLEM ? 10 : 0;
    return 0;
}
