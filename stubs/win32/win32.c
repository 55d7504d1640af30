/*
 * Stand-in for the Win32 entry points that the code declares and Mono lacks on Linux:
 *   kernel32 / Kernel32: GetTickCount, SetConsoleCtrlHandler
 *   user32:              GetCursorPos
 *   IPHLPAPI.DLL:        GetAdaptersInfo
 * Built (by stubs/env.sh) into stubs/win32/bin/ as libkernel32.so, libKernel32.so, libuser32.so and
 * libIPHLPAPI.DLL.so, the names Mono probes; env.sh puts that folder on LD_LIBRARY_PATH.
 * SetWindowText is left out on purpose: ControlSample After handles its absence.
 * Strings arrive as UTF-8 (CharSet.Auto is Ansi under Mono on Linux).
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <ifaddrs.h>
#include <net/if.h>
#include <netpacket/packet.h>
#include <pthread.h>
#include <signal.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

typedef int BOOL;
typedef uint32_t DWORD;

/* ---- kernel32 ---------------------------------------------------------------------------- */

/* Milliseconds since the system started; wraps after 49.7 days as on Windows. */
DWORD GetTickCount(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_BOOTTIME, &ts);
    return (DWORD)((uint64_t)ts.tv_sec * 1000u + (uint64_t)ts.tv_nsec / 1000000u);
}

/* Console control handlers: a signal only wakes a watcher thread (through a pipe); that thread
 * calls the handlers, last added first, until one returns non-zero, as Windows calls them on a
 * thread of its own. If none handles it, the default action (ending the process) follows. */
typedef BOOL (*HandlerRoutine)(DWORD ctrlType);
#define MAX_HANDLERS 64
static HandlerRoutine handlers[MAX_HANDLERS];
static int handlerCount;
static int ignoreCtrlC;
static int wakePipe[2] = {-1, -1};
static pthread_mutex_t handlerLock = PTHREAD_MUTEX_INITIALIZER;

static void onSignal(int sig)
{
    unsigned char c = (unsigned char)sig;
    if (write(wakePipe[1], &c, 1) < 0) { /* nothing to do in a signal handler */ }
}

static void *watchSignals(void *unused)
{
    unsigned char sig;
    (void)unused;
    while (read(wakePipe[0], &sig, 1) == 1) {
        DWORD ctrlType = sig == SIGINT ? 0 : sig == SIGHUP ? 2 : 6; /* CTRL_C, CTRL_CLOSE, CTRL_SHUTDOWN */
        int handled = 0, i;
        if (ctrlType == 0 && ignoreCtrlC)
            continue;
        pthread_mutex_lock(&handlerLock);
        for (i = handlerCount - 1; i >= 0 && !handled; i--)
            handled = handlers[i](ctrlType) != 0;
        pthread_mutex_unlock(&handlerLock);
        if (!handled) {
            signal(sig, SIG_DFL);
            raise(sig);
        }
    }
    return NULL;
}

BOOL SetConsoleCtrlHandler(HandlerRoutine handler, BOOL add)
{
    static int started;
    int i, ok = 0;
    pthread_mutex_lock(&handlerLock);
    if (!started) {
        pthread_t t;
        if (pipe(wakePipe) == 0 && pthread_create(&t, NULL, watchSignals, NULL) == 0) {
            pthread_detach(t);
            signal(SIGINT, onSignal);
            signal(SIGHUP, onSignal);
            signal(SIGTERM, onSignal);
            started = 1;
        }
    }
    if (!started) {
        ok = 0;
    } else if (handler == NULL) {
        ignoreCtrlC = add ? 1 : 0;
        ok = 1;
    } else if (add) {
        if (handlerCount < MAX_HANDLERS) {
            handlers[handlerCount++] = handler;
            ok = 1;
        }
    } else {
        for (i = handlerCount - 1; i >= 0; i--) {
            if (handlers[i] == handler) {
                memmove(&handlers[i], &handlers[i + 1], (size_t)(handlerCount - i - 1) * sizeof handlers[0]);
                handlerCount--;
                ok = 1;
                break;
            }
        }
    }
    pthread_mutex_unlock(&handlerLock);
    return ok;
}

/* ---- user32 ------------------------------------------------------------------------------ */

typedef struct { int32_t x, y; } POINT;

/* The pointer's position on the X display ($DISPLAY); fails (returns 0) with no display, as
 * Windows does with no desktop. libX11 is loaded when first needed. */
