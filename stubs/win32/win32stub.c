/*
 * Stand-in for the parts of Windows that MelmeTra calls (hid.dll, setupapi.dll, kernel32.dll,
 * user32.dll, cfgmgr32.dll), with simulated SYRILIA converters behind them, for running the
 * library under Mono on Linux. Mono loads it through the dllmap entries of MelmeTra.dll.config.
 *
 * The devices and their first state come from a text file: syrilia-devices.txt beside this
 * library, or the file named by SYRILIA_SIM_DEVICES (read again whenever that name changes).
 * Each "device VID PID SERIAL [notworking] [mouse]" line adds a device; the lines after it set
 * its registers, all in hexadecimal, values going to consecutive registers:
 *   fx3 REGISTER VALUE...          the FX3 debug register bank
 *   fpga CONTROL REGISTER VALUE... video processor registers (bit 0 of CONTROL is the direction)
 *   i2c ADDRESS REGISTER VALUE...  registers of the I2C devices behind the FX3
 *
 * CreateFileW gives a real Mono handle (System.IO.MonoIO.Open on a scratch file), so that the
 * FileStream that the library wraps around it works: the Output reports it writes land in that
 * file, and HidD_GetInputReport runs the last one on the simulated device.
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <dlfcn.h>
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

/* Mono's embedding API, exported by the runtime that loads this library. */
void *mono_method_desc_new(const char *name, int include_namespace);
void *mono_get_corlib(void);
void *mono_class_from_name(void *image, const char *name_space, const char *name);
void *mono_method_desc_search_in_class(void *desc, void *klass);
void *mono_runtime_invoke(void *method, void *obj, void **params, void **exc);
void *mono_string_new(void *domain, const char *text);
void *mono_domain_get(void);
void *mono_object_unbox(void *obj);

#define MAX_DEVICES 16
#define MAX_HANDLES 256
#define FLASH_SIZE (1024 * 1024)
#define SECTOR_SIZE 0x10000
#define OUTPUT_REPORT_LENGTH 65
#define INPUT_REPORT_LENGTH 64
#define ANSWER_LENGTH (INPUT_REPORT_LENGTH - 1)

/* Win32 error codes, left in errno where Mono reads the last error of SetLastError calls. */
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_NO_MORE_ITEMS 259

/* HIDCommand.Command and HIDCommand.ErrorCode */
enum { I2C_WR, I2C_RD, SPI_WR, SPI_RD, SPI_ERASE, SET_BOOT, FPGA_WR, FPGA_RD, DEBUG_WR, DEBUG_RD };
enum { ACK = 0, BAD_CMD_NUM = 2, BAD_LENGTH = 3, BAD_ADDR = 4, BAD_DATA_LENGTH = 6,
       NOT_SUPPORTED = 10, REG_ACCES_NOT_SUPPORTED = 11 };

typedef struct { uint32_t data1; uint16_t data2, data3; uint8_t data4[8]; } GUID;
static const GUID HID_GUID = { 0x4D1E55B2, 0xF16F, 0x11CF, { 0x88, 0xCB, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30 } };

typedef struct {
    uint8_t fx3[256];
    uint8_t fpga[128][256]; /* by control >> 1 */
    uint8_t i2c[256][256];
} Registers;

typedef struct {
    uint16_t vid, pid;
    char serial[64];
    int not_working, mouse;
    char path[256];
    char pnp_id[256];
    Registers regs, first_regs;
    uint8_t flash[FLASH_SIZE];
} Device;

static Device *devices[MAX_DEVICES];
static int device_count;
static char loaded_file[4096];
static struct { intptr_t handle; int device; } handles[MAX_HANDLES];

/* ---- device file ---- */

static void default_file(char *out, size_t size)
{
    const char *name = getenv("SYRILIA_SIM_DEVICES");
    Dl_info info;
    if (name && *name) {
        snprintf(out, size, "%s", name);
    } else if (dladdr((void *)default_file, &info) && info.dli_fname) {
        const char *slash = strrchr(info.dli_fname, '/');
        int dir = slash ? (int)(slash - info.dli_fname) : 1;
        snprintf(out, size, "%.*s/syrilia-devices.txt", dir, slash ? info.dli_fname : ".");
    } else {
        snprintf(out, size, "syrilia-devices.txt");
    }
}

/* Sets consecutive registers from first on to the hexadecimal values in rest. */
static void set_registers(uint8_t *bank, size_t bank_size, unsigned first, char *rest)
{
    char *end;
    while (first < bank_size) {
        unsigned long value = strtoul(rest, &end, 16);
        if (end == rest)
            break;
        bank[first++] = (uint8_t)value;
        rest = end;
    }
}

