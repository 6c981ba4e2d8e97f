/* Stand-in for the Windows DLLs iphlpapi.dll (IcmpCreateFile, IcmpCloseHandle, IcmpSendEcho2,
 * SendARP) and coredll.dll (CreateEvent, CloseHandle) that src/MyPing.vb declares. Built twice, as
 * libiphlpapi.so and libcoredll.so beside PingBox2.exe, where Mono finds them by name.
 * ICMP goes over a raw socket (root); SendARP reads the kernel's neighbour table. */
#include <arpa/inet.h>
#include <errno.h>
#include <netinet/in.h>
#include <netinet/ip.h>
#include <netinet/ip_icmp.h>
#include <poll.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <sys/eventfd.h>
#include <sys/socket.h>
#include <sys/time.h>
#include <unistd.h>

/* Laid out as MyPing's ICMP_OPTIONS and ICMP_ECHO_REPLY are marshalled. */
typedef struct { uint8_t Ttl, Tos, Flags, OptionsSize; void *OptionsData; } ICMP_OPTIONS;
typedef struct {
    uint32_t Address; int32_t Status, RoundTripTime; int16_t DataSize, Reserved; void *DataPtr;
    ICMP_OPTIONS Options; char Data[250];
} ICMP_ECHO_REPLY;

enum { IP_SUCCESS = 0, IP_DEST_NET_UNREACHABLE = 11002, IP_DEST_HOST_UNREACHABLE = 11003,
       IP_REQ_TIMED_OUT = 11010, IP_TTL_EXPIRED_TRANSIT = 11013, IP_GENERAL_FAILURE = 11050 };

static uint16_t sequence;

intptr_t IcmpCreateFile(void)
{
    int fd = socket(AF_INET, SOCK_RAW, IPPROTO_ICMP);
    return fd < 0 ? 0 : fd;
}

int IcmpCloseHandle(intptr_t handle)
{
    return close((int)handle) == 0;
}

static uint16_t checksum(const uint8_t *p, size_t n)
{
    uint32_t sum = 0;
    for (; n > 1; p += 2, n -= 2) sum += p[0] << 8 | p[1];
    if (n) sum += p[0] << 8;
    while (sum >> 16) sum = (sum & 0xffff) + (sum >> 16);
    return htons((uint16_t)~sum);
}

static long long now_ms(void)
{
    struct timeval tv;
    gettimeofday(&tv, NULL);
    return tv.tv_sec * 1000LL + tv.tv_usec / 1000;
}

