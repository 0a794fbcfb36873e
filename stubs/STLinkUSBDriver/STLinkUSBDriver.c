/* Stand-in for STLinkUSBDriver.dll, the USB driver of the STLINK-V3SET bridge, built under that
 * file name beside the assemblies, where 001's STLINKCanProbeHWInterface loads it through
 * LoadLibrary (stubs/kernel32). Only the six functions the class binds, and of the bridge only the
 * CAN commands it sends (clock, init, filter, start/stop reception, write, write status, count and
 * read of received frames), in the block and reply layouts the class reads. The bridge's CAN port
 * is on the simulated bus (stubs/SimBus) through stubs/ProbeLink.h. SIMBUS_STLINK_DEVICES sets
 * how many bridges are plugged in (default 1; only the first is wired to the bus).
 * SIMBUS_STLINK_BITRATE is the bus's bit rate (default 250000): a bridge whose CAN runs at another
 * takes no frames and its writes fail. SIMBUS_STLINK_CAN_ERROR makes the bridge refuse the CAN init. */
#include "../ProbeLink.h"
#include <stdio.h>

#define SS_OK 1
#define SS_INVALID_HA 0x81
#define SS_NO_DEVICE 0x82
#define SS_BAD_PARAMETER 0x1002
#define SS_PERMISSION_ERR 0x1055
#define STLINK_BRIDGE 3

#define BRIDGE_OK 0x80
#define BRIDGE_CAN_ERROR 0x04
#define BRIDGE_INIT_NOT_DONE 0x07
#define BRIDGE_UNKNOWN_CMD 0x08
#define BRIDGE_BAD_PARAM 0x09
#define CAN_CLOCK_KHZ 36000

#pragma pack(push, 1)
typedef struct {
    uint8_t CDBLength;
    uint8_t CDBByte[16];
    uint8_t InputRequest;
    uint8_t *Buffer;
    uint32_t BufferLength;
    uint8_t SenseLength;
    uint8_t Sense[14];
} STLink_DeviceRequestT;

typedef struct {
    uint32_t StLinkUsbId;
    char EnumUniqueId[32];
    uint16_t VendorId;
    uint16_t ProductId;
    uint8_t DeviceUsed;
} STLink_DeviceInfo2T;
#pragma pack(pop)

typedef struct {
    int enabled, list;
    uint8_t first[4], second[4];
} filter_bank;

static struct {
    int open, can_ready, receiving;
    unsigned rate;
    probe_link link;
    filter_bank banks[14];
    uint16_t rw_bytes;
    uint32_t rw_error;
} bridge;

static uint32_t devices(void)
{
    const char *n = getenv("SIMBUS_STLINK_DEVICES");
    return n && *n ? (uint32_t)atoi(n) : 1;
}

static unsigned bus_rate(void)
{
    const char *r = getenv("SIMBUS_STLINK_BITRATE");
    return r && *r ? (unsigned)atoi(r) : 250000;
}

/* A frame's ID, IDE and RTR in the class's 32-bit filter layout. */
static void filter_word(const bus_frame *f, uint8_t w[4])
{
    w[0] = (uint8_t)((f->extended ? 4 : 0) | (((f->id >> 11) << 3) & 0xF8));
    w[1] = (uint8_t)(f->id >> 16);
    w[2] = (uint8_t)(((f->id >> 24) & 0x1F) | ((f->id << 5) & 0xE0));
    w[3] = (uint8_t)(f->id >> 3);
}

static int matches(const uint8_t w[4], const uint8_t id[4], const uint8_t mask[4])
{
    for (int i = 0; i < 4; i++)
        if ((w[i] ^ id[i]) & mask[i])
            return 0;
    return 1;
}