/* Loads the device file, again whenever the file named changes. */
static void load_devices(void)
{
    char name[4096], line[1024];
    FILE *file;
    Device *device = NULL;

    default_file(name, sizeof name);
    if (strcmp(name, loaded_file) == 0)
        return;
    snprintf(loaded_file, sizeof loaded_file, "%s", name);
    for (int i = 0; i < device_count; i++)
        free(devices[i]);
    device_count = 0;
    memset(handles, 0, sizeof handles);
    if (!(file = fopen(name, "r"))) {
        fprintf(stderr, "win32 stand-in: cannot read the device file %s\n", name);
        return;
    }
    while (fgets(line, sizeof line, file)) {
        char word[32], *rest;
        unsigned a, b;
        int used;
        char *hash = strchr(line, '#');
        if (hash)
            *hash = 0;
        if (sscanf(line, "%31s%n", word, &used) != 1)
            continue;
        rest = line + used;
        if (strcmp(word, "device") == 0 && device_count < MAX_DEVICES) {
            device = calloc(1, sizeof *device);
            sscanf(rest, "%x %x %63s%n", &a, &b, device->serial, &used);
            device->vid = (uint16_t)a;
            device->pid = (uint16_t)b;
            device->not_working = strstr(rest + used, "notworking") != NULL;
            device->mouse = strstr(rest + used, "mouse") != NULL;
            memset(device->flash, 0xFF, FLASH_SIZE);
            snprintf(device->path, sizeof device->path,
                     "\\\\?\\hid#vid_%04x&pid_%04x#7&%s&0&0000#{4d1e55b2-f16f-11cf-88cb-001111000030}",
                     device->vid, device->pid, device->serial);
            snprintf(device->pnp_id, sizeof device->pnp_id, "USB\\VID_%04X&PID_%04X\\%s",
                     device->vid, device->pid, device->serial);
            devices[device_count++] = device;
        } else if (device && strcmp(word, "fx3") == 0 && sscanf(rest, "%x%n", &a, &used) == 1) {
            set_registers(device->regs.fx3, 256, a & 0xFF, rest + used);
        } else if (device && strcmp(word, "fpga") == 0 && sscanf(rest, "%x %x%n", &a, &b, &used) == 2) {
            set_registers(device->regs.fpga[(a & 0xFF) >> 1], 256, b & 0xFF, rest + used);
        } else if (device && strcmp(word, "i2c") == 0 && sscanf(rest, "%x %x%n", &a, &b, &used) == 2) {
            set_registers(device->regs.i2c[a & 0xFF], 256, b & 0xFF, rest + used);
        }
    }
    fclose(file);
    for (int i = 0; i < device_count; i++)
        devices[i]->first_regs = devices[i]->regs;
}


/* ---- simulated converter ---- */

/* Runs one command packet (message ID, command, length, payload) and writes the answer
 * (message ID, command, 1 + data length, error code, data). */