int IcmpSendEcho2(intptr_t handle, int32_t event, int32_t apcRoutine, int32_t apcContext,
                  uint32_t destination, const char *requestData, int32_t requestSize,
                  ICMP_OPTIONS *options, ICMP_ECHO_REPLY *reply, int32_t replySize, int32_t timeout)
{
    int fd = (int)handle, ttl = options->Ttl;
    uint8_t packet[65536], answer[65536];
    struct icmphdr *echo = (struct icmphdr *)packet;
    struct sockaddr_in to = { .sin_family = AF_INET, .sin_addr.s_addr = destination };
    long long start = now_ms(), left;
    uint16_t id = htons((uint16_t)getpid()), seq = htons(++sequence);
    size_t size = sizeof *echo + (size_t)requestSize;

    memset(reply, 0, sizeof *reply);
    memset(echo, 0, sizeof *echo);
    echo->type = ICMP_ECHO;
    echo->un.echo.id = id;
    echo->un.echo.sequence = seq;
    memcpy(packet + sizeof *echo, requestData, (size_t)requestSize);
    echo->checksum = checksum(packet, size);
    setsockopt(fd, IPPROTO_IP, IP_TTL, &ttl, sizeof ttl);
    if (sendto(fd, packet, size, 0, (struct sockaddr *)&to, sizeof to) < 0) {
        reply->Status = errno == ENETUNREACH ? IP_DEST_NET_UNREACHABLE
                      : errno == EHOSTUNREACH ? IP_DEST_HOST_UNREACHABLE : IP_GENERAL_FAILURE;
        return 0;
    }

    while ((left = start + timeout - now_ms()) > 0) {
        struct pollfd pfd = { .fd = fd, .events = POLLIN };
        if (poll(&pfd, 1, (int)left) <= 0) break;
        ssize_t n = recv(fd, answer, sizeof answer, 0);
        struct iphdr *ip = (struct iphdr *)answer;
        if (n < (ssize_t)sizeof *ip || n < ip->ihl * 4 + (ssize_t)sizeof(struct icmphdr)) continue;
        struct icmphdr *icmp = (struct icmphdr *)(answer + ip->ihl * 4);
        uint8_t *body = (uint8_t *)(icmp + 1);
        size_t bodySize = (size_t)n - ip->ihl * 4 - sizeof *icmp;

        if (icmp->type == ICMP_ECHOREPLY) {
            if (icmp->un.echo.id != id || icmp->un.echo.sequence != seq) continue;
            reply->Status = IP_SUCCESS;
        } else if (icmp->type == ICMP_TIME_EXCEEDED || icmp->type == ICMP_DEST_UNREACH) {
            /* The body holds the IP header and first 8 bytes of the request that it answers. */
            struct iphdr *sent = (struct iphdr *)body;
            if (bodySize < sizeof *sent || bodySize < sent->ihl * 4 + sizeof(struct icmphdr)) continue;
            struct icmphdr *request = (struct icmphdr *)(body + sent->ihl * 4);
            if (request->un.echo.id != id || request->un.echo.sequence != seq) continue;
            reply->Status = icmp->type == ICMP_TIME_EXCEEDED ? IP_TTL_EXPIRED_TRANSIT
                          : icmp->code <= 3 ? IP_DEST_NET_UNREACHABLE + icmp->code : IP_GENERAL_FAILURE;
            bodySize = 0;
        } else {
            continue;
        }
        reply->Address = ip->saddr;
        reply->RoundTripTime = (int32_t)(now_ms() - start);
        reply->DataSize = (int16_t)bodySize;
        memcpy(reply->Data, body, bodySize < sizeof reply->Data ? bodySize : sizeof reply->Data);
        reply->DataPtr = reply->Data;
        reply->Options.Ttl = ip->ttl;
        return 1;
    }
    reply->Status = IP_REQ_TIMED_OUT;
    return 0;
}

static int arp_lookup(const char *address, uint8_t *mac)
{
    char line[256], ip[64], hw[64];
    unsigned flags;
    int found = 0;
    FILE *table = fopen("/proc/net/arp", "r");
    if (!table) return 0;
    while (!found && fgets(line, sizeof line, table))
        found = sscanf(line, "%63s %*s %x %63s", ip, &flags, hw) == 3 && strcmp(ip, address) == 0
             && (flags & 2) && sscanf(hw, "%hhx:%hhx:%hhx:%hhx:%hhx:%hhx",
                                      mac, mac + 1, mac + 2, mac + 3, mac + 4, mac + 5) == 6;
    fclose(table);
    return found;
}

int SendARP(uint32_t destination, uint32_t source, uint8_t *mac, int32_t *length)
{
    struct in_addr in = { destination };
    const char *address = inet_ntoa(in);
    if (!arp_lookup(address, mac)) {
        /* One datagram to the discard port makes the kernel resolve the neighbour. */
        struct sockaddr_in to = { .sin_family = AF_INET, .sin_port = htons(9), .sin_addr = in };
        int fd = socket(AF_INET, SOCK_DGRAM, 0), tries;
        sendto(fd, "", 0, 0, (struct sockaddr *)&to, sizeof to);
        close(fd);
        for (tries = 0; tries < 10 && !arp_lookup(address, mac); tries++) usleep(100000);
        if (tries == 10) return 67; /* ERROR_BAD_NET_NAME */
    }
    *length = 6;
    return 0;
}

intptr_t CreateEvent(const void *attributes, int manualReset, int initialState, void *name)
{
    /* An eventfd holds the event; IcmpSendEcho2 answers synchronously, so nothing waits on it. */
    int fd = eventfd(initialState != 0, 0);
    return fd < 0 ? 0 : fd;
}

int CloseHandle(intptr_t handle)
{
    return close((int)handle) == 0;
}
