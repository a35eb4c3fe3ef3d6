/* Stand-in for the price checker maker's LAN library spr_lan_vb.dll, which is a native Windows
   library that cannot be had here. It does the library's work over UDP on loopback only: the
   service listens on 127.0.0.1 at the port in SPR_LAN_PORT, and each price checker is a device
   at its own loopback address on that port. Callbacks run on the window's thread, as the Windows
   library's do through the caller's message loop. Built into libspr_lan_vb.so beside Project1.exe. */
#include <mono/metadata/debug-helpers.h>
#include <mono/metadata/threads.h>
#include <arpa/inet.h>
#include <errno.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

typedef struct { char T[256]; } DLLString;
typedef void (*BarcodeService)(DLLString *ip, DLLString *barcode, DLLString *text, int *beep, int *time, DLLString *printer);
typedef int (*StatusService)(DLLString *ip, int display, int printer, int status, DLLString *version);
typedef void (*ErrorService)(DLLString *ip, int transmission, int number, DLLString *description);

static BarcodeService on_barcode;
static StatusService on_status;
static ErrorService on_error;
static int sock = -1;
static volatile int generation;
static char message[600], reply[600];
static int reply_length;
static struct sockaddr_in peer;

static int port(void) {
    const char *p = getenv("SPR_LAN_PORT");
    return p ? atoi(p) : 4001;
}

static void put(DLLString *s, const char *text) { snprintf(s->T, sizeof s->T, "%s", text); }

static void error(const char *ip, int number, const char *text) {
    DLLString address, description;
    put(&address, ip);
    put(&description, text);
    on_error(&address, 1, number, &description);
}

/* Runs on the window's thread: hands the datagram in message to the program's handlers and
   leaves the answer for the device in reply. */
static void handle(void) {
    DLLString ip, barcode, text = {{0}}, printer = {{0}}, version;
    int beep = 0, time = 0, display, printer_type, status;
    char *end = reply;
    put(&ip, inet_ntoa(peer.sin_addr));
    if (sscanf(message, "SCAN %255[^\r\n]", barcode.T) == 1) {
        on_barcode(&ip, &barcode, &text, &beep, &time, &printer);
        end += sprintf(end, "ANSWER %d %d", beep, time) + 1;
        end += sprintf(end, "%.255s", text.T) + 1;
        if (printer.T[0]) end += sprintf(end, "%.255s", printer.T) + 1;
        reply_length = end - reply - 1;
    } else if (sscanf(message, "STATUS %d %d %d %255s", &display, &printer_type, &status, version.T) == 4) {
        on_status(&ip, display, printer_type, status, &version);
    }
}

static MonoMethod *method(MonoImage *image, const char *space, const char *name, const char *member, int count) {
    return mono_class_get_method_from_name(mono_class_from_name(image, space, name), member, count);
}

/* Wraps fn as a System.Action and runs it through Control.Invoke on Application.OpenForms(0). */
static void on_window_thread(void (*fn)(void)) {
    MonoDomain *domain = mono_get_root_domain();
    MonoThread *thread = mono_thread_attach(domain);
    MonoImage *corlib = mono_get_corlib(), *forms = mono_image_loaded("System.Windows.Forms");
    MonoObject *exception = NULL, *action, *open, *form = NULL;
    MonoMethodDesc *item = mono_method_desc_new(":get_Item(int)", 0);
    int first = 0;
    void *args[2] = {&fn, mono_type_get_object(domain, mono_class_get_type(mono_class_from_name(corlib, "System", "Action")))};
    action = mono_runtime_invoke(method(corlib, "System.Runtime.InteropServices", "Marshal", "GetDelegateForFunctionPointer", 2), NULL, args, &exception);
    open = mono_runtime_invoke(method(forms, "System.Windows.Forms", "Application", "get_OpenForms", 0), NULL, NULL, &exception);
    args[0] = &first;
    if (!exception) form = mono_runtime_invoke(mono_method_desc_search_in_class(item, mono_object_get_class(open)), open, args, &exception);
    mono_method_desc_free(item);
    args[0] = action;
    if (!exception) mono_runtime_invoke(method(forms, "System.Windows.Forms", "Control", "Invoke", 1), form, args, &exception);
    if (exception) reply_length = 0;
    mono_thread_detach(thread);
}

static void *serve(void *arg) {
    int fd = sock, mine = (int)(long)arg;
    socklen_t length;
    ssize_t n;
    for (;;) {
        length = sizeof peer;
        n = recvfrom(fd, message, sizeof message - 1, 0, (struct sockaddr *)&peer, &length);
        if (mine != generation) break;
        if (n <= 0) continue;
        message[n] = 0;
        reply_length = 0;
        on_window_thread(handle);
        if (reply_length) sendto(fd, reply, reply_length, 0, (struct sockaddr *)&peer, length);
    }
    return NULL;
}

int PriceCheckerServiceStarted(int *ErrorNo, char **ErrorDescription, BarcodeService barcode, StatusService status, ErrorService error_service) {
    struct sockaddr_in address = {AF_INET, htons(port()), {htonl(INADDR_LOOPBACK)}};
    int fd = socket(AF_INET, SOCK_DGRAM, 0);
    pthread_t thread;
    if (fd < 0 || bind(fd, (struct sockaddr *)&address, sizeof address) < 0) {
        *ErrorNo = errno;
        snprintf(*ErrorDescription, strlen(*ErrorDescription) + 1, "%s", strerror(errno));
        if (fd >= 0) close(fd);
        return 0;
    }
    on_barcode = barcode;
    on_status = status;
    on_error = error_service;
    sock = fd;
    pthread_create(&thread, NULL, serve, (void *)(long)++generation);
    pthread_detach(thread);
    *ErrorNo = 0;
    return 1;
}

/* Wakes the service thread and leaves it to end by itself: it may be waiting for the window's
   thread, which is the one calling here. */
void PriceCheckerServiceStop(void) {
    if (sock < 0) return;
    generation++;
    shutdown(sock, SHUT_RDWR);
    close(sock);
    sock = -1;
}

void StatusRead(char **AdresIP) {
    struct sockaddr_in address = {AF_INET, htons(port())};
    char text[300];
    if (inet_pton(AF_INET, *AdresIP, &address.sin_addr) != 1 || (ntohl(address.sin_addr.s_addr) >> 24) != 127) {
        snprintf(text, sizeof text, "No price checker at %s", *AdresIP);
        error(*AdresIP, 1, text);
    } else if (sendto(sock, "STATUS", 6, 0, (struct sockaddr *)&address, sizeof address) < 0) {
        error(*AdresIP, errno, strerror(errno));
    }
}