static void run_command(Device *device, const uint8_t *request, uint8_t *answer)
{
    const uint8_t *p = request + 3;
    unsigned length = request[2], data_length = 0, error = ACK;
    uint8_t *data = answer + 4;
    Registers *regs = &device->regs;

    memset(answer, 0, ANSWER_LENGTH);
    answer[0] = request[0];
    answer[1] = request[1];
    if (3 + length > OUTPUT_REPORT_LENGTH - 1) {
        error = BAD_LENGTH;
    } else switch (request[1]) {
    case DEBUG_RD:
        if (length != 1) error = BAD_LENGTH;
        else data[data_length++] = regs->fx3[p[0]];
        break;
    case DEBUG_WR:
        if (length != 2) error = BAD_LENGTH;
        else if (p[0] == 0xFF) device->regs = device->first_regs; /* reset */
        else regs->fx3[p[0]] = p[1];
        break;
    case FPGA_RD: /* control, register, count */
        if (length != 3) error = BAD_LENGTH;
        else if (!(p[0] & 1)) error = REG_ACCES_NOT_SUPPORTED;
        else if (p[2] == 0 || p[2] > 58) error = BAD_DATA_LENGTH;
        else if (p[1] + p[2] > 256) error = BAD_ADDR;
        else memcpy(data, &regs->fpga[p[0] >> 1][p[1]], data_length = p[2]);
        break;
    case FPGA_WR:
        if (length < 3) error = BAD_LENGTH;
        else if (p[0] & 1) error = REG_ACCES_NOT_SUPPORTED;
        else if (p[1] + length - 2 > 256) error = BAD_ADDR;
        else memcpy(&regs->fpga[p[0] >> 1][p[1]], p + 2, length - 2);
        break;
    case I2C_RD:
        if (length != 3) error = BAD_LENGTH;
        else if (p[2] == 0 || p[2] > ANSWER_LENGTH - 4) error = BAD_DATA_LENGTH;
        else if (p[1] + p[2] > 256) error = BAD_ADDR;
        else memcpy(data, &regs->i2c[p[0]][p[1]], data_length = p[2]);
        break;
    case I2C_WR:
        if (length < 3) error = BAD_LENGTH;
        else if (p[1] + length - 2 > 256) error = BAD_ADDR;
        else memcpy(&regs->i2c[p[0]][p[1]], p + 2, length - 2);
        break;
    case SPI_RD: { /* port, 3-byte big-endian address, count */
        unsigned address = p[1] << 16 | p[2] << 8 | p[3];
        if (length != 5) error = BAD_LENGTH;
        else if (p[0] != 0) error = NOT_SUPPORTED;
        else if (p[4] == 0 || p[4] > ANSWER_LENGTH - 4) error = BAD_DATA_LENGTH;
        else if (address + p[4] > FLASH_SIZE) error = BAD_ADDR;
        else memcpy(data, device->flash + address, data_length = p[4]);
        break;
    }
    case SPI_WR: { /* port, 3-byte big-endian address, data: programming only clears bits */
        unsigned address = p[1] << 16 | p[2] << 8 | p[3];
        if (length < 5) error = BAD_LENGTH;
        else if (p[0] != 0) error = NOT_SUPPORTED;
        else if (length - 4 > 56) error = BAD_DATA_LENGTH;
        else if (address + length - 4 > FLASH_SIZE) error = BAD_ADDR;
        else for (unsigned i = 0; i < length - 4; i++) device->flash[address + i] &= p[4 + i];
        break;
    }
    case SPI_ERASE: /* port, 64 KiB sector */
        if (length != 2) error = BAD_LENGTH;
        else if (p[0] != 0) error = NOT_SUPPORTED;
        else if ((p[1] + 1) * SECTOR_SIZE > FLASH_SIZE) error = BAD_ADDR;
        else memset(device->flash + p[1] * SECTOR_SIZE, 0xFF, SECTOR_SIZE);
        break;
    default:
        error = BAD_CMD_NUM;
    }
    answer[2] = (uint8_t)(1 + data_length);
    answer[3] = (uint8_t)error;
}


/* ---- handles ---- */

static int device_of(intptr_t handle)
{
    for (int i = 0; i < MAX_HANDLES; i++)
        if (handles[i].handle == handle && handle > 0)
            return handles[i].device;
    errno = ERROR_INVALID_HANDLE;
    return -1;
}

/* A handle from Mono's own table, to a new scratch file; -1 when Mono refuses. */
static intptr_t open_mono_handle(void)
{
    static void *open_method;
    static unsigned counter;
    char name[4096];
    const char *dir = getenv("TMPDIR");
    int32_t mode = 2 /* Create */, access = 3 /* ReadWrite */, share = 3 /* ReadWrite */,
            options = 0, error = 0;
    void *exception = NULL, *params[6], *result;

    if (!open_method) {
        void *klass = mono_class_from_name(mono_get_corlib(), "System.IO", "MonoIO");
        void *desc = mono_method_desc_new("System.IO.MonoIO:Open(string,System.IO.FileMode,"
                                          "System.IO.FileAccess,System.IO.FileShare,"
                                          "System.IO.FileOptions,System.IO.MonoIOError&)", 1);
        open_method = klass && desc ? mono_method_desc_search_in_class(desc, klass) : NULL;
        if (!open_method)
            return -1;
    }
    snprintf(name, sizeof name, "%s/syrilia-hid-%d-%u", dir && *dir ? dir : "/tmp", (int)getpid(), counter++);
    params[0] = mono_string_new(mono_domain_get(), name);
    params[1] = &mode;
    params[2] = &access;
    params[3] = &share;
    params[4] = &options;
    params[5] = &error;
    result = mono_runtime_invoke(open_method, NULL, params, &exception);
    unlink(name);
    if (exception || !result || error != 0)
        return -1;
    return *(intptr_t *)mono_object_unbox(result);
}

static void to_ascii(const uint16_t *text, char *out, size_t size)
{
    size_t i = 0;
    for (; text && text[i] && i + 1 < size; i++)
        out[i] = (char)text[i];
    out[i] = 0;
}

