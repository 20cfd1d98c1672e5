/* Stand-in for an Arduino board running the Firefly sketches (a device that can't be had here).
 * It opens a pseudo-terminal, links it as COM<n> in the working folder (where Mono looks for a port
 * named "COM<n>"), and speaks the board's side:
 *   arduino <n> uno     9 values a line  (APin0-5, DPin2, DPin4, DPin7)
 *   arduino <n> mega    26 values a line (APin0-15, DPin22-31)
 *   arduino <n> wii     7 values a line  (AccX, AccY, AccZ, JoyX, JoyY, Zbut, Cbut)
 *   arduino <n> serial  two text lines   ("tick,<count>", sent together as a fast device does)
 * comma separated, CR LF line ends, every 50 ms, the values changing over time; every command line it
 * receives (Uno Write, Serial Write) is printed to standard output. It runs until killed. */
#define _DEFAULT_SOURCE
#define _XOPEN_SOURCE 600
#include <fcntl.h>
#include <math.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <time.h>
#include <unistd.h>

static char link_name[32];

static void stop(int sig) { (void)sig; unlink(link_name); _exit(0); }

int main(int argc, char **argv)
{
    if (argc < 3) { fprintf(stderr, "usage: arduino <port number> uno|mega|wii|serial\n"); return 2; }
    const char *mode = argv[2];
    int count = !strcmp(mode, "uno") ? 9 : !strcmp(mode, "mega") ? 26 : !strcmp(mode, "wii") ? 7 : 0;
    int master = posix_openpt(O_RDWR | O_NOCTTY);
    if (master < 0 || grantpt(master) || unlockpt(master)) { perror("pty"); return 1; }
    const char *slave_name = ptsname(master);
    int slave = open(slave_name, O_RDWR | O_NOCTTY);   /* kept open so the pty never hangs up */
    struct termios raw;
    tcgetattr(slave, &raw);
    cfmakeraw(&raw);
    tcsetattr(slave, TCSANOW, &raw);
    snprintf(link_name, sizeof link_name, "COM%s", argv[1]);
    unlink(link_name);
    if (symlink(slave_name, link_name)) { perror("symlink"); return 1; }
    signal(SIGTERM, stop);
    signal(SIGINT, stop);
    printf("%s -> %s (%s)\n", link_name, slave_name, mode);
    fflush(stdout);
    fcntl(master, F_SETFL, fcntl(master, F_GETFL) | O_NONBLOCK);

    char in[4096];
    size_t used = 0;
    for (long tick = 0;; tick++) {
        char line[1024];
        int n = 0;
        if (count == 0) n = snprintf(line, sizeof line, "tick,%ld\r\ntick,%ld\r\n", 2 * tick, 2 * tick + 1);
        for (int i = 0; i < count; i++) {
            double wave = sin(tick / 10.0 + i);
            int value = !strcmp(mode, "wii") ? (i < 5 ? (int)(512 + 300 * wave) : (tick / 20 + i) % 2)
                      : i < count - (count == 9 ? 3 : 10) ? (int)(512 + 511 * wave) : (int)((tick / 10 + i) % 2);
            n += snprintf(line + n, sizeof line - n, i ? ",%d" : "%d", value);
        }
        if (count) n += snprintf(line + n, sizeof line - n, "\r\n");
        /* Like a live serial line, nothing piles up while no program reads the port: a line still
         * unread when the next one is due is dropped, so an opened port starts at a fresh line. */
        int pending = 0;
        if (ioctl(slave, FIONREAD, &pending) == 0 && pending > 0) tcflush(slave, TCIFLUSH);
        if (write(master, line, n) < 0) { /* nobody reading yet */ }

        ssize_t got = read(master, in + used, sizeof in - 1 - used);
        if (got > 0) used += got;
        char *end;
        while ((end = memchr(in, '\n', used)) != NULL) {
            *end = 0;
            if (end > in && end[-1] == '\r') end[-1] = 0;
            printf("received: %s\n", in);
            fflush(stdout);
            used -= end + 1 - in;
            memmove(in, end + 1, used);
        }
        if (used == sizeof in - 1) used = 0;
        struct timespec pause = { 0, 50 * 1000 * 1000 };
        nanosleep(&pause, NULL);
    }
}