BOOL GetCursorPos(POINT *pt)
{
    typedef void *(*OpenDisplayFn)(const char *);
    typedef unsigned long (*DefaultRootWindowFn)(void *);
    typedef int (*QueryPointerFn)(void *, unsigned long, unsigned long *, unsigned long *, int *, int *, int *, int *, unsigned int *);
    typedef int (*CloseDisplayFn)(void *);
    static void *x11;
    void *display;
    unsigned long root, child;
    int rootX, rootY, winX, winY, ok;
    unsigned int mask;
    if (pt == NULL)
        return 0;
    if (x11 == NULL)
        x11 = dlopen("libX11.so.6", RTLD_NOW | RTLD_LOCAL);
    if (x11 == NULL)
        return 0;
    display = ((OpenDisplayFn)dlsym(x11, "XOpenDisplay"))(NULL);
    if (display == NULL)
        return 0;
    root = ((DefaultRootWindowFn)dlsym(x11, "XDefaultRootWindow"))(display);
    ok = ((QueryPointerFn)dlsym(x11, "XQueryPointer"))(display, root, &root, &child, &rootX, &rootY, &winX, &winY, &mask);
    ((CloseDisplayFn)dlsym(x11, "XCloseDisplay"))(display);
    if (!ok)
        return 0;
    pt->x = rootX;
    pt->y = rootY;
    return 1;
}

/* ---- IPHLPAPI.DLL ------------------------------------------------------------------------ */

/* IP_ADAPTER_INFO as iphlpapi.h lays it out (native pointer size). */
typedef struct IpAddrString {
    struct IpAddrString *Next;
    char IpAddress[16];
    char IpMask[16];
    DWORD Context;
} IP_ADDR_STRING;

typedef struct IpAdapterInfo {
    struct IpAdapterInfo *Next;
    DWORD ComboIndex;
    char AdapterName[260];
    char Description[132];
    unsigned int AddressLength;
    unsigned char Address[8];
    DWORD Index;
    unsigned int Type;
    unsigned int DhcpEnabled;
    IP_ADDR_STRING *CurrentIpAddress;
    IP_ADDR_STRING IpAddressList;
    IP_ADDR_STRING GatewayList;
    IP_ADDR_STRING DhcpServer;
    BOOL HaveWins;
    IP_ADDR_STRING PrimaryWinsServer;
    IP_ADDR_STRING SecondaryWinsServer;
    int64_t LeaseObtained;
    int64_t LeaseExpires;
} IP_ADAPTER_INFO;

#define ERROR_SUCCESS 0
#define ERROR_INVALID_PARAMETER 87
#define ERROR_BUFFER_OVERFLOW 111
#define ERROR_NO_DATA 232

/* One entry per network interface that has a hardware (ethernet) address, loopback left out as
 * Windows leaves it out. A NULL or too small buffer gives ERROR_BUFFER_OVERFLOW and the size. */
DWORD GetAdaptersInfo(IP_ADAPTER_INFO *info, DWORD *size)
{
    struct ifaddrs *list, *a;
    unsigned int count = 0, n = 0;
    DWORD needed;
    if (size == NULL)
        return ERROR_INVALID_PARAMETER;
    if (getifaddrs(&list) != 0)
        return ERROR_NO_DATA;
    for (a = list; a; a = a->ifa_next)
        if (a->ifa_addr && a->ifa_addr->sa_family == AF_PACKET && !(a->ifa_flags & IFF_LOOPBACK))
            count++;
    if (count == 0) {
        freeifaddrs(list);
        return ERROR_NO_DATA;
    }
    needed = (DWORD)(count * sizeof(IP_ADAPTER_INFO));
    if (info == NULL || *size < needed) {
        *size = needed;
        freeifaddrs(list);
        return ERROR_BUFFER_OVERFLOW;
    }
    memset(info, 0, needed);
    for (a = list; a; a = a->ifa_next) {
        struct sockaddr_ll *ll = (struct sockaddr_ll *)a->ifa_addr;
        IP_ADAPTER_INFO *e;
        if (!a->ifa_addr || a->ifa_addr->sa_family != AF_PACKET || (a->ifa_flags & IFF_LOOPBACK))
            continue;
        e = &info[n];
        e->Next = n + 1 < count ? &info[n + 1] : NULL;
        e->ComboIndex = (DWORD)ll->sll_ifindex;
        e->Index = (DWORD)ll->sll_ifindex;
        strncpy(e->AdapterName, a->ifa_name, sizeof e->AdapterName - 1);
        strncpy(e->Description, a->ifa_name, sizeof e->Description - 1);
        e->AddressLength = ll->sll_halen > 8 ? 8 : ll->sll_halen;
        memcpy(e->Address, ll->sll_addr, e->AddressLength);
        e->Type = 6; /* MIB_IF_TYPE_ETHERNET */
        strcpy(e->IpAddressList.IpAddress, "0.0.0.0");
        strcpy(e->IpAddressList.IpMask, "0.0.0.0");
        n++;
    }
    freeifaddrs(list);
    return ERROR_SUCCESS;
}