static void to_utf16(const char *text, uint16_t *out)
{
    do
        *out++ = (uint8_t)*text;
    while (*text++);
}


/* ---- kernel32 ---- */

intptr_t CreateFileW(const uint16_t *file_name, uint32_t access, uint32_t share, void *security,
                     uint32_t disposition, uint32_t flags, void *template_file)
{
    char path[1024];
    load_devices();
    to_ascii(file_name, path, sizeof path);
    for (int i = 0; i < device_count; i++) {
        if (devices[i]->not_working || strcasecmp(devices[i]->path, path) != 0)
            continue;
        intptr_t handle = open_mono_handle();
        if (handle == -1)
            return -1;
        for (int slot = 0; slot < MAX_HANDLES; slot++) {
            if (handles[slot].handle == handle || handles[slot].handle == 0 || slot == MAX_HANDLES - 1) {
                handles[slot].handle = handle;
                handles[slot].device = i;
                break;
            }
        }
        errno = 0;
        return handle;
    }
    errno = ERROR_FILE_NOT_FOUND;
    return -1;
}


/* ---- hid.dll ---- */

typedef struct { int32_t size; uint16_t vendor_id, product_id, version_number; } HIDD_ATTRIBUTES;
typedef struct {
    uint16_t usage, usage_page, input_report_length, output_report_length, feature_report_length;
    uint16_t reserved[17], counts[10];
} HIDP_CAPS;

void HidD_GetHidGuid(GUID *guid)
{
    *guid = HID_GUID;
    errno = 0;
}

uint8_t HidD_GetAttributes(intptr_t handle, HIDD_ATTRIBUTES *attributes)
{
    int i = device_of(handle);
    if (i < 0 || attributes->size < (int32_t)sizeof *attributes)
        return 0;
    attributes->vendor_id = devices[i]->vid;
    attributes->product_id = devices[i]->pid;
    attributes->version_number = 0x0100;
    return 1;
}

uint8_t HidD_GetPreparsedData(intptr_t handle, void **preparsed)
{
    int i = device_of(handle);
    if (i < 0)
        return 0;
    *preparsed = malloc(sizeof(int));
    *(int *)*preparsed = i;
    return 1;
}

uint8_t HidD_FreePreparsedData(void *preparsed)
{
    free(preparsed);
    return 1;
}

int32_t HidP_GetCaps(void *preparsed, HIDP_CAPS *caps)
{
    Device *device = devices[*(int *)preparsed];
    memset(caps, 0, sizeof *caps);
    if (device->mouse) { /* generic desktop page, mouse: 4-byte Input reports, no Output report */
        caps->usage_page = 0x01;
        caps->usage = 0x02;
        caps->input_report_length = 5;
    } else { /* vendor page: 64-byte Input and 65-byte Output reports, report ID included */
        caps->usage_page = 0xFF00;
        caps->usage = 0x01;
        caps->input_report_length = INPUT_REPORT_LENGTH;
        caps->output_report_length = OUTPUT_REPORT_LENGTH;
    }
    return 0x00110000; /* HIDP_STATUS_SUCCESS */
}

uint8_t HidD_FlushQueue(intptr_t handle)
{
    return device_of(handle) >= 0;
}

uint8_t HidD_GetNumInputBuffers(intptr_t handle, int32_t *number_buffers)
{
    if (device_of(handle) < 0)
        return 0;
    *number_buffers = 32; /* the HID class driver's default ring size */
    return 1;
}

/* Runs the last Output report written through the handle and returns the device's answer. */
uint8_t HidD_GetInputReport(intptr_t handle, uint8_t *buffer, uint32_t length)
{
    uint8_t request[OUTPUT_REPORT_LENGTH];
    int i = device_of(handle);
    off_t end = lseek((int)handle, 0, SEEK_CUR);
    if (i < 0 || devices[i]->mouse || length != INPUT_REPORT_LENGTH || end < OUTPUT_REPORT_LENGTH ||
        pread((int)handle, request, OUTPUT_REPORT_LENGTH, end - OUTPUT_REPORT_LENGTH) != OUTPUT_REPORT_LENGTH)
        return 0;
    buffer[0] = 0; /* report ID */
    run_command(devices[i], request + 1, buffer + 1);
    return 1;
}


/* ---- setupapi.dll and cfgmgr32.dll ---- */

#define DIGCF_ALLCLASSES 0x4
#define DIGCF_DEVICEINTERFACE 0x10
enum { SET_HID_INTERFACES = 1, SET_ALL_DEVICES, SET_EMPTY };

