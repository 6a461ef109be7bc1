/* Stand-in for the capture client: newshost <capture window's HWND>.
 *
 * Makes an X window and prints its own HWND, sends each line of standard input to the capture
 * window as a WM_COPYDATA payload (adding NotifyHWND=<its HWND> when the line has none), and
 * prints each WM_COPYDATA payload that reaches its window. Ends at the end of standard input. */
#include <poll.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <xcb/xcb.h>

#define WM_COPYDATA 0x4A

typedef struct {
    intptr_t dwData;
    int32_t cbData;
    void *lpData;
} COPYDATASTRUCT;

int32_t SendMessageA(uint32_t hwnd, uint32_t msg, uint32_t wParam, void *lParam);

int main(int argc, char **argv)
{
    if (argc != 2) {
        fprintf(stderr, "usage: newshost <capture window's HWND>\n");
        return 2;
    }
    uint32_t capture = (uint32_t)strtoul(argv[1], NULL, 0);

    xcb_connection_t *c = xcb_connect(NULL, NULL);
    if (xcb_connection_has_error(c)) {
        fprintf(stderr, "newshost: no X display\n");
        return 1;
    }
    xcb_screen_t *screen = xcb_setup_roots_iterator(xcb_get_setup(c)).data;
    xcb_window_t window = xcb_generate_id(c);
    xcb_create_window(c, XCB_COPY_FROM_PARENT, window, screen->root, 0, 0, 1, 1, 0,
                      XCB_WINDOW_CLASS_INPUT_OUTPUT, screen->root_visual, 0, NULL);
    const char *name = "_SWF_PostMessageAtom";
    xcb_intern_atom_reply_t *atom = xcb_intern_atom_reply(c, xcb_intern_atom(c, 0, strlen(name), name), NULL);
    xcb_flush(c);
    printf("HWND=%u\n", window);
    fflush(stdout);

    struct pollfd fds[2] = {{STDIN_FILENO, POLLIN, 0}, {xcb_get_file_descriptor(c), POLLIN, 0}};
    char line[60000];
    for (;;) {
        xcb_generic_event_t *event;
        while ((event = xcb_poll_for_event(c))) {
            xcb_client_message_event_t *message = (xcb_client_message_event_t *)event;
            if ((event->response_type & 0x7F) == XCB_CLIENT_MESSAGE && atom && message->type == atom->atom &&
                message->data.data32[1] == WM_COPYDATA) {
                const COPYDATASTRUCT *cds = (const COPYDATASTRUCT *)(uintptr_t)message->data.data32[3];
                printf("%.*s\n", cds->cbData, (const char *)cds->lpData);
                fflush(stdout);
            }
            free(event);
        }
        if (xcb_connection_has_error(c))
            return 1;
        if (poll(fds, 2, -1) < 0)
            return 1;
        if (fds[0].revents) {
            if (!fgets(line, sizeof line - 32, stdin))
                return 0;
            line[strcspn(line, "\r\n")] = 0;
            if (!strstr(line, "NotifyHWND="))
                sprintf(line + strlen(line), " NotifyHWND=%u", window);
            COPYDATASTRUCT cds = {0, (int32_t)strlen(line), line};
            if (!SendMessageA(capture, WM_COPYDATA, window, &cds))
                fprintf(stderr, "newshost: the capture window %u can't be reached\n", capture);
        }
    }
}
