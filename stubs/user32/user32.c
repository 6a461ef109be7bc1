/* Stand-in for Windows' user32 (GetWindowLongA, SendMessageA) over X11, for programs under Mono.
 *
 * A window handle is an X window id. SendMessageA posts the message to the window as a
 * ClientMessage of the atom _SWF_PostMessageAtom with data (hwnd, msg, wParam, lParam), which
 * Mono's Windows Forms hands to the window's WndProc. For WM_COPYDATA the COPYDATASTRUCT and its
 * bytes are first copied into a slot of a shared-memory region that this library maps, when it
 * loads, at one fixed address in every process, so that lParam holds in the receiver too: the
 * receiver must load this library before its first message (LD_PRELOAD). */
#include <fcntl.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>
#include <unistd.h>
#include <xcb/xcb.h>

#define WM_COPYDATA 0x4A
#define WS_VISIBLE 0x10000000
#define WS_OVERLAPPEDWINDOW 0x00CF0000

/* Below 2 GiB, as a ClientMessage carries 32-bit values. */
#define REGION_ADDRESS ((void *)0x7F000000)
#define SLOTS 64
#define SLOT_BYTES 65536

typedef struct {
    intptr_t dwData;
    int32_t cbData;
    void *lpData;
} COPYDATASTRUCT;

typedef struct {
    COPYDATASTRUCT cds;
    char data[SLOT_BYTES];
} slot_t;

typedef struct {
    uint32_t next;
    slot_t slots[SLOTS];
} region_t;

static region_t *region;
static xcb_connection_t *connection;
static xcb_atom_t post_message_atom;
static pthread_once_t connect_once = PTHREAD_ONCE_INIT;

__attribute__((constructor)) static void map_region(void)
{
    int fd = shm_open("/user32-stub", O_RDWR | O_CREAT, 0600);
    if (fd < 0 || ftruncate(fd, sizeof(region_t)) != 0) {
        perror("user32: shm_open");
        return;
    }
    void *p = mmap(REGION_ADDRESS, sizeof(region_t), PROT_READ | PROT_WRITE, MAP_SHARED | MAP_FIXED_NOREPLACE, fd, 0);
    close(fd);
    if (p != REGION_ADDRESS) {
        fprintf(stderr, "user32: the region can't be mapped at %p\n", REGION_ADDRESS);
        if (p != MAP_FAILED)
            munmap(p, sizeof(region_t));
        return;
    }
    region = p;
}

static void connect_x(void)
{
    xcb_connection_t *c = xcb_connect(NULL, NULL);
    if (xcb_connection_has_error(c)) {
        xcb_disconnect(c);
        return;
    }
    const char *name = "_SWF_PostMessageAtom";
    xcb_intern_atom_reply_t *atom = xcb_intern_atom_reply(c, xcb_intern_atom(c, 0, strlen(name), name), NULL);
    if (!atom) {
        xcb_disconnect(c);
        return;
    }
    post_message_atom = atom->atom;
    free(atom);
    connection = c;
}

static xcb_connection_t *x(void)
{
    pthread_once(&connect_once, connect_x);
    return connection;
}

/* 0 when the window doesn't exist, else its style. */
int32_t GetWindowLongA(uint32_t hwnd, int32_t index)
{
    (void)index; /* GWL_STYLE */
    if (!x())
        return 0;
    xcb_generic_error_t *error = NULL;
    xcb_get_window_attributes_reply_t *attributes =
        xcb_get_window_attributes_reply(connection, xcb_get_window_attributes(connection, hwnd), &error);
    free(error);
    if (!attributes)
        return 0;
    int32_t style = WS_OVERLAPPEDWINDOW;
    if (attributes->map_state == XCB_MAP_STATE_VIEWABLE)
        style |= WS_VISIBLE;
    free(attributes);
    return style;
}

/* 1 once the message is posted, 0 when it can't be. */
int32_t SendMessageA(uint32_t hwnd, uint32_t msg, uint32_t wParam, void *lParam)
{
    if (!x())
        return 0;
    if (msg == WM_COPYDATA) {
        const COPYDATASTRUCT *cds = lParam;
        if (!region)
            return 0;
        slot_t *slot = &region->slots[__atomic_fetch_add(&region->next, 1, __ATOMIC_SEQ_CST) % SLOTS];
        size_t bytes = cds->cbData < SLOT_BYTES ? (size_t)cds->cbData : SLOT_BYTES;
        memcpy(slot->data, cds->lpData, bytes);
        slot->cds.dwData = cds->dwData;
        slot->cds.cbData = (int32_t)bytes;
        slot->cds.lpData = slot->data;
        lParam = &slot->cds;
    }

    xcb_client_message_event_t event;
    memset(&event, 0, sizeof event);
    event.response_type = XCB_CLIENT_MESSAGE;
    event.format = 32;
    event.window = hwnd;
    event.type = post_message_atom;
    event.data.data32[0] = hwnd;
    event.data.data32[1] = msg;
    event.data.data32[2] = wParam;
    event.data.data32[3] = (uint32_t)(uintptr_t)lParam;
    xcb_generic_error_t *error =
        xcb_request_check(connection, xcb_send_event_checked(connection, 0, hwnd, XCB_EVENT_MASK_NO_EVENT, (const char *)&event));
    if (error) {
        free(error);
        return 0;
    }
    return 1;
}
