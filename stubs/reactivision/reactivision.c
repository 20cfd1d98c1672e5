/* Stand-in for reacTIVision (a camera tracker that can't be had here): it sends TUIO 1.1 bundles of
 * /tuio/2Dobj "source", "alive", "set" and "fseq" messages to 127.0.0.1:3333.
 *   reactivision                        three markers moving and turning, 30 frames a second, until killed
 *   reactivision id:x:y:angle [...]     one frame with just these markers alive (x, y in 0..1, angle in radians);
 *   reactivision none                   one frame with no marker alive
 * A marker left out of a later frame is removed, as when it leaves the camera's view. */
#include <arpa/inet.h>
#include <math.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <time.h>
#include <unistd.h>

static unsigned char packet[4096], message[512];
static size_t used, mlen;

static void put(unsigned char *buf, size_t *len, const void *data, size_t n) { memcpy(buf + *len, data, n); *len += n; }
static void pad_string(unsigned char *buf, size_t *len, const char *s)
{
    size_t n = strlen(s) + 1;
    put(buf, len, s, n);
    while (*len % 4) buf[(*len)++] = 0;
}
static void put_int(unsigned char *buf, size_t *len, int v) { unsigned int be = htonl((unsigned int)v); put(buf, len, &be, 4); }
static void put_float(unsigned char *buf, size_t *len, float f) { unsigned int bits; memcpy(&bits, &f, 4); put_int(buf, len, (int)bits); }

/* One message: address, type tags, then the arguments described by the tags ('s', 'i', 'f'). */
static void add_message(const char *tags, ...)
{
    __builtin_va_list ap;
    __builtin_va_start(ap, tags);
    mlen = 0;
    pad_string(message, &mlen, "/tuio/2Dobj");
    pad_string(message, &mlen, tags);
    for (const char *t = tags + 1; *t; t++)
        if (*t == 's') pad_string(message, &mlen, __builtin_va_arg(ap, const char *));
        else if (*t == 'i') put_int(message, &mlen, __builtin_va_arg(ap, int));
        else put_float(message, &mlen, (float)__builtin_va_arg(ap, double));
    __builtin_va_end(ap);
    put_int(packet, &used, (int)mlen);
    put(packet, &used, message, mlen);
}

static void send_frame(int sock, struct sockaddr_in *to, int count, const int *ids, const double *x, const double *y, const double *a, int frame)
{
    used = 0;
    pad_string(packet, &used, "#bundle");
    put_int(packet, &used, 0);
    put_int(packet, &used, 1);
    add_message(",ss", "source", "reactivision-standin");
    /* alive: session ids equal the marker ids here */
    mlen = 0;
    unsigned char tags[64] = ",s";
    for (int i = 0; i < count && i < 60; i++) strcat((char *)tags, "i");
    pad_string(message, &mlen, "/tuio/2Dobj");
    pad_string(message, &mlen, (char *)tags);
    pad_string(message, &mlen, "alive");
    for (int i = 0; i < count; i++) put_int(message, &mlen, ids[i]);
    put_int(packet, &used, (int)mlen);
    put(packet, &used, message, mlen);
    for (int i = 0; i < count; i++)
        add_message(",siiffffffff", "set", ids[i], ids[i], x[i], y[i], a[i], 0.0, 0.0, 0.0, 0.0, 0.0);
    add_message(",si", "fseq", frame);
    sendto(sock, packet, used, 0, (struct sockaddr *)to, sizeof *to);
}

int main(int argc, char **argv)
{
    int sock = socket(AF_INET, SOCK_DGRAM, 0);
    struct sockaddr_in to = { .sin_family = AF_INET, .sin_port = htons(3333) };
    inet_pton(AF_INET, "127.0.0.1", &to.sin_addr);
    int ids[32];
    double x[32], y[32], a[32];
    if (argc > 1) {
        int n = 0;
        for (int i = 1; i < argc && n < 32; i++)
            if (sscanf(argv[i], "%d:%lf:%lf:%lf", &ids[n], &x[n], &y[n], &a[n]) == 4) n++;
        send_frame(sock, &to, n, ids, x, y, a, (int)time(NULL));
        return 0;
    }
    for (int frame = 1;; frame++) {
        double t = frame / 30.0;
        for (int i = 0; i < 3; i++) {
            ids[i] = i + 1;
            x[i] = 0.5 + 0.3 * cos(t / 2 + i * 2.1);
            y[i] = 0.5 + 0.3 * sin(t / 2 + i * 2.1);
            a[i] = fmod(t + i, 6.283185);
        }
        send_frame(sock, &to, 3, ids, x, y, a, frame);
        usleep(33000);
    }
}
