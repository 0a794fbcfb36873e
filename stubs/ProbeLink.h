/* Stand-in helper, not part of any driver: the C twin of stubs/ProbeLink.vb, the wire between a
 * native driver stand-in's channel (stubs/STLinkUSBDriver, stubs/DGDPA5MA) and the simulated bus
 * (stubs/SimBus). UDP datagrams to the bus's probe port on loopback (environment variable
 * SIMBUS_PROBE_PORT, default 34202); any datagram attaches the channel, a one-byte one detaches it.
 * A frame is 0x14, 0x00, channel, DLC (bit 7: 29-bit ID), time in ms (4 bytes), ID (4 bytes), both
 * least significant byte first, then the data. Received frames wait in a queue. */
#include <arpa/inet.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/time.h>
#include <time.h>
#include <unistd.h>

typedef struct {
    uint32_t id;
    int extended;
    uint8_t dlc;
    uint8_t data[8];
    uint32_t time_ms;
} bus_frame;

#define LINK_QUEUE 1024

typedef struct probe_link {
    int sock;
    struct sockaddr_in bus;
    pthread_t receiver;
    volatile int closing;
    pthread_mutex_t lock;
    pthread_cond_t arrived;
    bus_frame queue[LINK_QUEUE];
    unsigned head, count;
    /* Decides which frames the channel takes; all when NULL. */
    int (*accepts)(struct probe_link *link, const bus_frame *frame);
    void *owner;
} probe_link;

static void *link_receive(void *arg)
{
    probe_link *link = arg;
    uint8_t bytes[64];
    while (!link->closing) {
        ssize_t n = recv(link->sock, bytes, sizeof bytes, 0);
        if (n < 12 || bytes[0] != 0x14 || n < 12 + (bytes[3] & 0xF))
            continue;
        bus_frame f;
        f.dlc = bytes[3] & 0xF;
        if (f.dlc > 8)
            continue;
        f.extended = (bytes[3] & 0x80) != 0;
        memcpy(&f.time_ms, bytes + 4, 4);
        memcpy(&f.id, bytes + 8, 4);
        memcpy(f.data, bytes + 12, f.dlc);
        pthread_mutex_lock(&link->lock);
        if (link->count < LINK_QUEUE && (!link->accepts || link->accepts(link, &f))) {
            link->queue[(link->head + link->count++) % LINK_QUEUE] = f;
            pthread_cond_signal(&link->arrived);
        }
        pthread_mutex_unlock(&link->lock);
    }
    return NULL;
}

/* Attaches to the bus; 0 on success. */
static int link_open(probe_link *link)
{
    const char *port = getenv("SIMBUS_PROBE_PORT");
    struct sockaddr_in local = {0};
    struct timeval wake = {0, 200000};
    link->sock = socket(AF_INET, SOCK_DGRAM, 0);
    if (link->sock < 0)
        return -1;
    local.sin_family = AF_INET;
    local.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
    link->bus = local;
    link->bus.sin_port = htons(port && *port ? atoi(port) : 34202);
    setsockopt(link->sock, SOL_SOCKET, SO_RCVTIMEO, &wake, sizeof wake);
    if (bind(link->sock, (struct sockaddr *)&local, sizeof local) != 0) {
        close(link->sock);
        return -1;
    }
    link->closing = 0;
    link->head = link->count = 0;
    pthread_mutex_init(&link->lock, NULL);
    pthread_cond_init(&link->arrived, NULL);
    pthread_create(&link->receiver, NULL, link_receive, link);
    sendto(link->sock, "", 0, 0, (struct sockaddr *)&link->bus, sizeof link->bus);
    return 0;
}

static void link_close(probe_link *link)
{
    link->closing = 1;
    sendto(link->sock, "", 1, 0, (struct sockaddr *)&link->bus, sizeof link->bus);
    pthread_join(link->receiver, NULL);
    close(link->sock);
}

static void link_send(probe_link *link, const bus_frame *f)
{
    uint8_t bytes[20] = {0x14, 0, 0, (uint8_t)(f->dlc | (f->extended ? 0x80 : 0))};
    memcpy(bytes + 4, &f->time_ms, 4);
    memcpy(bytes + 8, &f->id, 4);
    memcpy(bytes + 12, f->data, f->dlc);
    sendto(link->sock, bytes, 12 + f->dlc, 0, (struct sockaddr *)&link->bus, sizeof link->bus);
}

/* Frames waiting; waits up to wait_ms for one when none is. */
static inline unsigned link_waiting(probe_link *link, int wait_ms)
{
    unsigned count;
    pthread_mutex_lock(&link->lock);
    if (link->count == 0 && wait_ms > 0) {
        struct timespec until;
        clock_gettime(CLOCK_REALTIME, &until);
        until.tv_nsec += wait_ms * 1000000L;
        until.tv_sec += until.tv_nsec / 1000000000L;
        until.tv_nsec %= 1000000000L;
        pthread_cond_timedwait(&link->arrived, &link->lock, &until);
    }
    count = link->count;
    pthread_mutex_unlock(&link->lock);
    return count;
}

/* Takes the oldest frame; 0 when there is none. */
static inline int link_take(probe_link *link, bus_frame *f)
{
    int took = 0;
    pthread_mutex_lock(&link->lock);
    if (link->count) {
        *f = link->queue[link->head];
        link->head = (link->head + 1) % LINK_QUEUE;
        link->count--;
        took = 1;
    }
    pthread_mutex_unlock(&link->lock);
    return took;
}