/* Frames pass while reception runs and an enabled bank takes them (none enabled: none pass). */
static int accepts(probe_link *link, const bus_frame *f)
{
    static const uint8_t all[4] = {0xFF, 0xFF, 0xFF, 0xFF};
    uint8_t w[4];
    (void)link;
    if (!bridge.receiving || bridge.rate != bus_rate())
        return 0;
    filter_word(f, w);
    for (int b = 0; b < 14; b++) {
        filter_bank *k = &bridge.banks[b];
        if (k->enabled && (k->list ? matches(w, k->first, all) || matches(w, k->second, all)
                                   : matches(w, k->first, k->second)))
            return 1;
    }
    return 0;
}

uint32_t STLink_Reenumerate(int ifType, int clearList)
{
    (void)clearList;
    return ifType == STLINK_BRIDGE ? SS_OK : SS_BAD_PARAMETER;
}

uint32_t STLink_GetNbDevices(int ifType)
{
    return ifType == STLINK_BRIDGE ? devices() : 0;
}

uint32_t STLink_GetDeviceInfo2(int ifType, int instance, STLink_DeviceInfo2T *info, uint32_t size)
{
    if (ifType != STLINK_BRIDGE || instance < 0 || (uint32_t)instance >= devices())
        return SS_NO_DEVICE;
    if (!info || size < sizeof *info)
        return SS_BAD_PARAMETER;
    memset(info, 0, sizeof *info);
    snprintf(info->EnumUniqueId, sizeof info->EnumUniqueId, "SIMBUS-BRIDGE-%d", instance);
    info->DeviceUsed = (uint8_t)(instance == 0 && bridge.open);
    return SS_OK;
}

uint32_t STLink_OpenDevice(int ifType, uint32_t instance, int exclusive, int *handle)
{
    (void)exclusive;
    if (ifType != STLINK_BRIDGE || instance >= devices())
        return SS_NO_DEVICE;
    if (instance != 0 || bridge.open)
        return SS_PERMISSION_ERR;
    memset(&bridge, 0, sizeof bridge);
    bridge.open = 1;
    *handle = 1;
    return SS_OK;
}

uint32_t STLink_CloseDevice(int handle)
{
    if (handle != 1 || !bridge.open)
        return SS_INVALID_HA;
    if (bridge.can_ready)
        link_close(&bridge.link);
    bridge.open = bridge.can_ready = bridge.receiving = 0;
    return SS_OK;
}

static void write_frame(const uint8_t *cdb, const STLink_DeviceRequestT *req)
{
    bus_frame f = {0};
    memcpy(&f.id, cdb + 2, 4);
    f.extended = cdb[6] & 1;
    f.dlc = cdb[7];
    bridge.rw_bytes = 0;
    bridge.rw_error = 0;
    if (!bridge.can_ready || bridge.rate != bus_rate() || f.dlc > 8 || (f.dlc > 4 && req->BufferLength < (uint32_t)f.dlc - 4)) {
        bridge.rw_error = 1;
        return;
    }
    memcpy(f.data, cdb + 8, f.dlc < 4 ? f.dlc : 4);
    if (f.dlc > 4)
        memcpy(f.data + 4, req->Buffer, f.dlc - 4);
    link_send(&bridge.link, &f);
    bridge.rw_bytes = f.dlc;
}

static uint8_t init_can(const uint8_t *cdb)
{
    unsigned quanta = 1 + ((cdb[3] >> 3) & 7) + 1 + (cdb[3] & 7) + 1 + (cdb[4] & 7) + 1;
    unsigned prescaler = cdb[6] | (cdb[7] << 8);
    if (prescaler < 1 || prescaler > 1024 || cdb[2] > 3)
        return BRIDGE_BAD_PARAM;
    if (getenv("SIMBUS_STLINK_CAN_ERROR"))
        return BRIDGE_CAN_ERROR;
    if (!bridge.can_ready && link_open(&bridge.link) != 0)
        return BRIDGE_BAD_PARAM;
    bridge.link.accepts = accepts;
    bridge.can_ready = 1;
    bridge.rate = CAN_CLOCK_KHZ * 1000u / (quanta * prescaler);
    fprintf(stderr, "[STLINK bridge] CAN at %u bit/s\n", bridge.rate);
    return BRIDGE_OK;
}

