/*
 * Stand-in for the Windows CE system library coredll.dll.
 * The performance counter does the real work (a monotonic clock); the soft input panel keeps
 * its shown/hidden state; GDI, sound, memory and hot-key calls only let the calling code run.
 * Built by the build beside every output as libcoredll.so, libCoreDll.so and libCoreDLL.so.
 */
#include <stdint.h>
#include <string.h>
#include <time.h>

/* Performance counter: microseconds of CLOCK_MONOTONIC. */
int QueryPerformanceFrequency(int64_t *frequency)
{
    *frequency = 1000000;
    return 1;
}

int QueryPerformanceCounter(int64_t *count)
{
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    *count = (int64_t)now.tv_sec * 1000000 + now.tv_nsec / 1000;
    return 1;
}

/* Soft input panel: an 80 pixel keyboard docked above the menu bar of a 240x320 screen. */
typedef struct { int32_t left, top, right, bottom; } RECT;
typedef struct
{
    int32_t cbSize;
    int32_t fdwFlags;
    RECT rcVisibleDesktop;
    RECT rcSipRect;
    int32_t dwImDataSize;
    void *pvImData;
} SIP_INFO;

#define SIPF_ON 0x01
#define SIPF_DOCKED 0x02
static int sipFlags = SIPF_DOCKED;

int SipStatus(void)
{
    return 1; /* SIP_STATUS_AVAILABLE */
}

void SipShowIM(int flag)
{
    sipFlags = (flag & SIPF_ON) ? (sipFlags | SIPF_ON) : (sipFlags & ~SIPF_ON);
}

int SipGetInfo(SIP_INFO *info)
{
    RECT desktop = { 0, 0, 240, 294 };
    RECT sip = { 0, 214, 240, 294 };
    info->fdwFlags = sipFlags;
    if (sipFlags & SIPF_ON)
    {
        desktop.bottom = sip.top;
    }
    info->rcVisibleDesktop = desktop;
    info->rcSipRect = sip;
    info->dwImDataSize = 0;
    info->pvImData = 0;
    return 1;
}

/* Sound: nothing is played. */
int PlaySound(const void *sound, void *module, int flags)
{
    return 1;
}

/* GDI: handles are counters, drawing does nothing. */
static intptr_t nextHandle = 1;

intptr_t CreateCompatibleDC(intptr_t hdc) { return nextHandle++; }
intptr_t CreateBitmap(int width, int height, unsigned planes, unsigned bitsPerPixel, void *data) { return nextHandle++; }
intptr_t CreateCompatibleBitmap(intptr_t hdc, int width, int height) { return nextHandle++; }
unsigned SetBkColor(intptr_t hdc, unsigned color) { return 0; }
intptr_t SelectObject(intptr_t hdc, intptr_t object) { return 0; }
int BitBlt(intptr_t dest, int x, int y, int w, int h, intptr_t src, int xs, int ys, unsigned rop) { return 1; }
int DeleteObject(intptr_t object) { return 1; }
int DeleteDC(intptr_t hdc) { return 1; }
int AlphaBlend(intptr_t dest, int x, int y, int w, int h, intptr_t src, int xs, int ys, int ws, int hs, unsigned blend) { return 1; }

/* Memory: nothing is reported. */
intptr_t GetProcessHeap(void) { return 0; }
void GlobalMemoryStatus(void *status) { }
int GetSystemMemoryDivision(uint32_t *storePages, uint32_t *ramPages, uint32_t *pageSize) { return 0; }

/* Hot keys: registration succeeds, no key is ever sent. */
int RegisterHotKey(intptr_t window, int id, int modifiers, int key) { return 1; }
int UnregisterFunc1(int modifiers, int keyId) { return 1; }