typedef struct { int32_t size; GUID class_guid; int32_t flags; intptr_t reserved; } SP_DEVICE_INTERFACE_DATA;
typedef struct { int32_t size; GUID class_guid; int32_t dev_inst; intptr_t reserved; } SP_DEVINFO_DATA;

intptr_t SetupDiGetClassDevsW(const GUID *class_guid, const uint16_t *enumerator, void *parent, uint32_t flags)
{
    load_devices();
    if (flags & DIGCF_ALLCLASSES)
        return SET_ALL_DEVICES;
    if ((flags & DIGCF_DEVICEINTERFACE) && class_guid && memcmp(class_guid, &HID_GUID, sizeof(GUID)) == 0)
        return SET_HID_INTERFACES;
    return SET_EMPTY;
}

int32_t SetupDiDestroyDeviceInfoList(intptr_t set)
{
    return 1;
}

/* The index-th working device, whose HID interface is present. */
static int hid_interface(int index)
{
    for (int i = 0; i < device_count; i++)
        if (!devices[i]->not_working && index-- == 0)
            return i;
    return -1;
}

int32_t SetupDiEnumDeviceInterfaces(intptr_t set, void *device_info, const GUID *guid, int32_t index,
                                    SP_DEVICE_INTERFACE_DATA *data)
{
    int i = set == SET_HID_INTERFACES ? hid_interface(index) : -1;
    if (i < 0) {
        errno = ERROR_NO_MORE_ITEMS;
        return 0;
    }
    data->class_guid = HID_GUID;
    data->flags = 1; /* SPINT_ACTIVE */
    data->reserved = i;
    return 1;
}

int32_t SetupDiGetDeviceInterfaceDetailW(intptr_t set, SP_DEVICE_INTERFACE_DATA *data, uint8_t *detail,
                                         int32_t size, int32_t *required, void *device_info)
{
    const char *path = devices[data->reserved]->path;
    int32_t needed = 4 + 2 * (int32_t)(strlen(path) + 1);
    if (required)
        *required = needed;
    if (!detail || size < needed) {
        errno = ERROR_INSUFFICIENT_BUFFER;
        return 0;
    }
    to_utf16(path, (uint16_t *)(detail + 4));
    return 1;
}

int32_t SetupDiEnumDeviceInfo(intptr_t set, int32_t index, SP_DEVINFO_DATA *data)
{
    if (set != SET_ALL_DEVICES || index < 0 || index >= device_count) {
        errno = ERROR_NO_MORE_ITEMS;
        return 0;
    }
    data->dev_inst = index + 1;
    return 1;
}

int32_t SetupDiGetDeviceInstanceIdW(intptr_t set, SP_DEVINFO_DATA *data, uint16_t *id, int32_t size,
                                    int32_t *required)
{
    const char *pnp_id = devices[data->dev_inst - 1]->pnp_id;
    int32_t needed = (int32_t)strlen(pnp_id) + 1;
    if (required)
        *required = needed;
    if (!id || size < needed) {
        errno = ERROR_INSUFFICIENT_BUFFER;
        return 0;
    }
    to_utf16(pnp_id, id);
    return 1;
}

int32_t CM_Get_DevNode_Status(uint32_t *status, uint32_t *problem, int32_t dev_inst, uint32_t flags)
{
    if (dev_inst < 1 || dev_inst > device_count)
        return 5; /* CR_INVALID_DEVNODE */
    if (devices[dev_inst - 1]->not_working) {
        *status = 0x400; /* DN_HAS_PROBLEM */
        *problem = 10;   /* CM_PROB_FAILED_START */
    } else {
        *status = 0x2 | 0x8; /* DN_DRIVER_LOADED | DN_STARTED */
        *problem = 0;
    }
    return 0; /* CR_SUCCESS */
}


/* ---- user32.dll ---- */

/* Windows' WM_DEVICECHANGE cannot reach a Mono window, so registering only hands out a handle,
   remembered until it is unregistered; a handle that is not registered fails as on Windows. */
struct notification { struct notification *next; };
static struct notification *notifications;

void *RegisterDeviceNotificationW(void *recipient, void *filter, uint32_t flags)
{
    struct notification *registered;
    if (!recipient || !filter || !(registered = malloc(sizeof *registered)))
        return NULL;
    registered->next = notifications;
    notifications = registered;
    return registered;
}

int32_t UnregisterDeviceNotification(void *handle)
{
    for (struct notification **link = &notifications; *link; link = &(*link)->next)
        if (*link == handle) {
            *link = (*link)->next;
            free(handle);
            return 1;
        }
    errno = ERROR_INVALID_HANDLE;
    return 0;
}

