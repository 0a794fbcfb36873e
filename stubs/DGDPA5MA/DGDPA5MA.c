/* Stand-in for DGDPA5MA.dll, the RP1210 driver of the DPA5 adapter, built as libDGDPA5MA.so beside
 * the assemblies, where Mono finds it for `Lib "DGDPA5MA.dll"`. Only the RP1210 calls that 001's
 * DPA5CanProbeHWInterface makes, for the "CAN" protocol: ClientConnect, ClientDisconnect,
 * SendMessage, ReadMessage and SendCommand (Set_All_Filters_States_to_Pass alone). Device 1 is
 * the adapter; its CAN channel is on the simulated bus (stubs/SimBus) through stubs/ProbeLink.h.
 * CAN messages: type (0 11-bit, 1 29-bit), ID most significant byte first, data; read messages
 * start with a 4-byte time stamp in ms, most significant byte first. */
#include "../ProbeLink.h"

#define MAX_CLIENTS 16
#define ADAPTER_DEVICE 1
#define Set_All_Filters_States_to_Pass 3
#define ERR_INVALID_CLIENT_ID 129
#define ERR_CLIENT_AREA_FULL 131
#define ERR_INVALID_DEVICE 134
#define ERR_INVALID_PROTOCOL 136
#define ERR_MESSAGE_TOO_LONG 141
#define ERR_HARDWARE_NOT_RESPONDING 142
#define ERR_COMMAND_NOT_SUPPORTED 143

typedef struct {
    probe_link link;
    int passing;
} client;

static client *clients[MAX_CLIENTS];
static pthread_mutex_t clients_lock = PTHREAD_MUTEX_INITIALIZER;

/* A client takes no message until its filters are opened. */
static int accepts(probe_link *link, const bus_frame *f)
{
    (void)f;
    return ((client *)link->owner)->passing;
}

/* "CAN", or "CAN:Baud=<kbit/s>" at a rate a CAN controller takes */
static int valid_protocol(const char *p)
{
    if (!p || strncmp(p, "CAN", 3) != 0)
        return 0;
    if (!p[3])
        return 1;
    int rate = strncmp(p + 3, ":Baud=", 6) == 0 ? atoi(p + 9) : 0;
    return rate == 125 || rate == 250 || rate == 500 || rate == 1000;
}

static client *find(short id)
{
    return id >= 0 && id < MAX_CLIENTS ? clients[id] : NULL;
}

short RP1210_ClientConnect(void *hwnd, short device, const char *protocol, int txSize, int rxSize, short appPacketizing)
{
    (void)hwnd, (void)txSize, (void)rxSize, (void)appPacketizing;
    if (device != ADAPTER_DEVICE)
        return ERR_INVALID_DEVICE;
    if (!valid_protocol(protocol))
        return ERR_INVALID_PROTOCOL;
    pthread_mutex_lock(&clients_lock);
    short id = 0;
    while (id < MAX_CLIENTS && clients[id])
        id++;
    client *c = id < MAX_CLIENTS ? calloc(1, sizeof *c) : NULL;
    if (c) {
        c->link.accepts = accepts;
        c->link.owner = c;
        if (link_open(&c->link) == 0)
            clients[id] = c;
        else
            free(c), c = NULL, id = ERR_HARDWARE_NOT_RESPONDING;
    } else {
        id = ERR_CLIENT_AREA_FULL;
    }
    pthread_mutex_unlock(&clients_lock);
    return id;
}

short RP1210_ClientDisconnect(short id)
{
    pthread_mutex_lock(&clients_lock);
    client *c = find(id);
    if (c)
        clients[id] = NULL;
    pthread_mutex_unlock(&clients_lock);
    if (!c)
        return ERR_INVALID_CLIENT_ID;
    link_close(&c->link);
    free(c);
    return 0;
}

short RP1210_SendMessage(short id, const uint8_t *message, short size, short notify, short block)
{
    client *c = find(id);
    bus_frame f = {0};
    (void)notify, (void)block;
    if (!c)
        return ERR_INVALID_CLIENT_ID;
    int idLength = message && size > 0 && message[0] == 1 ? 4 : 2;
    if (size < 1 + idLength || size > 1 + idLength + 8)
        return ERR_MESSAGE_TOO_LONG;
    f.extended = idLength == 4;
    for (int i = 1; i <= idLength; i++)
        f.id = (f.id << 8) | message[i];
    f.dlc = (uint8_t)(size - 1 - idLength);
    memcpy(f.data, message + 1 + idLength, f.dlc);
    link_send(&c->link, &f);
    return 0;
}

/* The message's length, 0 when none waits (reads do not block). */
short RP1210_ReadMessage(short id, uint8_t *buffer, short size, short block)
{
    client *c = find(id);
    bus_frame f;
    (void)block;
    if (!c)
        return -ERR_INVALID_CLIENT_ID;
    if (!link_take(&c->link, &f))
        return 0;
    int idLength = f.extended ? 4 : 2, length = 5 + idLength + f.dlc;
    if (size < length)
        return -ERR_MESSAGE_TOO_LONG;
    for (int i = 0; i < 4; i++)
        buffer[i] = (uint8_t)(f.time_ms >> (24 - 8 * i));
    buffer[4] = (uint8_t)f.extended;
    for (int i = 0; i < idLength; i++)
        buffer[5 + i] = (uint8_t)(f.id >> (8 * (idLength - 1 - i)));
    memcpy(buffer + 5 + idLength, f.data, f.dlc);
    return (short)length;
}

short RP1210_SendCommand(short command, short id, const uint8_t *data, short size)
{
    client *c = find(id);
    (void)data, (void)size;
    if (!c)
        return ERR_INVALID_CLIENT_ID;
    if (command != Set_All_Filters_States_to_Pass)
        return ERR_COMMAND_NOT_SUPPORTED;
    pthread_mutex_lock(&c->link.lock);
    c->passing = 1;
    pthread_mutex_unlock(&c->link.lock);
    return 0;
}