static uint8_t init_filter(const uint8_t *cdb)
{
    uint8_t bank = cdb[11];
    if (!bridge.can_ready)
        return BRIDGE_INIT_NOT_DONE;
    if (bank >= 14 || !(cdb[2] & 2)) /* only the 32-bit scale is simulated */
        return BRIDGE_BAD_PARAM;
    pthread_mutex_lock(&bridge.link.lock);
    bridge.banks[bank].enabled = (cdb[2] & 4) != 0;
    bridge.banks[bank].list = cdb[2] & 1;
    memcpy(bridge.banks[bank].first, cdb + 3, 4);
    memcpy(bridge.banks[bank].second, cdb + 7, 4);
    pthread_mutex_unlock(&bridge.link.lock);
    return BRIDGE_OK;
}

/* Fills msgs frames of 16 bytes: ID, flags (bit 0 IDE), DLC, two spare, 8 data bytes. */
static void read_frames(uint8_t *out, uint32_t length, unsigned msgs)
{
    bus_frame f;
    for (unsigned i = 0; i < msgs && (i + 1) * 16 <= length && link_take(&bridge.link, &f); i++) {
        uint8_t *m = out + i * 16;
        memcpy(m, &f.id, 4);
        m[4] = (uint8_t)f.extended;
        m[5] = f.dlc;
        memcpy(m + 8, f.data, f.dlc);
    }
}

uint32_t STLink_SendCommand(int handle, STLink_DeviceRequestT *req, int timeoutMs)
{
    uint8_t *cdb = req ? req->CDBByte : NULL;
    uint8_t *out = req && req->InputRequest ? req->Buffer : NULL;
    uint32_t length = out ? req->BufferLength : 0;
    uint8_t status = BRIDGE_OK;
    (void)timeoutMs;
    if (handle != 1 || !bridge.open)
        return SS_INVALID_HA;
    if (!cdb || cdb[0] != 0xFC || (out && length < 2))
        return SS_BAD_PARAMETER;
    if (out)
        memset(out, 0, length);
    switch (cdb[1]) {
    case 0x02: /* GET_RWCMD_STATUS: the status of the last write */
        if (bridge.rw_error)
            status = BRIDGE_CAN_ERROR;
        if (length >= 8) {
            memcpy(out + 2, &bridge.rw_bytes, 2);
            memcpy(out + 4, &bridge.rw_error, 4);
        }
        break;
    case 0x03: /* GET_CLOCK, kHz */
        if (length >= 12) {
            uint32_t clk = CAN_CLOCK_KHZ, hclk = 2 * CAN_CLOCK_KHZ;
            memcpy(out + 4, &clk, 4);
            memcpy(out + 8, &hclk, 4);
        }
        break;
    case 0x40: status = init_can(cdb); break;
    case 0x41: write_frame(cdb, req); break;
    case 0x43: status = init_filter(cdb); break;
    case 0x44: /* START_MSG_RECEPTION_CAN: answers the frame format it will use, 1 */
        if (!bridge.can_ready)
            status = BRIDGE_INIT_NOT_DONE;
        else if (length >= 3)
            out[2] = 1;
        bridge.receiving = bridge.can_ready;
        break;
    case 0x45: bridge.receiving = 0; break;
    case 0x46: /* GET_NB_RXMSG_CAN: waits a moment for a frame, as a USB round trip would */
        if (!bridge.can_ready) {
            status = BRIDGE_INIT_NOT_DONE;
        } else if (length >= 5) {
            uint16_t n = (uint16_t)link_waiting(&bridge.link, 5);
            memcpy(out + 2, &n, 2);
            out[4] = 1;
        }
        break;
    case 0x47:
        if (bridge.can_ready)
            read_frames(out, length, cdb[2] | (cdb[3] << 8));
        return SS_OK;
    default: status = BRIDGE_UNKNOWN_CMD;
    }
    if (out)
        out[0] = status;
    return SS_OK;
}
